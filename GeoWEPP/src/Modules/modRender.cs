using System;
using System.Windows.Forms;
using System.Linq;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geodatabase;

namespace GeoWEPP.Modules
{
    /// <summary>
    /// Renders the erosion class rasters, whose Value field holds a class code from 1 to 10, as a
    /// unique value legend with one fixed colour and label per class.
    /// </summary>
    class modRender
    {
        /// <summary>
        ///  This function renders Onsite and Offsite erosion layers accordingly
        /// </summary>
        /// <param name="pRasterLayer"></param>
        /// <param name="pLayerType" ></param>
        public void ErosionRender(IRasterLayer pRasterLayer, String pLayerType)
        {
            // Every failure below is shown in a message box and swallowed, so callers cannot tell
            // whether the layer was symbolised.
            try
            {
                string SedSoilLoss = null;
                // Any value other than "onsite", including null, is treated as offsite and
                // labelled as sediment yield.
                if (pLayerType == "onsite")   //The erosion layer is onsite
                    SedSoilLoss = "Soil Loss";
                else  //The erosion layer is offsite
                    SedSoilLoss = "Sediment Yield";

                // If the first band has no attribute table this is null and RowCount throws, which
                // ends up in the catch below.
                ITable attributeTable = GetAttributeTableFromUniqueValueRaster(pRasterLayer);
                int TotalRowCount;
                TotalRowCount = attributeTable.RowCount(null);

                // The scheme has one row per attribute table row, in the same order, so row i of
                // the scheme matches row i of the table.
                string[,] sColorValueAndLabel = CreateErosionSymScheme(pRasterLayer, SedSoilLoss);
                int[,] iColorValue = new int[TotalRowCount, 3];
                string[] sLabel = new string[TotalRowCount];

                for (int i = 0; i < TotalRowCount; i++)
                {
                    // Each colour is stored as "R G B" separated by single spaces, so splitting
                    // gives exactly three parts. A row whose Value is not 1 to 10 keeps a null
                    // colour, and Split then throws here.
                    string[] sRGB = sColorValueAndLabel[i, 0].Split(' ');
                    for (int j = 0; j < 3; j++)
                        iColorValue[i, j] = Convert.ToInt32(sRGB[j]);
                    sLabel[i] = sColorValueAndLabel[i, 1];
                }
                // The colours and labels are passed by row index, so RasterUniqueRender must read
                // the table in the same row order.
                RasterUniqueRender(pRasterLayer, iColorValue, sLabel);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in generating erosion symbology for " + pRasterLayer.Name + " layer:\n" + ex.Message, "ESRI AddIn Error");
            }

        }


