/*
 * Unit tests of the launcher's helpers, run against small ASCII grids and text files written into
 * a temporary folder. They cover the default description files and uniform grids, the network
 * batch run, the tmpdem1 conversion, legend lookups and the unique-value renderer builders. Layer
 * converts a grid to a TIFF with ASCII_To_Raster.atr and opens it as a raster layer through the
 * factory taken from a new document's parent application. Classes flattens a renderer's classes
 * into "value label r,g,b" strings so they can be compared.
 */
using System;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using Xunit;

namespace GEOWEPPInterface1.Tests
{
    /// <summary>The rules the launcher's jobs rest on.</summary>
    public class RuleTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own folder, named from
        /// eight hex digits of a GUID.
        /// </summary>
        readonly string folder = Path.Combine(Path.GetTempPath(), "gwrules" + Guid.NewGuid().ToString("N").Substring(0, 8));

        public RuleTests() { Directory.CreateDirectory(folder); }

        /// <summary>
        /// Returns the full path, so the result can be passed straight to the helpers.
        /// </summary>
        string Write(string name, params string[] lines)
        {
            File.WriteAllLines(Path.Combine(folder, name), lines);
            return Path.Combine(folder, name);
        }

        /// <summary>
        /// This is a 4-column, 2-row header with NODATA -9999. Tests append two rows of cells or
        /// replace lines of it.
        /// </summary>
        static readonly string[] Header = { "ncols 4", "nrows 2", "xllcorner 0", "yllcorner 0", "cellsize 30", "NODATA_value -9999" };

        [Theory]
        [InlineData("soilsmap.txt", "3,,ASCII Code 3", "1,,ASCII Code 1", "7,,ASCII Code 7")]
        [InlineData("landcov.txt", "3 ASCII Code 3", "1 ASCII Code 1", "7 ASCII Code 7")]
        public void DefaultDescriptionFileListsEachValueOnceInTheOrderFound(string name, string first, string second, string third)
        {
            // The cells read in order are 3 1 -9999 3 1 7 3 -9999, so the classes come out as 3,
            // 1, 7. The double space in the second row must not produce an empty value.
            string grid = Write("grid.asc", Header.Concat(new[] { "3 1 -9999 3", "1  7 3 -9999" }).ToArray());
            DefaultDescriptionFile.noDescriptionFile(grid, name, folder);
            Assert.Equal(new[] { first, second, third }, File.ReadAllLines(Path.Combine(folder, name)));
        }

        [Fact]
        public void DefaultDescriptionFileSkipsOnlyTheNoDataValueItself()
        {
            // A one-digit NODATA value, and a header line that ends with a space.
            string grid = Write("grid.asc", Header.Take(5).Concat(new[] { "NODATA_value 0 ", "10 0 3 0", "20 0 10 3" }).ToArray());
            // The cells equal to 0 are dropped, but 10 and 20, which contain the digit 0, are
            // kept, giving 10, 3, 20 in the order found.
            DefaultDescriptionFile.noDescriptionFile(grid, "landcov.txt", folder);
            Assert.Equal(new[] { "10 ASCII Code 10", "3 ASCII Code 3", "20 ASCII Code 20" }, File.ReadAllLines(Path.Combine(folder, "landcov.txt")));
        }

        [Fact]
        public void DefaultDescriptionFileMakesAUniformLayerOnTheDemsHeader()
        {
            // This DEM row holds NODATA and ends with a space.
            string dem = Write("dem.asc", Header.Concat(new[] { "10 11  -9999 12 ", "13 14 15 16" }).ToArray());
            DefaultDescriptionFile.noASCIILayer(dem, "soilsmap.asc", folder);
            // The header is copied unchanged. Every cell, NODATA included, becomes 1, and each row
            // is written with a trailing space.
            Assert.Equal(Header.Concat(new[] { "1 1 1 1 ", "1 1 1 1 " }), File.ReadAllLines(Path.Combine(folder, "soilsmap.asc")));
            // A description file is written alongside the grid, named after it with .txt.
            Assert.Equal(new[] { "1,,ASCII Code 1" }, File.ReadAllLines(Path.Combine(folder, "soilsmap.txt")));
        }

