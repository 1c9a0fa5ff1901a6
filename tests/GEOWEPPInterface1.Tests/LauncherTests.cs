/*
 * Drives the launcher's main window through its buttons and public methods, then checks the files
 * it leaves in the temporary GeoWEPP folder. Each test that makes or loads a project checks that
 * project's folder under Projects, so these tests never share a project. Each message the launcher
 * shows is caught by Dialogs, and the asserts expect it as caption, bar, text. The tab-separated
 * lines of the project document are compared exactly: each layer line gives a name and a file,
 * followed by class lines of value, label and red, green, blue.
 */
using System.IO;
using System.Linq;
using GeoWEPP.Tests;
using Xunit;

namespace GEOWEPPInterface1.Tests
{
    /// <summary>The launcher's jobs, from the main window's handlers into a temporary GeoWEPP folder.</summary>
    public class LauncherTests
    {
        public LauncherTests()
        {
            // Reading Path runs GeoWEPPFolder's static initializer, which copies the build and
            // makes the copy the current directory. This has to happen before the first window is
            // created.
            Assert.True(Directory.Exists(GeoWEPPFolder.Path));
            // A project ends the launcher with Application.Exit: take its quit message off the queue.
            System.Windows.Forms.Application.DoEvents();
        }

        /// <summary>The main window, shown, so that its buttons take clicks.</summary>
        static GeoWEPPMainWindow Open()
        {
            var window = new GeoWEPPMainWindow();
            window.Show();
            return window;
        }

        [Fact]
        public void StartDemoMakesTheExampleProjectAndItsMap()
        {
            string geowepp = GeoWEPPFolder.Path;
            var window = Open();
            // The demo works on the selected example, so the Valley project folder checked below
            // follows from this default.
            Assert.Equal("Valley", window.ExampleList.SelectedItem);
            using (var dialogs = new Dialogs())
            {
                window.StartDemoBtn.PerformClick();
                // There are two messages, in this order. Both have an empty caption, since nothing
                // comes before the bar.
                Assert.Equal(new[] { "|new project folder created", "|This process may take a few moments.\nThe data has to be prepared and loaded into ArcMap." }, dialogs.Seen);
            }
            string project = GeoWEPPFolder.Project("Valley");
            // The demo has to leave the task manager, the DEM and its tmpdem1 form, the flow and
            // network grids, the soil and land-cover grids with their databases, the UTM zone file
            // and three TIFFs in RasterDataset.
            foreach (string file in new[] { "GWTaskManager.exe", "dem.asc", "tmpdem1.dat", "FLOVEC.ARC", "NETFUL.asc", "soilsmap.asc", "landcov.asc",
                "soilsdb.txt", "landusedb.txt", "utmzone.txt", "RasterDataset/Network.tif", "RasterDataset/soilsmap.tif", "RasterDataset/landcov.tif" })
                Assert.True(File.Exists(Path.Combine(project, file)), file);
            // The Root line joins this folder's path to a backslash-style tail, for example
            // /tmp/geoweppab12cd34\WEPP\ on this system.
            Assert.Contains("Root = " + geowepp + "\\WEPP\\", File.ReadAllLines(Path.Combine(project, "cmd2.txt")));
            // The network layer comes first, with a single cyan channel class, followed by soil
            // and then land cover, each with its classes. The demo's document has no DEM layer.
            Assert.Equal(new[] {
                "layer\tNetwork.tif\t" + project + "/RasterDataset/Network.tif", "class\t1\tchannels\t0,255,255",
                "layer\tsoil type\t" + project + "/RasterDataset/soilsmap.tif", "class\t1\tKeith silt loam\t200,180,120",
                "class\t2\tSandy loam\t230,210,90", "class\t3\tKeith silt loam, eroded\t170,130,90",
                "layer\tlandcover\t" + project + "/RasterDataset/landcov.tif", "class\t1\tGrassland\t120,200,90", "class\t2\tCropland\t230,220,130" },
                GeoWEPPFolder.DocumentLines("Valley"));
        }

