using ESRI.ArcGIS.ConversionTools;
using ESRI.ArcGIS.Geoprocessor;

namespace GEOWEPPInterface1
{
    class ASCII_To_Raster
    {
        /// <summary>
        /// Converts an ASCII grid file to a raster of the data type (INTEGER or FLOAT) with the
        /// Conversion toolbox tool, as the add-in's modMiscProgs.ASCII_To_Raster does.
        /// </summary>
        public static void atr(string input_asc, string output_raster, string datatype)
        {
            ASCIIToRaster tool = new ASCIIToRaster();
            tool.in_ascii_file = input_asc;
            tool.out_raster = output_raster;
            tool.data_type = datatype;
            Geoprocessor gp = new Geoprocessor();
            gp.Execute(tool, null);
        }
    }
}