        [Fact]
        public void CreateNetworkRunsDemanlyInAProjectFolderWithASpace()
        {
            // The space in the folder name checks that the batch run still finds the project's
            // files.
            string project = Path.Combine(folder, "My Valley");
            Directory.CreateDirectory(project);
            // The batch run needs demanly.exe and the DEM inside the project folder.
            File.Copy(Path.Combine(GeoWEPPFolder.Path, "RequiredFiles", "demanly.exe"), Path.Combine(project, "demanly.exe"));
            File.Copy(GeoWEPPFolder.Example("dem.asc"), Path.Combine(project, "dem.asc"));
            // The launcher runs the batch file with the project folder as the current directory.
            string saved = Directory.GetCurrentDirectory();
            Directory.SetCurrentDirectory(project);
            try
            {
                CreateNetwork.WriteBatchFile("\\startup.bat", project);
                // The batch file has to be written before it is run. FLOVEC.ARC only appears if
                // demanly actually ran.
                CreateNetwork.RunBatch("\\startup.bat", project);
            }
            finally { Directory.SetCurrentDirectory(saved); }
            Assert.True(File.Exists(Path.Combine(project, "FLOVEC.ARC")));
        }

        [Fact]
        public void Tmpdem1CreatorTurnsScientificNotationIntoNoDataAndWritesTmpdem1()
        {
            // The NODATA value is written in scientific notation. The cell 1.5E+02, which equals
            // 150, is also in that notation.
            string input = Write("input.asc", "ncols 3", "nrows 2", "xllcorner 0", "yllcorner 0", "cellsize 30", "NODATA_value -1E+30",
                "-1E+30 101.5   102", "1.5E+02 104 105");
            string project = Path.Combine(folder, "project");
            Directory.CreateDirectory(project);
            tmpdem1Creator.createInput(input, project);
            // Both scientific-notation cells become -9999, including 1.5E+02, and runs of spaces
            // collapse to one. The NODATA line is rewritten with four spaces before -9999.
            Assert.Equal(new[] { "ncols 3", "nrows 2", "xllcorner 0", "yllcorner 0", "cellsize 30", "NODATA_value    -9999", "-9999 101.5 102", "-9999 104 105" },
                File.ReadAllLines(Path.Combine(project, "dem.asc")));
            // tmpdem1.dat starts with "dem", then a line of columns, rows and fixed values, then
            // the rows with comma and space between cells.
            Assert.Equal(new[] { "dem", "3 ,2 , -9999 ,  9999 , 0 , 0", "-9999, 101.5, 102", "-9999, 104, 105" },
                File.ReadAllLines(Path.Combine(project, "tmpdem1.dat")));
        }

        [Fact]
        public void UVrendererFindsColoursAndLabelsByTheLegendsKeyField()
        {
            // Each legend line reads key:red,green,blue:label.
            string legend = Write("legend.txt", "12:1,2,3:Loam", "1:4,5,6:Sand", "3:7,8,9:Clay");
            // The whole key is matched: class 1 is not the line of class 12.
            Assert.Equal(new[] { 4, 5, 6 }, UVrenderer.colorRenderer2("1", legend));
            Assert.Equal(new[] { 7, 8, 9 }, UVrenderer.colorRenderer2("3", legend));
            // A key with no line gives black and, just below, an empty label.
            Assert.Equal(new[] { 0, 0, 0 }, UVrenderer.colorRenderer2("5", legend));
            Assert.Equal("Sand", UVrenderer.labelRenderer2("1", legend));
            Assert.Equal("", UVrenderer.labelRenderer2("5", legend));
            // The other lookup methods give the same colour and label for key 1.
            Assert.Equal(new[] { 4, 5, 6 }, UVrenderer.rendererColor("1", legend));
            Assert.Equal("Sand", UVrenderer.rendererLabel("1", legend));
            Assert.Equal("Sand", UVrenderer.soilRendererLabel("1", legend));
            // Without a legend, values past the line count wrap round: 6 of three lines is 3, 4 is 1.
            Assert.Equal(new[] { 7, 8, 9 }, UVrenderer.colorRendererSoilNoLegend("6", legend));
            Assert.Equal(new[] { 4, 5, 6 }, UVrenderer.colorRendererSoilNoLegend("4", legend));
        }