        /// <summary>
        ///  This function create color and label scheme for soil loss or sediment yield
        /// </summary>
        /// <param name="pRasterLayer"></param>
        /// <param name="pLayerType" ></param>
        /// <returns>an 2D array that stores color value and label</returns>
        private string[,] CreateErosionSymScheme(IRasterLayer pRasterLayer, String pLayerType)
        {
            // get attribute table of the raster
            ITable attributeTable = GetAttributeTableFromUniqueValueRaster(pRasterLayer);
            // The array is sized before the try block, so a missing attribute table throws out of
            // this method instead of reaching its message box.
            string[,] result = new string[attributeTable.RowCount(null), 2];   //2D array: one column for color value and one column for label
            try
            {
                // Both this method and RasterUniqueRender read the class code from the "Value"
                // field.
                string sFieldName_Value = "Value";

                // get the field index
                int indexFieldValue = attributeTable.FindField(sFieldName_Value);

                //Go through each row and add value
                for (int i = 0; i < attributeTable.RowCount(null); i++)
                {
                    // Rows are fetched by position from 0 to RowCount - 1. This relies on the
                    // object IDs of the raster attribute table running from 0 with no gaps.
                    IRow row = attributeTable.GetRow(i);

                    // The class codes are fixed: 1 and 2 are deposition, 3 to 10 are erosion rates
                    // that rise in steps up to over 4 T. Any other code leaves both columns of the
                    // row null.
                    switch (Convert.ToInt32(row.get_Value(indexFieldValue)))
                    {
                        case 1:  //deposition - def.: > 1 T/ha/yr - 
                            result[i, 0] = "255 255 0"; //Yellow
                            result[i, 1] = "Deposition > 1T";
                            break;
                        case 2:
                            result[i, 0] = "255 255 155"; // Light Yellow
                            result[i, 1] = "Deposition < 1T";
                            break;
                        case 3:
                            result[i, 0] = "56 168 0"; //Dark green break1- def.: >0 and <=1/4 T/ha/yr
                            // pLayerType here is the display text ("Soil Loss" or "Sediment
                            // Yield"), so a label reads, for example, "0T <= Soil Loss < 1/4T".
                            result[i, 1] = "0T <= " + pLayerType + " < 1/4T";
                            break;
                        case 4:
                            result[i, 0] = "76 230 0"; //Green break2. def.: >1/4 and <=1/2 T/ha/yr
                            result[i, 1] = "1/4T <= " + pLayerType + " < 1/2T";
                            break;
                        case 5:
                            result[i, 0] = "85 255 0"; //Light Green break3. def.: >1/2 and <=3/4 T/ha/yr
                            result[i, 1] = "1/2T <= " + pLayerType + " < 3/4T";
                            break;
                        case 6:
                            result[i, 0] = "163 255 115"; // Lightest green break4. def.: >3/4 and <=1T/ha/yr
                            result[i, 1] = "3/4T <= " + pLayerType + " < 1T";
                            break;
                        case 7:
                            result[i, 0] = "255 190 190"; //Lightest red break5. def.: >1 and <= 2T/ha/yr
                            result[i, 1] = "1T <= " + pLayerType + " < 2T";
                            break;
                        case 8:
                            result[i, 0] = "255 127 127"; // Light red break6. def.: >2 and <=3T/ha/yr
                            result[i, 1] = "2T <= " + pLayerType + " < 3T";
                            break;
                        case 9:
                            result[i, 0] = "255 0 0"; // Medium red break7. def: >3 and <=4T/ha/yr
                            result[i, 1] = "3T <= " + pLayerType + " < 4T";
                            break;
                        case 10:
                            result[i, 0] = "230 0 0"; // Dark red break8. def.: >4T/ha/yr
                            result[i, 1] = pLayerType + " > 4T";
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in creating erosion color scheme for " + pRasterLayer.Name + " layer:\n" + ex.Message, "ESRI AddIn Error");
            }
            // If an exception is caught, the rows that were not filled stay null.
            return result;
        }


        /// <summary>
        /// This function renders one value in each class
        /// </summary>
        /// <param name="pRasterLayer"></param>
        /// <param name="pColorValue" >a two dimension array to store 3 RGB value for each class</param>
        /// <param name="pLabel" >a 1D array to store lable for each class</param>
        public void RasterUniqueRender(IRasterLayer pRasterLayer, int[,] pColorValue, string[] pLabel)
        {
            // Colours are applied in row order: pColorValue and pLabel must have at least RowCount
            // entries, in the same order as the attribute table rows.
            try
            {
                // get the raster dataset of the inputted raster
                IRaster pRaster = pRasterLayer.Raster;

                //get attribute table of the raster in the input folder
                ITable attributeTable = GetAttributeTableFromUniqueValueRaster(pRasterLayer);

                int TotalRowCount = 0;
                // This null check only protects the row count; FindField on the next lines still
                // throws when there is no table.
                if (attributeTable != null)
                {
                    TotalRowCount = attributeTable.RowCount(null);
                }

                //Field name in the attribute table of each new raster
                string sFieldName_Value = "Value";

                // get the field index
                int indexFieldValue = attributeTable.FindField(sFieldName_Value);


                //set pixel value to the class of the unique value raster
                IRasterUniqueValueRenderer pUniqueValueRenderer = new RasterUniqueValueRenderer();
                IRasterRenderer pRasterRenderer = pUniqueValueRenderer as IRasterRenderer;
                // The raster is attached and Update is called before the classes are set up, so
                // the renderer is bound to this raster.
                pRasterRenderer.Raster = pRaster;
                pRasterRenderer.Update();

                //define rgb color
                IRgbColor pRgbColor = new RgbColor();
                // One colour and one fill symbol object are reused for every class; each class
                // keeps its own colour only if set_Symbol stores a copy of the symbol.
                ISimpleFillSymbol pSimpleFillSymbol = new SimpleFillSymbol();

                //set class tile
                pUniqueValueRenderer.HeadingCount = 1;

                //set class tile of the unique value raster
                if (TotalRowCount > 1)
                    pUniqueValueRenderer.set_Heading(0, "All Data Values");
                else
                    pUniqueValueRenderer.set_Heading(0, "");

                // The class count must be set before classes 0 to TotalRowCount - 1 are filled by
                // index.
                pUniqueValueRenderer.set_ClassCount(0, TotalRowCount);

                //set rgb value and label to the class of the unique value raster
                pUniqueValueRenderer.Field = sFieldName_Value;

                for (int i = 0; i < TotalRowCount; i++)
                {
                    IRow row = attributeTable.GetRow(i);
                    object uniqueValue = row.get_Value(indexFieldValue);
                    pUniqueValueRenderer.AddValue(0, i, uniqueValue);
                    pUniqueValueRenderer.set_Label(0, i, pLabel[i]);
                    // ToWin32 packs the colour in BGR order, which is what IRgbColor.RGB expects.
                    // For example, 255 255 0 becomes 0x00FFFF.
                    pRgbColor.RGB = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.FromArgb(pColorValue[i, 0], pColorValue[i, 1], pColorValue[i, 2]));
                    pSimpleFillSymbol.Color = pRgbColor;
                    pUniqueValueRenderer.set_Symbol(0, i, pSimpleFillSymbol as ISymbol);
                }

                // apply the renderer to the raster layer
                pRasterRenderer.Update();
                // The renderer is updated again after all classes are set, and only then assigned
                // to the layer.
                pRasterLayer.Renderer = pUniqueValueRenderer as IRasterRenderer;
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in rendering unique value in " + pRasterLayer.Name + ":\n" + ex.Message, "ESRI AddIn Error");
            }
        }


        /// <summary>
        /// This function retrieves the attribute table from a unique value raster
        /// </summary>
        /// <param name="pRasterLayer" >the sand, silt, clay layers</param>
        /// <returns>the attribute table of the raster</returns>
        private ITable GetAttributeTableFromUniqueValueRaster(IRasterLayer pRasterLayer)
        {
            //get attribute table of the raster in the input folder
            ITable attributeTable = null;
            // Only the first band's table is read. The method returns null when that band has no
            // table or when any error occurs.
            try
            {
                //get access to the raster
                IRaster pRaster = pRasterLayer.Raster;

                //Get the first band
                IRasterBandCollection pRasterBandCol = pRaster as IRasterBandCollection;
                // Item(0) is the first band; a multiband raster's other bands are ignored.
                IRasterBand pRasterBand = pRasterBandCol.Item(0);
                bool HasTable = false;
                pRasterBand.HasTable(out HasTable);
                if (HasTable)
                {
                    attributeTable = pRasterBand.AttributeTable;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in getting access to the attribute table of " + pRasterLayer.Name + " layer:\n" + ex.Message, "ESRI AddIn Error");

            }
            return attributeTable;
        }

    }
}
