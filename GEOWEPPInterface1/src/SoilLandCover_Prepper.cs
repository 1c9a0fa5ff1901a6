/*
 * Builds the soil and land cover raster layers for a project folder. soilPrep and LC_Prep take the
 * same path: place an ASCII grid in the folder (the user's, or a uniform one made from the DEM),
 * ensure a description file, convert the grid to an integer GeoTIFF under RasterDataset, open it
 * through the raster workspace and wrap it in a named layer. The layers stay in fields and are
 * read through getSoilRst and getLC_Rst, so a getter returns a prepared layer only after its prep
 * method ran.
 */
using System.IO;
using System.Windows.Forms;

using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;

namespace GEOWEPPInterface1
{
    /// <summary>
    /// Each prep method replaces its dataset and layer fields; before that, a getter returns the
    /// empty layer created with the instance.
    /// </summary>
    class SoilLandCover_Prepper
    {
        
        private IRasterDataset soilrstDS=new RasterDatasetClass();

        private IRasterLayer  soilrstToAdd = new RasterLayerClass();

        private IRasterDataset lcrstDS = new RasterDatasetClass();

        private IRasterLayer lcrstToAdd = new RasterLayerClass();

        public IRasterLayer getSoilRst()
        {
            return soilrstToAdd;
        }

        public IRasterLayer getLC_Rst()
        {
            return lcrstToAdd;
        }


        /// <summary>
        /// Prepares soil layer (raster) if user has a soil raster file
        /// Otherwise a uniform generic layer is created to use in processing
        /// </summary>
        /// <param name="soilASCpath"></param>
        /// <param name="projFolder"></param>
        /// <param name="DEMpath"></param>
        /// <param name="OJF"></param>
        /// <param name="irrw"></param>
        /// <param name="soilDesPath"></param>
        /// <param name="soilDBPath"></param>
        public void soilPrep(string soilASCpath, string projFolder,string DEMpath, IObjectFactory OJF, IRasterWorkspace irrw, string soilDesPath, string soilDBPath)
        {
            //check if any soil Raster Layer exist
            if (soilASCpath != "")
            {
                //Copy soil Layer to project folder
                if (System.IO.File.Exists(projFolder + @"\soilsmap.asc") == false)
                {
                    // Copied only when absent, so a soilsmap.asc already in the project folder is
                    // kept.
                    System.IO.File.Copy(soilASCpath, projFolder + @"\soilsmap.asc");
                }
                //Copy  or Create description file to GPDataFiles
                if (System.IO.File.Exists(projFolder + @"\soilsmap.txt") == false)
                {
                    // With no description path one is generated from the copied grid: each
                    // distinct cell value except the header's NoData token gives a line such as
                    // "3,,ASCII Code 3".
                    if (soilDesPath == "")
                        DefaultDescriptionFile.noDescriptionFile(projFolder + @"\soilsmap.asc", "soilsmap.txt", projFolder);
                    else
                    {
                        System.IO.File.Copy(soilDesPath, projFolder + @"\soilsmap.txt");
                        // The database file comes only with a user description; a generated
                        // description gets no soilsdb.txt here.
                        if (soilDBPath != "")
                            System.IO.File.Copy(soilDBPath, projFolder + @"\soilsdb.txt");
                    }
                }

                // Converts the path the user gave, not the project copy, to integer cells.
                ASCII_To_Raster.atr(soilASCpath, projFolder + @"\RasterDataset\soilsmap.tif", "INTEGER");
                // The name is relative, so irrw must be the workspace of projFolder to find the
                // TIFF just written.
                soilrstDS = irrw.OpenRasterDataset(@"RasterDataset\soilsmap.tif");
                // Created through OJF, not with new, so the layer belongs to the process that owns
                // the factory.
                soilrstToAdd = (IRasterLayer)OJF.Create("esriCarto.RasterLayer");
                soilrstToAdd.CreateFromDataset(soilrstDS);
                if (soilrstToAdd != null)
                {
                    soilrstToAdd.Name = "soil type";
                } 
            } else
            {
                // No soil grid: the DEM's first six lines plus rows of 1s become soilsmap.asc, and
                // this call already writes soilsmap.txt, which the later noDescriptionFile call
                // writes again with the same entry.
                DefaultDescriptionFile.noASCIILayer(DEMpath, "soilsmap.asc", projFolder);
                ASCII_To_Raster.atr(projFolder+@"\soilsmap.asc", projFolder + @"\RasterDataset\soilsmap.tif","INTEGER");
                DefaultDescriptionFile.noDescriptionFile(projFolder + @"\soilsmap.asc", "soilsmap.txt", projFolder);
                soilrstDS = irrw.OpenRasterDataset(@"RasterDataset\soilsmap.tif");
                soilrstToAdd = (IRasterLayer)OJF.Create("esriCarto.RasterLayer");
                soilrstToAdd.CreateFromDataset(soilrstDS);
                if (soilrstToAdd != null)
                {
                    soilrstToAdd.Name = "soil type";
                } 
            }
        }
        