        [Theory]
        [InlineData(true, "12,Loam,Sandy loam", "13,Clay", "14,,Silt", "Sandy loam", "Clay", "Silt")]
        [InlineData(false, "12 Mixed forest", "13 Grass", "14 Crop land", "Mixed forest", "Grass", "Crop land")]
        public void SoilrstCreate2LabelsEachValueFromTheDescriptionFile(bool isSoil, string d1, string d2, string d3, string l1, string l2, string l3)
        {
            // The grid's classes are 12, 13 and 14, with one NODATA cell.
            string grid = Write("classes.asc", Header.Concat(new[] { "12 13 -9999 14", "14 13 12 12" }).ToArray());
            // The blank line must be skipped. Soil labels are the last comma field, so "14,,Silt"
            // gives Silt. Land-cover labels are everything after the first space, so "14 Crop
            // land" gives Crop land.
            string description = Write("description.txt", d1, "", d2, d3);
            string colours = Write("colours.txt", "1:1,1,1", "2:2,2,2", "3:3,3,3", "4:4,4,4");
            var renderer = new RasterUniqueValueRenderer();
            RendererCreator.SoilrstCreate2(Layer(grid, "INTEGER"), renderer, factory, colours, description, isSoil);
            // The colours wrap over the four colour lines: 12 mod 4 is 0 and takes the fourth
            // line, 13 takes the first and 14 the second.
            Assert.Equal(new[] { "12 " + l1 + " 4,4,4", "13 " + l2 + " 1,1,1", "14 " + l3 + " 2,2,2" }, Classes(renderer));
        }

        [Fact]
        public void RenderersTakeASingleValueAndARasterWithoutAttributeTable()
        {
            string legend = Write("legend.txt", "1:1,1,1:One", "2:2,2,2:Two");
            // Every cell but one is 2, so this grid holds a single value.
            IRasterLayer single = Layer(Write("single.asc", Header.Concat(new[] { "2 2 -9999 2", "2 2 2 2" }).ToArray()), "INTEGER");
            // This FLOAT grid, with a 1.5 cell, gives a raster without an attribute table.
            IRasterLayer noTable = Layer(Write("float.asc", Header.Concat(new[] { "1.5 2 -9999 2", "2 2 2 2" }).ToArray()), "FLOAT");
            // There is one fresh renderer for each of the five calls below.
            RasterUniqueValueRenderer[] renderers = Enumerable.Range(0, 5).Select(i => new RasterUniqueValueRenderer()).ToArray();
            using (var dialogs = new GeoWEPP.Tests.Dialogs())
            {
                RendererCreator.rstCreate(single, renderers[0], factory, legend);
                RendererCreator.SoilrstCreate(single, renderers[1], factory, legend);
                RendererCreator.rstCreate(noTable, renderers[2], factory, legend);
                RendererCreator.SoilrstCreate2(noTable, renderers[3], factory, legend, legend, true);
                RendererCreator.RasterUniqueRender(noTable, "cyan", "channels", renderers[4], factory);
                // None of the builders shows a message on these rasters.
                Assert.Empty(dialogs.Seen);
            }
            // A single-value raster still gets its one class, labelled from the legend.
            Assert.Equal(new[] { "2 Two 2,2,2" }, Classes(renderers[0]));
            Assert.Equal(new[] { "2 Two 2,2,2" }, Classes(renderers[1]));
            // The float raster yields no classes, yet RasterUniqueRender still sets its renderer
            // on the layer.
            Assert.All(renderers.Skip(2), r => Assert.Empty(r.Classes));
            Assert.Same(renderers[4], noTable.Renderer);
        }

        /// <summary>
        /// The factory is taken from a new document's parent application. It creates the raster
        /// layers and is passed to every renderer builder.
        /// </summary>
        readonly IObjectFactory factory = (IObjectFactory)new MxDocumentClass().Parent;

        /// <summary>A raster layer on the grid converted to the data type.</summary>
        IRasterLayer Layer(string grid, string type)
        {
            // The TIFF takes the grid's name and sits in the same folder, which is the folder the
            // workspace opens.
            string name = Path.GetFileNameWithoutExtension(grid) + ".tif";
            ASCII_To_Raster.atr(grid, Path.Combine(folder, name), type);
            var layer = (IRasterLayer)factory.Create("esriCarto.RasterLayer");
            layer.CreateFromDataset(((ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace)new ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory()
                .OpenFromFile(folder, 0)).OpenRasterDataset(name));
            return layer;
        }

        static string[] Classes(RasterUniqueValueRenderer renderer)
        {
            // Rgb holds red in the low byte, then green, then blue, so 0x030201 reads as 1,2,3.
            return renderer.Classes.Select(c => c.Value + " " + c.Label + " " + (c.Rgb & 255) + "," + (c.Rgb >> 8 & 255) + "," + (c.Rgb >> 16 & 255)).ToArray();
        }
    }
}