        [Fact]
        public void NewProjectFromADemAloneTakesTheDefaultSoilAndLandCover()
        {
            var window = Open();
            // Only a DEM is given. The soil and land-cover fields stay empty, so the launcher has
            // to build uniform layers of class 1.
            window.DemTxt.Text = GeoWEPPFolder.Example("dem.asc");
            window.ProjectNameTxt.Text = "Plain";
            using (new Dialogs())
                window.NewProjectBtn.PerformClick();
            string project = GeoWEPPFolder.Project("Plain");
            // The soil description separates its fields with commas and leaves the middle one
            // empty, while the land-cover description uses a single space.
            Assert.Equal(new[] { "1,,ASCII Code 1" }, File.ReadAllLines(Path.Combine(project, "soilsmap.txt")));
            Assert.Equal(new[] { "1 ASCII Code 1" }, File.ReadAllLines(Path.Combine(project, "landcov.txt")));
            // Unlike the demo, a DEM layer sits between the network and the soil layer. The one
            // class is coloured 230,200,150 for soil and 120,200,90 for land cover.
            Assert.Equal(new[] {
                "layer\tNetwork.tif\t" + project + "/RasterDataset/Network.tif", "class\t1\tchannels\t0,255,255",
                "layer\tDEM\t" + project + "/RasterDataset/DEM.tif",
                "layer\tsoil type\t" + project + "/RasterDataset/soilsmap.tif", "class\t1\tASCII Code 1\t230,200,150",
                "layer\tlandcover\t" + project + "/RasterDataset/landcov.tif", "class\t1\tASCII Code 1\t120,200,90" },
                GeoWEPPFolder.DocumentLines("Plain"));
        }

        [Fact]
        public void NewProjectWithGridsTakesTheirDescriptions()
        {
            var window = Open();
            window.DemTxt.Text = GeoWEPPFolder.Example("dem.asc");
            window.SoilTxt.Text = GeoWEPPFolder.Example("soilsmap.asc");
            window.SoilDescTxt.Text = GeoWEPPFolder.Example("soilsmap.txt");
            window.SoilDBTxt.Text = GeoWEPPFolder.Example("soilsdb.txt");
            window.LandcovTxt.Text = GeoWEPPFolder.Example("landcov.asc");
            window.LandcovDescTxt.Text = GeoWEPPFolder.Example("landcov.txt");
            window.LandcovDBTxt.Text = GeoWEPPFolder.Example("landusedb.txt");
            window.ProjectNameTxt.Text = "Graded";
            using (new Dialogs())
                window.NewProjectBtn.PerformClick();
            string project = GeoWEPPFolder.Project("Graded");
            // The given databases are copied into the project.
            Assert.True(File.Exists(Path.Combine(project, "soilsdb.txt")));
            Assert.True(File.Exists(Path.Combine(project, "landusedb.txt")));
            var lines = GeoWEPPFolder.DocumentLines("Graded");
            // The labels match the demo, but soil classes 1 and 2 carry different colours here.
            Assert.Equal(new[] { "class\t1\tKeith silt loam\t230,200,150", "class\t2\tSandy loam\t200,170,120", "class\t3\tKeith silt loam, eroded\t170,130,90" },
                lines.SkipWhile(l => !l.StartsWith("layer\tsoil type")).Skip(1).Take(3));
            // Land cover is the last layer, so every line after its header is a class.
            Assert.Equal(new[] { "class\t1\tGrassland\t120,200,90", "class\t2\tCropland\t230,220,130" },
                lines.SkipWhile(l => !l.StartsWith("layer\tlandcover")).Skip(1));
        }

        [Fact]
        public void LoadPreviousProjectRewritesTheDirectoryFilesForThisFolder()
        {
            string geowepp = GeoWEPPFolder.Path;
            // This project folder is made by hand rather than by any of the launcher's jobs.
            string moved = Path.Combine(geowepp, "Projects", "Moved");
            Directory.CreateDirectory(moved);
            // These are the directory-file lines: a label, the GeoWEPP path, a blank line, a label
            // and the WEPP path, here pointing at an old location.
            File.WriteAllLines(Path.Combine(moved, "GeoWEPPDirInfo.txt"), new[] { "GeoWEPP Directory:", "C:\\old", "", "WEPP Directory", "C:\\old\\WEPP" });
            // An empty document is enough, because only the directory files are checked
            // afterwards.
            File.WriteAllText(Path.Combine(moved, "Moved_GeoWEPP_Project.mxd"), "");
            Open().LoadPreviousProject(Path.Combine(moved, "Moved_GeoWEPP_Project.mxd"));
            // Only the two path lines change, to this folder and this folder followed by \WEPP.
            // The labels and the blank line are kept.
            Assert.Equal(new[] { "GeoWEPP Directory:", geowepp, "", "WEPP Directory", geowepp + "\\WEPP" }, File.ReadAllLines(Path.Combine(moved, "GeoWEPPDirInfo.txt")));
            // cmd2.txt is written as well, with the Root line first.
            Assert.Equal("Root = " + geowepp + "\\WEPP\\", File.ReadAllLines(Path.Combine(moved, "cmd2.txt"))[0]);
        }

        [Fact]
        public void KnownBugsShowsTheKnownBugsText()
        {
            using (var dialogs = new Dialogs())
            {
                Open().KnownBugsBtn.PerformClick();
                // Exactly one message appears, captioned Known Bugs, with the whole KnownBugs
                // text.
                Assert.Equal("Known Bugs|" + KnownBugs.KnownBugsString, dialogs.Seen.Single());
            }
        }
    }
}