        /// <summary>
        /// Prepares land cover layer (raster) if user has a landcover raster file
        /// Otherwise a uniform generic layer is created to use in processing
        /// </summary>
        /// <param name="landcovASC"></param>
        /// <param name="projFolder"></param>
        /// <param name="DEMpath"></param>
        /// <param name="OJF"></param>
        /// <param name="irrw"></param>
        /// <param name="LCDesPath"></param>
        /// <param name="LCDBPath"></param>
        public void LC_Prep(string landcovASC, string projFolder, string DEMpath, IObjectFactory OJF, IRasterWorkspace irrw, string LCDesPath, string LCDBPath)
        {
 
            // Same steps as soilPrep with landcov names; a user database file is stored as
            // landusedb.txt.
            if (landcovASC != "")
            {
                //Copy Landcover Layer to project folder
                if (System.IO.File.Exists(projFolder + @"\landcov.asc") == false)
                {
                    System.IO.File.Copy(landcovASC, projFolder + @"\landcov.asc");
                }
                //Copy  or Create description file to GPDataFiles
                if (System.IO.File.Exists(projFolder + @"\landcov.txt") == false)
                {
                    // Generated land cover lines use a space where soil lines use two commas, e.g.
                    // "3 ASCII Code 3".
                    if (LCDesPath == "")
                        DefaultDescriptionFile.noDescriptionFile(projFolder + @"\landcov.asc", "landcov.txt", projFolder);
                    else
                    {
                        System.IO.File.Copy(LCDesPath, projFolder + @"\landcov.txt");
                        if (LCDBPath != "")
                            System.IO.File.Copy(LCDBPath, projFolder + @"\landusedb.txt");
                    }
                }

                ASCII_To_Raster.atr(landcovASC, projFolder + @"\RasterDataset\landcov.tif", "INTEGER");
                lcrstDS = irrw.OpenRasterDataset(@"RasterDataset\landcov.tif");
                lcrstToAdd = (IRasterLayer)OJF.Create("esriCarto.RasterLayer");
                lcrstToAdd.CreateFromDataset(lcrstDS);
                
                if (lcrstToAdd != null)
                {
                    lcrstToAdd.Name = "landcover";
                }

            }
            else
            {
                // Uniform grid of 1s from the DEM header; conversion then reads the project copy,
                // as no user file exists.
                DefaultDescriptionFile.noASCIILayer(DEMpath, "landcov.asc", projFolder);
                ASCII_To_Raster.atr(projFolder + @"\landcov.asc", projFolder + @"\RasterDataset\landcov.tif","INTEGER");
                DefaultDescriptionFile.noDescriptionFile(projFolder + @"\landcov.asc", "landcov.txt", projFolder);
                lcrstDS = irrw.OpenRasterDataset(@"RasterDataset\landcov.tif");
                lcrstToAdd = (IRasterLayer)OJF.Create("esriCarto.RasterLayer");

                lcrstToAdd.CreateFromDataset(lcrstDS);
                
                if (lcrstToAdd != null)
                {
                    lcrstToAdd.Name = "landcover";
                }
            }
        }
        
            

    }
}
