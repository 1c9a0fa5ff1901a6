# Soil: sandy loam (stand-in soil file read by the WEPP stand-in)
erosion factor = 1.3
