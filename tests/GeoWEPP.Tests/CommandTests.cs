/*
 * Tests the add-in's commands end to end: each test takes a fresh copy of the demo project at a
 * named stage from ArcMapSession, runs one command through the built ArcMap.exe and answers its
 * windows in order. It then checks the window titles seen, the files left in the project folder
 * and the layer and class lines of the map document. The stages build on each other (demo,
 * network, outlet, run), so a "run" copy already holds everything the network, outlet and accept
 * steps made.
 */
using System.IO;
using System.Linq;
using Xunit;

namespace GeoWEPP.Tests
{
    /// <summary>The add-in's commands run by ArcMap on a copy of the demo project the launcher made,
    /// with the real task manager and the stand-ins as child processes.</summary>
    public class CommandTests
    {
        /// <summary>
        /// The single class the network layer should list: value 1 labelled Channel, coloured cyan
        /// as RGB 0,255,255.
        /// </summary>
        static readonly string[] Channel = { "class\t1\tChannel\t0,255,255" };

        [Fact]
        public void CSABtnMakesTheChannelNetwork()
        {
            var s = new ArcMapSession("demo", "csa");
            // The one answer clicks OK in the delineation dialog with its preset values, which is
            // why csa.inp must then hold 5 and 100.
            s.Run("CSABtn", "", "click OK");
            Assert.Equal(new[] { "Channel Network Delineation" }, s.Titles);
            // An exact comparison, so any change to the padding or column widths of csa.inp fails
            // this line.
            Assert.Equal("    1         5                             100", File.ReadAllText(s.FilePath("csa.inp")));
            Assert.True(File.Exists(s.FilePath("netful.asc")));
            Assert.False(File.Exists(s.FilePath("network.bat")));
            Assert.Equal(Channel, s.Classes("Network.tif"));
        }

        [Fact]
        public void CSABtnCancelMakesNoNetwork()
        {
            var s = new ArcMapSession("demo", "csacancel");
            // Snapshot of the document lines before the run, so Cancel can be shown to leave the
            // document unchanged line for line.
            string[] document = s.Document;
            s.Run("CSABtn", "", "click Cancel");
            Assert.False(File.Exists(s.FilePath("netful.asc")));
            Assert.Equal(document, s.Document);
        }

        [Fact]
        public void CSABtnOnSubcatchmentsDeletesThemOnlyWhenTheUserAgrees()
        {
            var s = new ArcMapSession("outlet", "csasub");
            // On the outlet stage the first window is the delete prompt; No must end the command
            // there, so only one title is seen and subwta.asc stays.
            s.Run("CSABtn", "", "click No");
            Assert.Equal(new[] { "Delete subcatchment" }, s.Titles);
            Assert.True(File.Exists(s.FilePath("subwta.asc")));
            // The same session is reused and Titles keeps growing; Yes deletes the subcatchments
            // even though the delineation dialog after it is cancelled.
            s.Run("CSABtn", "", "click Yes", "click Cancel");
            Assert.False(File.Exists(s.FilePath("subwta.asc")));
            Assert.False(File.Exists(s.FilePath("RasterDataset/Subcatchments.tif")));
            Assert.DoesNotContain(s.Document, l => l.StartsWith("layer\tSubcatchments.tif"));
        }

        [Fact]
        public void CSABtnAfterARunStartsANewRun()
        {
            var s = new ArcMapSession("run", "csarun");
            // "type 5 8" backspaces over the box's old text "5" and types 8, so csa.inp must
            // afterwards contain 8.
            s.Run("CSABtn", "", "click Yes", "type 5 8; click OK");
            Assert.Equal(new[] { "New Project?", "Channel Network Delineation" }, s.Titles);
            Assert.False(File.Exists(s.FilePath("ww2.prw")));
            Assert.False(File.Exists(s.FilePath("NewProject.txt")));
            Assert.Contains("8", File.ReadAllText(s.FilePath("csa.inp")));
            // Exactly one folder whose name starts with "Run(" must exist, holding the earlier
            // run's hill_22.prj.
            Assert.True(File.Exists(Path.Combine(Directory.GetDirectories(s.Folder, "Run(*").Single(), "hill_22.prj")));
        }

        [Fact]
        public void OutletPointToolMakesTheOutletsSubcatchments()
        {
            var s = new ArcMapSession("network", "outlet");
            // The outlet coordinates go in as the point argument; no window is expected, so no
            // answers are given.
            s.Run("OutletPointTool", ArcMapSession.Outlet);
            Assert.Empty(s.Titles);
            // PRISM.PAR holds the GeoWEPP folder, the same path with a backslash-separated
            // "\WEPP\" appended, then the easting and northing split from Outlet.
            Assert.Equal(new[] { ArcMapSession.GeoWEPP, ArcMapSession.GeoWEPP + "\\WEPP\\", "500465", "4400105" }, File.ReadAllLines(s.FilePath("PRISM.PAR")));
            Assert.True(File.Exists(s.FilePath("subwta.asc")));
            Assert.False(File.Exists(s.FilePath("utms.bat")));
            // Document skips the comment line, so index 0 is the first layer line, where the new
            // Subcatchments.tif layer must be.
            Assert.Equal("layer\tSubcatchments.tif\t" + s.FilePath("RasterDataset/Subcatchments.tif"), s.Document[0]);
        }

