/*
 * Builds unique-value renderers for ArcGIS raster layers from the attribute table of the raster's
 * first band, adds one class per table row keyed on the "Value" field, and then assigns the
 * renderer to the layer. The methods differ in where each class gets its color and label:
 * UVrenderer lookups against an info file, one named color and one label for every class, or
 * UVrenderer colors with labels parsed from a separate description file. Each call creates one
 * color object and one fill symbol object and hands that symbol to set_Symbol for every row. Every
 * method except RasterUniqueRender catches exceptions and shows them in a message box.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;

namespace GEOWEPPInterface1
{
    class RendererCreator
    {
        /// <summary>
        /// Each table row's Value is passed as text, together with infoFile, to
        /// UVrenderer.rendererColor and rendererLabel. The color lookup must return at least three
        /// entries, which are read as red, green and blue. Values outside 0–255 make FromArgb
        /// throw, and the catch turns that into a message box.
        /// </summary>
        public static void rstCreate(IRasterLayer pRasterLayer, IRasterUniqueValueRenderer pRUVR, IObjectFactory IOF,
            string infoFile)
        {
            // Error Handling for External Functions
            try
            {
                string label = "unassigned";
                IRaster pRas = pRasterLayer.Raster;

                IRasterBandCollection pRasCol = pRas as IRasterBandCollection;

                // Only band 0 is read, so for a multiband raster the classes come from the first
                // band's table alone.
                IRasterBand pRasBand = pRasCol.Item(0);

                ITable pTable = null;

                int rowCount = 0;
                bool bFlag = false;

                pRasBand.HasTable(out bFlag);

                // Without an attribute table, rowCount stays 0 and the loop is skipped. The layer
                // still receives the renderer, with no classes.
                if (bFlag == true)
                {
                    pTable = pRasBand.AttributeTable;
                    rowCount = pTable.RowCount(null);
                }

                string strField = "Value";

                // -1 also marks the no-table case, in which the loop below never runs.
                int iField = bFlag ? pTable.FindField(strField) : -1;

                IRasterRenderer pRasterRen = pRUVR as IRasterRenderer;

                // The renderer is bound to this raster before any heading or class is set. Update
                // is called again after the loop, once all classes exist.
                pRasterRen.Raster = pRas;
                pRasterRen.Update();

                IRgbColor pRGBColor = (IRgbColor) IOF.Create("esriDisplay.RgbColor");
                ISimpleFillSymbol simpFS = (ISimpleFillSymbol) IOF.Create("esriDisplay.SimpleFillSymbol");

                pRUVR.HeadingCount = 1;

                // Heading, class count and field are set only when rows exist, so an empty table
                // leaves one heading with no classes.
                if (rowCount > 0)
                {
                    pRUVR.set_Heading(0, "All Data Values");
                    pRUVR.set_ClassCount(0, rowCount);
                    pRUVR.Field = strField;
                }

                for (int i = 0; i < rowCount; i++)
                {
                    IRow pRow = pTable.GetRow(i);

                    object xVal = pRow.Value[iField];
                    Console.WriteLine(xVal);

                    int[] rgb = UVrenderer.rendererColor(Convert.ToString(xVal), infoFile);

                    // ToWin32 packs red into the low byte, then green, then blue, the layout
                    // IRgbColor.RGB takes. For example, (255, 0, 0) becomes 255 and (0, 0, 255)
                    // becomes 16711680.
                    pRGBColor.RGB =
                        System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.FromArgb(rgb[0], rgb[1], rgb[2]));
                    label = UVrenderer.rendererLabel(Convert.ToString(xVal), infoFile);

                    // Class i receives exactly this row's value, so the classes follow the table's
                    // row order rather than a sorted order of values.
                    pRUVR.AddValue(0, i, xVal);
                    pRUVR.set_Label(0, i, label);

                    // The shared symbol is given this row's color just before it is handed to
                    // class i.
                    simpFS.Color = pRGBColor;
                    pRUVR.set_Symbol(0, i, simpFS as ISymbol);
                }

                pRasterRen.Update();
                // The renderer is assigned only after every row succeeds. An exception in any row
                // skips this step and leaves the layer's previous renderer in place.
                pRasterLayer.Renderer = (IRasterRenderer) pRUVR;
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in rendering unique value in " + pRasterLayer.Name + ":" + "\n" + ex.Message);
            }
        }

        /// <summary>
        /// Gives every class the same color, looked up by name through Color.FromName, and the same
        /// label pLabel. An unknown name yields a color whose channels are all zero, which packs to
        /// 0 (black). This method has no try/catch, so errors reach the caller.
        /// </summary>
        public static void RasterUniqueRender(IRasterLayer pRasterLayer, string pColorName, string pLabel,
            IRasterUniqueValueRenderer pRUVR, IObjectFactory IOF)
        {
            IRaster pRas = pRasterLayer.Raster;

            IRasterBandCollection pRasCol = pRas as IRasterBandCollection;

            IRasterBand pRasBand = pRasCol.Item(0);

            ITable pTable = null;

            int rowCount = 0;
            bool bFlag = false;

            pRasBand.HasTable(out bFlag);

            if (bFlag)
            {
                pTable = pRasBand.AttributeTable;
                rowCount = pTable.RowCount(null);
            }

            string strField = "Value";

            int iField = bFlag ? pTable.FindField(strField) : -1;

            IRgbColor pRGBColor = (IRgbColor) IOF.Create("esriDisplay.RgbColor");
            pRGBColor.RGB = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.FromName(pColorName));

            ISimpleFillSymbol simpFS = (ISimpleFillSymbol) IOF.Create("esriDisplay.SimpleFillSymbol");
            simpFS.Color = pRGBColor;

            IRasterRenderer pRasterRen = pRUVR as IRasterRenderer;

            pRasterRen.Raster = pRas;
            pRasterRen.Update();

            pRUVR.HeadingCount = 1;

            // Unlike the other methods, this one sets heading, class count and field even when
            // rowCount is 0.
            pRUVR.set_Heading(0, "All Data Values");
            pRUVR.set_ClassCount(0, rowCount);
            pRUVR.Field = strField;

            for (int i = 0; i < rowCount; i++)
            {
                IRow pRow = pTable.GetRow(i);

                object xVal = pRow.Value[iField];

                Console.WriteLine(xVal);
                Console.WriteLine(xVal.GetType());

                pRUVR.AddValue(0, i, xVal);
                pRUVR.set_Label(0, i, pLabel);
                pRUVR.set_Symbol(0, i, simpFS as ISymbol);
            }

            pRasterRen.Update();
            pRasterLayer.Renderer = (IRasterRenderer) pRUVR;
        }

        /// <summary>
        /// Follows the same steps as rstCreate, but colors and labels come from
        /// UVrenderer.colorRenderer2 and labelRenderer2.
        /// </summary>
        public static void SoilrstCreate(IRasterLayer pRasterLayer, IRasterUniqueValueRenderer pRUVR, IObjectFactory IOF,
            string infoFile)
        {
            // Error Handling for External Functions
            try
            {
                string label = "unassigned";
                IRaster pRas = pRasterLayer.Raster;

                IRasterBandCollection pRasCol = pRas as IRasterBandCollection;

                IRasterBand pRasBand = pRasCol.Item(0);

                ITable pTable = null;

                int rowCount = 0;
                bool bFlag = false;

                pRasBand.HasTable(out bFlag);

                if (bFlag == true)
                {
                    pTable = pRasBand.AttributeTable;
                    rowCount = pTable.RowCount(null);
                }

                string strField = "Value";

                int iField = bFlag ? pTable.FindField(strField) : -1;

                IRasterRenderer pRasterRen = pRUVR as IRasterRenderer;

                pRasterRen.Raster = pRas;
                pRasterRen.Update();

                IRgbColor pRGBColor = (IRgbColor) IOF.Create("esriDisplay.RgbColor");
                ISimpleFillSymbol simpFS = (ISimpleFillSymbol) IOF.Create("esriDisplay.SimpleFillSymbol");

                pRUVR.HeadingCount = 1;

                if (rowCount > 0)
                {
                    pRUVR.set_Heading(0, "All Data Values");
                    pRUVR.set_ClassCount(0, rowCount);
                    pRUVR.Field = strField;
                }

                for (int i = 0; i < rowCount; i++)
                {
                    IRow pRow = pTable.GetRow(i);

                    object xVal = pRow.Value[iField];
                    Console.WriteLine(xVal);

                    int[] rgb = UVrenderer.colorRenderer2(Convert.ToString(xVal), infoFile);

                    pRGBColor.RGB =
                        System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.FromArgb(rgb[0], rgb[1], rgb[2]));
                    label = UVrenderer.labelRenderer2(Convert.ToString(xVal), infoFile);

                    pRUVR.AddValue(0, i, xVal);
                    pRUVR.set_Label(0, i, label);

                    simpFS.Color = pRGBColor;
                    pRUVR.set_Symbol(0, i, simpFS as ISymbol);
                }

                pRasterRen.Update();
                pRasterLayer.Renderer = (IRasterRenderer) pRUVR;
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in rendering unique value in " + pRasterLayer.Name + ":" + "\n" + ex.Message);
            }
        }

        /// <summary>
        /// Colors come from UVrenderer.colorRendererSoilNoLegend with infoFile, while labels are
        /// parsed from the text file at DesFPath. IsSoil selects how each line of that file is
        /// split.
        /// </summary>
        public static void SoilrstCreate2(IRasterLayer pRasterLayer, IRasterUniqueValueRenderer pRUVR,
            IObjectFactory IOF, string infoFile, string DesFPath, bool IsSoil)
        {
            // Error Handling for External Functions
            try
            {
                string label = "unassigned";
                IRaster pRas = pRasterLayer.Raster;

                IRasterBandCollection pRasCol = pRas as IRasterBandCollection;

                IRasterBand pRasBand = pRasCol.Item(0);

                ITable pTable = null;

                int rowCount = 0;
                bool bFlag = false;

                pRasBand.HasTable(out bFlag);

                if (bFlag == true)
                {
                    pTable = pRasBand.AttributeTable;
                    rowCount = pTable.RowCount(null);
                }

                string strField = "Value";

                int iField = bFlag ? pTable.FindField(strField) : -1;

                IRasterRenderer pRasterRen = pRUVR as IRasterRenderer;

                pRasterRen.Raster = pRas;
                pRasterRen.Update();

                IRgbColor pRGBColor = (IRgbColor) IOF.Create("esriDisplay.RgbColor");
                ISimpleFillSymbol simpFS = (ISimpleFillSymbol) IOF.Create("esriDisplay.SimpleFillSymbol");

                pRUVR.HeadingCount = 1;

                if (rowCount > 0)
                {
                    pRUVR.set_Heading(0, "All Data Values");
                    pRUVR.set_ClassCount(0, rowCount);
                    pRUVR.Field = strField;
                }

                for (int i = 0; i < rowCount; i++)
                {
                    IRow pRow = pTable.GetRow(i);

                    // The value becomes a string here, so it is matched as text against the first
                    // token of each description line. A value of 7 matches a line starting "7" but
                    // not one starting "07". AddValue also receives this string rather than the
                    // raw field value.
                    string xVal = pRow.Value[iField].ToString();
                    Console.WriteLine(xVal);

                    int[] rgb = UVrenderer.colorRendererSoilNoLegend(Convert.ToString(xVal), infoFile);

                    pRGBColor.RGB =
                        System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.FromArgb(rgb[0], rgb[1], rgb[2]));
                    // A value with no label line of its own is "unassigned".
                    label = "unassigned";
                    // The description file is read again for every row. Null and empty lines are
                    // dropped before splitting.
                    string[] readText = File.ReadAllLines(DesFPath).Where(val => !string.IsNullOrEmpty(val)).ToArray();
                    if (!IsSoil)
                    {
                        // No break follows a match, so the last matching line wins.
                        foreach (string s in readText)
                        {
                            // Non-soil lines take the form code, space, label. For example, "12
                            // Mixed forest" splits into "12" and "Mixed forest", because the limit
                            // of 2 keeps later spaces inside the label.
                            string[] parts = s.Split(new[] {' '}, 2,
                                StringSplitOptions.RemoveEmptyEntries); // removes the empty splits
                            if (xVal == parts[0] && parts.Length > 1) label = parts[1];
                        }
                    }
                    else
                    {
                        foreach (string s in readText)
                        {
                            // Soil lines are comma-separated, with at most three parts. For
                            // "5,A,B" the label is "B", and for "5,A" it is "A". The limit of 3
                            // keeps any further commas in the third part, so "5,A,B,C" gives
                            // "B,C".
                            string[] parts = s.Split(new[] {','}, 3,
                                StringSplitOptions.RemoveEmptyEntries); // removes the empty splits
                            if (xVal == parts[0] && parts.Length > 1)
                                if (parts.Length == 2)
                                    label = parts[1];
                                else if (string.IsNullOrEmpty(parts[2]))
                                    label = parts[1];
                                else
                                    label = parts[2];
                        }
                    }

                    pRUVR.AddValue(0, i, xVal);
                    pRUVR.set_Label(0, i, label);

                    simpFS.Color = pRGBColor;
                    pRUVR.set_Symbol(0, i, simpFS as ISymbol);
                }

                pRasterRen.Update();
                pRasterLayer.Renderer = (IRasterRenderer) pRUVR;
            }
            catch (Exception ex)
            {
                // This catch covers failures in the ArcGIS calls, a missing file at DesFPath, and
                // a color list with fewer than three entries.
                MessageBox.Show("Error in rendering unique value in " + pRasterLayer.Name + ":" + "\n" + ex.Message);
            }
        }
    }
}
