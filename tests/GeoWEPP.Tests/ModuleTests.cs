/*
 * Tests the add-in's module classes in this process against an AddInHost project folder and its
 * map document. They cover how WorkingDirectory reads GeoWEPPDirInfo.txt, how modRasterDataManager
 * finds, deletes and adds raster layers, and how modRender labels and colours erosion classes.
 * Message boxes raised along the way are answered by Dialogs, which records each title and text in
 * Seen. SaveCommandTests instead runs the save commands through the host's ArcMap process and
 * checks the document written and the table of contents printed.
 */
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.ConversionTools;
using GeoWEPP.Modules;
using Xunit;

namespace GeoWEPP.Tests
{
    /// <summary>The add-in's own rules, through its classes joined to the ArcMap stand-in.</summary>
    public class ModuleTests
    {
        [Fact]
        public void WorkingDirectoryNamesTheDocumentsFolderAndTheGeoWeppFolders()
        {
            using (var host = new AddInHost())
            {
                File.WriteAllLines(host.FilePath("GeoWEPPDirInfo.txt"), new[] { "GeoWEPP Directory:", "/opt/GeoWEPP", "", "WEPP Directory", "/opt/GeoWEPP\\WEPP" });
                Assert.Equal(host.Folder, WorkingDirectory.WorkingDir);
                Assert.Equal("/opt/GeoWEPP", WorkingDirectory.GeoWEPPDir);
                Assert.Equal("/opt/GeoWEPP\\WEPP", WorkingDirectory.WEPPDir);
            }
        }

        [Fact]
        public void WorkingDirectoryTellsWhenGeoWeppDirInfoIsShort()
        {
            using (var host = new AddInHost())
            using (var dialogs = new Dialogs())
            {
                // Only three lines, so there is no fifth line; WEPPDir is null and one error box
                // titled "ESRI AddIn Error" is shown.
                File.WriteAllLines(host.FilePath("GeoWEPPDirInfo.txt"), new[] { "GeoWEPP Directory:", "/opt/GeoWEPP", "" });
                Assert.Equal("/opt/GeoWEPP", WorkingDirectory.GeoWEPPDir);
                Assert.Null(WorkingDirectory.WEPPDir);
                Assert.StartsWith("ESRI AddIn Error|Error in getting WEPP directory", dialogs.Seen.Single());
            }
        }

        [Fact]
        public void CheckLayerUniqueCountsTheLayersOfAName()
        {
            // The arguments read as name and file pairs, giving one Network.tif layer and two
            // layers named soil type.
            using (var host = new AddInHost("Network.tif", "net.asc", "soil type", "soil.asc", "soil type", "soil2.asc"))
            {
                var manager = new modRasterDataManager();
                var map = host.Document.FocusMap;
                // True only for exactly one layer of the name; two layers and no layer (DEM) both
                // give false.
                Assert.True(manager.CheckLayerUnique("Network.tif", map));
                Assert.False(manager.CheckLayerUnique("soil type", map));
                Assert.False(manager.CheckLayerUnique("DEM", map));
            }
        }

        [Fact]
        public void DeleteRasterLayerAndDatasetRemovesTheLayerAndTheFileItShows()
        {
            using (var host = new AddInHost("Channels", "RasterDataset/Network.tif"))
            {
                // Rows of the grid; the file must exist so its removal can be checked.
                host.WriteGrid("RasterDataset/Network.tif", "1 -9999", "1 1");
                new modRasterDataManager().DeleteRasterLayerAndDataset("Channels", host.Document.FocusMap);
                Assert.Equal(0, host.Document.FocusMap.LayerCount);
                Assert.False(File.Exists(host.FilePath("RasterDataset/Network.tif")));
                // The saved document text must no longer mention the layer name at all.
                Assert.DoesNotContain("Channels", File.ReadAllText(host.DocumentPath));
            }
        }

        [Fact]
        public void DeleteRasterLayerAndDatasetFallsBackToTheDatasetOfTheLayersName()
        {
            using (var host = new AddInHost())
            {
                // No layer is in the map, so the dataset is found by the layer name alone;
                // Other.tif shows that only that file goes.
                host.WriteGrid("RasterDataset/Subcatchments.tif", "11 14", "12 14");
                host.WriteGrid("RasterDataset/Other.tif", "1 1", "1 1");
                new modRasterDataManager().DeleteRasterLayerAndDataset("Subcatchments.tif", host.Document.FocusMap);
                Assert.False(File.Exists(host.FilePath("RasterDataset/Subcatchments.tif")));
                Assert.True(File.Exists(host.FilePath("RasterDataset/Other.tif")));
            }
        }