        [Fact]
        public void OutletPointToolRefusesACellThatIsNoChannel()
        {
            var s = new ArcMapSession("network", "outletno");
            // The hill point lies on no channel cell, so the only window is the refusal and no
            // subcatchments are made.
            s.Run("OutletPointTool", ArcMapSession.Hill);
            Assert.Equal(new[] { "Choose Another Channel Cell" }, s.Titles);
            Assert.False(File.Exists(s.FilePath("subwta.asc")));
        }

        [Fact]
        public void OutletPointToolAfterARunStartsANewRun()
        {
            var s = new ArcMapSession("run", "outletrun");
            // Planted beforehand so that answering No to "Use same climate" can be seen to delete
            // it.
            File.WriteAllText(s.FilePath("useclimate.txt"), "climate");
            s.Run("OutletPointTool", ArcMapSession.Outlet, "click Yes", "click No");
            Assert.Equal(new[] { "New project", "Use same climate" }, s.Titles);
            Assert.False(File.Exists(s.FilePath("useclimate.txt")));
            Assert.False(File.Exists(s.FilePath("NewProject.txt")));
            Assert.True(File.Exists(s.FilePath("subwta.asc")));
            Assert.True(File.Exists(Path.Combine(Directory.GetDirectories(s.Folder, "Run(*").Single(), "hill_22.prj")));
        }

        static string[] ErosionClasses(string quantity)
        {
            // The ten labels in class order 1 to 10: two deposition classes, then eight bands in
            // fractions and multiples of the tolerable value T, with the quantity's name inserted.
            return new[] { "Deposition > 1T", "Deposition < 1T", "0T <= " + quantity + " < 1/4T", "1/4T <= " + quantity + " < 1/2T",
                "1/2T <= " + quantity + " < 3/4T", "3/4T <= " + quantity + " < 1T", "1T <= " + quantity + " < 2T", "2T <= " + quantity + " < 3T",
                "3T <= " + quantity + " < 4T", quantity + " > 4T" };
        }

        static void AssertErosionLayers(ArcMapSession s, string onsite, string offsite)
        {
            // The offsite layer must be the first layer line, its file at
            // RasterDataset/NAME/NAME.tif.
            Assert.Equal("layer\t" + offsite + ".tif\t" + s.FilePath("RasterDataset/" + offsite + "/" + offsite + ".tif"), s.Document[0]);
            // Field 2 of each tab-separated class line is its label; only labels are checked here,
            // not values or colours.
            Assert.All(s.Classes(onsite + ".tif"), c => Assert.Contains(c.Split('\t')[2], ErosionClasses("Soil Loss")));
            Assert.All(s.Classes(offsite + ".tif"), c => Assert.Contains(c.Split('\t')[2], ErosionClasses("Sediment Yield")));
            // Only the onsite layer's class count is bounded; at least three classes must be
            // present.
            Assert.True(s.Classes(onsite + ".tif").Length >= 3);
        }

        [Fact]
        public void AcceptWatershedRunsWeppAndAddsTheErosionLayers()
        {
            var s = new ArcMapSession("outlet", "accept");
            s.Run("AcceptWatershed", "");
            Assert.Equal(new[] { "GWTaskManager", "Onsite Assessment Name", "Offsite Assessment Name" }, s.Titles);
            // The first line of NewProject.txt must read "Project already ran" after the accept
            // step.
            Assert.Equal("Project already ran", File.ReadAllLines(s.FilePath("NewProject.txt"))[0]);
            Assert.True(File.Exists(s.FilePath("Reports/Offsite1_0thy_summary.txt")));
            AssertErosionLayers(s, "Onsite1p_thy", "Offsite1_0thy");
        }

        /// <summary>
        /// Three entries of T: metric 1.0 to 2, English after clicking the unit switch with 0.446
        /// to 1, and 0; the expected layer names carry the entered number (2, 1, 0).
        /// </summary>
        [Theory]
        [InlineData("metric", "Onsite2thy", "Offsite2thy", "type 1.0 2; click OK")]
        [InlineData("english", "Onsite1thy", "Offsite1thy", "click Use English Unit; type 0.446 1; click OK")]
        [InlineData("zero", "Onsite0thy", "Offsite0thy", "type 1.0 0; click OK")]
        public void ChangeTValueReclassesTheErosionLayers(string name, string onsite, string offsite, string entry)
        {
            var s = new ArcMapSession("run", "tvalue" + name);
            s.Run("ChangeTValue", "", entry);
            Assert.Equal(new[] { "Set Tolerable Value", "GWTaskManager", "Onsite Assessment Name", "Offsite Assessment Name" }, s.Titles);
            AssertErosionLayers(s, onsite, offsite);
        }

        [Fact]
        public void RerunWeppRunsWeppWithTheNewTolerableValue()
        {
            var s = new ArcMapSession("run", "rerun");
            s.Run("RerunWEPP", "", "type 1.0 2; click OK");
            // newtvalue.txt must hold the entered value 2 on its first line and False on its
            // second.
            Assert.Equal(new[] { "2", "False" }, File.ReadAllLines(s.FilePath("newtvalue.txt")));
            Assert.Equal(new[] { "Set Tolerable Value", "GWTaskManager", "Onsite Assessment Name", "Offsite Assessment Name" }, s.Titles);
            Assert.True(File.Exists(s.FilePath("Reports/NewOffsite1_0_summary.txt")));
            AssertErosionLayers(s, "NewOnsite1_0", "NewOffsite1_0");
        }

        [Fact]
        public void HillSlopeInfoToolShowsTheHillsParameters()
        {
            var s = new ArcMapSession("run", "hillinfo");
            s.Run("HillSlopeInfoTool", ArcMapSession.Hill);
            // No answers are passed, so Drive presses Enter on each of the two windows.
            Assert.Equal(new[] { "Double Click Prevention", "Selected Hill Parameters" }, s.Titles);
        }

        [Fact]
        public void ChangeHillSlopeParaToolChangesTheHillsManagement()
        {
            var s = new ArcMapSession("run", "hillpara");
            // "" presses Enter on the first window, Yes answers the management prompt and No the
            // soil prompt; hill 22's lines in weppshed.txt are then checked.
            s.Run("ChangeHillSlopeParaTool", ArcMapSession.Hill, "", "click Yes", "click No");
            Assert.Equal(new[] { "Double Click Prevention", "Change Land Management?", "Change Soil?" }, s.Titles);
            var shed = File.ReadAllLines(s.FilePath("weppshed.txt"));
            Assert.Contains("management[22] = \"tilled.rot\"", shed);
            Assert.Contains("soil[22] = \"KEITH.sol\"", shed);
        }

        /// <summary>
        /// The hill point gives hill 22 and the channel point channel 14, each with its own slope
        /// file name.
        /// </summary>
        [Theory]
        [InlineData(ArcMapSession.Hill, "Name = 22", "hill_22.slp")]
        [InlineData(ArcMapSession.Channel, "Name = 14", "chan_14.slp")]
        public void LoadHillslopeOnWeppOpensTheHillInWepp(string point, string name, string slope)
        {
            var s = new ArcMapSession("run", "onwepp");
            string output = s.Run("LoadHillslopeOnWEPP", point);
            Assert.True(File.Exists(s.FilePath("yes.txt")));
            Assert.True(File.Exists(Path.Combine(ArcMapSession.GeoWEPP, "WEPP", "DATA", "SLOPES", slope)));
            Assert.Contains("weppwin: opening project " + Path.Combine(ArcMapSession.GeoWEPP, "WEPP", "Data", "Projects", "geowepp.prj"), output);
            // The name line must appear in the output indented by two spaces and ended by a
            // newline.
            Assert.Contains("  " + name + "\n", output);
        }

        [Fact]
        public void GotoWeppOpensWepp()
        {
            var s = new ArcMapSession("run", "gotowepp");
            // GotoWEPP's output must report weppwin running in the WEPP/WEPPWIN folder under
            // GeoWEPP.
            Assert.Contains("weppwin: running in " + Path.Combine(ArcMapSession.GeoWEPP, "WEPP", "WEPPWIN") + "\n", s.Run("GotoWEPP", ""));
        }

        [Fact]
        public void CommandsThatNeedARunSaySoBeforeOne()
        {
            // The outlet stage has no WEPP run yet, so each command only shows its notice; the two
            // titles differ by a trailing "!".
            var s = new ArcMapSession("outlet", "norun");
            s.Run("GotoWEPP", "");
            s.Run("ChangeTValue", "");
            Assert.Equal(new[] { "Need to run WEPP at least once", "Need to run WEPP at least once!" }, s.Titles);
        }

        [Fact]
        public void PrismBtnRunsThePrismToolOnTheOutlet()
        {
            var s = new ArcMapSession("outlet", "prism");
            string output = s.Run("PRISMBtn", "");
            // The outlet is printed as easting and northing separated by a comma and a space.
            Assert.Contains("GWPrism: outlet at 500465, 4400105\n", output);
            Assert.Contains("GWPrism: WEPP folder " + ArcMapSession.GeoWEPP + "\\WEPP\\\n", output);
        }

        [Fact]
        public void DisplayReportBtnShowsTheReports()
        {
            var s = new ArcMapSession("run", "reports");
            string output = s.Run("DisplayReportBtn", "");
            // Each report is printed after a "== FILE" header line; the offsite summary's first
            // line follows its header.
            Assert.Contains("== Offsite1_0thy_summary.txt\nWEPP Watershed Simulation for Representative Hillslopes and Channels", output);
            Assert.Contains("== Onsite1p_thy_summary.txt\n", output);
        }
    }
}