        [Fact]
        public void CreateErosionPatternAddsTheLayersOfTheClassedGrids()
        {
            using (var host = new AddInHost())
            using (var dialogs = new Dialogs())
            {
                // The classed grids and their names as the task manager leaves them; the loss
                // grids they came from need not be there.
                host.WriteGrid("weppfloss.asc", "1 2 3", "4 5 6");
                host.WriteGrid("wepploss.asc", "7 8 9", "10 3 3");
                // The names use a backslash before Onsite2 and Offsite2, written in that order.
                File.WriteAllLines(host.FilePath("gridnames.txt"), new[] { host.Folder + "\\Onsite2", host.Folder + "\\Offsite2" });
                // Passing false, no message box may appear, as checked on the next line.
                new modRasterDataManager().CreateErosionPattern(host.FilePath("gridnames.txt"), host.Document, false);
                Assert.Empty(dialogs.Seen);
                var map = host.Document.FocusMap;
                // Layers are expected as Offsite2.tif then Onsite2.tif, the reverse of their order
                // in gridnames.txt.
                Assert.Equal(new[] { "Offsite2.tif", "Onsite2.tif" }, Enumerable.Range(0, map.LayerCount).Select(i => map.get_Layer(i).Name));
            }
        }

        [Theory]
        [InlineData("onsite", "Soil Loss")]
        [InlineData("offsite", "Sediment Yield")]
        public void ErosionRenderGivesEachClassItsColourAndLabel(string layerType, string quantity)
        {
            using (var host = new AddInHost())
            {
                // Holds every class value 1 to 10 plus a -9999 cell, so each of the ten classes
                // has a cell.
                host.WriteGrid("classes.asc", "1 2 3 4 5", "6 7 8 9 10", "-9999 10 3 3 1");
                // Converted to an INTEGER raster under RasterDataset, then fetched back as a layer
                // by its file name.
                new modMiscProgs().ASCII_To_Raster(host.FilePath("classes.asc"), host.FilePath("RasterDataset/Loss.tif"), "INTEGER");
                var layer = new modRasterDataManager().GetRasterLayer("Loss.tif", host.Document.FocusMap);
                new modRender().ErosionRender(layer, layerType);
                // Every class line of the saved document, in file order.
                var classes = File.ReadAllLines(host.DocumentPath).Where(l => l.StartsWith("class")).ToArray();
                // Yellow for deposition, four greens below T and four reds from 1T up, the same
                // for both layer types apart from the quantity in the label.
                Assert.Equal(new[] {
                    "class\t1\tDeposition > 1T\t255,255,0", "class\t2\tDeposition < 1T\t255,255,155",
                    "class\t3\t0T <= " + quantity + " < 1/4T\t56,168,0", "class\t4\t1/4T <= " + quantity + " < 1/2T\t76,230,0",
                    "class\t5\t1/2T <= " + quantity + " < 3/4T\t85,255,0", "class\t6\t3/4T <= " + quantity + " < 1T\t163,255,115",
                    "class\t7\t1T <= " + quantity + " < 2T\t255,190,190", "class\t8\t2T <= " + quantity + " < 3T\t255,127,127",
                    "class\t9\t3T <= " + quantity + " < 4T\t255,0,0", "class\t10\t" + quantity + " > 4T\t230,0,0" }, classes);
            }
        }
    }

    /// <summary>The commands that need no task manager, run by the ArcMap stand-in host.</summary>
    public class SaveCommandTests
    {
        [Fact]
        public void SaveProjectSavesTheDocumentAndArcMapGoesOn()
        {
            using (var host = new AddInHost("Network.tif", "RasterDataset/Network.tif"))
            {
                host.WriteGrid("RasterDataset/Network.tif", "1 -9999", "1 1");
                string output = host.RunArcMap("SaveProject");
                Assert.StartsWith("# GeoWEPP map document", File.ReadAllLines(host.DocumentPath)[0]);
                Assert.Contains("layer\tNetwork.tif\t" + host.FilePath("RasterDataset/Network.tif"), File.ReadAllLines(host.DocumentPath));
                // The printed table of contents must end the output, listing the layer with its
                // file path in brackets.
                Assert.EndsWith("Table of contents of " + host.DocumentPath + ":\n  Network.tif  (" + host.FilePath("RasterDataset/Network.tif") + ")\n", output);
            }
        }

        [Fact]
        public void SaveExistProjectSavesTheDocumentAndClosesArcMap()
        {
            using (var host = new AddInHost("DEM", "dem.asc"))
            {
                host.WriteGrid("dem.asc", "1.5 2.5", "3.5 4.5");
                string output = host.RunArcMap("SaveExistProject");
                Assert.StartsWith("# GeoWEPP map document", File.ReadAllLines(host.DocumentPath)[0]);
                Assert.Contains("layer\tDEM\t" + host.FilePath("dem.asc"), File.ReadAllLines(host.DocumentPath));
                // The table of contents must be printed exactly once.
                Assert.Equal(1, output.Split('\n').Count(l => l.StartsWith("Table of contents")));
            }
        }
    }
}
