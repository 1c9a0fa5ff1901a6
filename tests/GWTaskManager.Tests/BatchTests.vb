''' <summary>The tasks that run TOPAZ and WEPP through the task manager's batch files, the
''' cmd.exe stand-in and the program stand-ins, each through Main on task.txt.</summary>
Public Class BatchTasks
    ''' <summary>
    ''' RecreateNetwork takes the CSA (1) and MSCL (60) after the task name, and the task manager
    ''' writes both into csa.inp in fixed-width columns.
    ''' </summary>
    <Fact>
    Public Sub RecreateNetworkLeavesTheNetworkForTheAddIn()
        Dim p As New Project()
        p.Run({}, "RecreateNetwork", "1", "60")
        Assert.Equal("    1         1                             60", File.ReadAllText(p.FilePath("csa.inp")))
        Dim netful = p.GridRows("netful.asc")
        ' Row 5, column 8 lies in the valley that the test DEM drains along column 8, so it is a
        ' channel cell; row 5, column 3 is off the network and holds NODATA.
        Assert.Equal("1", netful(5)(8))
        Assert.Equal("-9999", netful(5)(3))
        ' netful.asc has to match NETFUL.ARC exactly, so the add-in reads the network that TOPAZ
        ' wrote.
        Assert.Equal(File.ReadAllText(p.FilePath("NETFUL.ARC")), File.ReadAllText(p.FilePath("netful.asc")))
    End Sub

    <Fact>
    Public Sub CreateNewRunNetworkKeepsTheLastRunAndMakesANewNetwork()
        Dim p As Project = Simulated()
        File.WriteAllText(p.FilePath("Reports/Run1_summary.txt"), "report")
        ' The lambda rereads netful.asc on each call, so each count reflects the grid on disk at
        ' that moment.
        Dim channelCells = Function() p.GridRows("netful.asc").Sum(Function(row) row.Count(Function(v) v = "1"))
        Dim before As Integer = channelCells()
        ' A CSA of 3 instead of 1 needs more draining area before a channel starts, so the new
        ' network keeps some channel cells but loses others.
        p.Run({}, "CreateNewRunNetwork", "3", "60")
        ' Single fails unless exactly one folder whose name starts with "Run(" holds the earlier
        ' run.
        Dim run As String = Directory.GetDirectories(p.Folder, "Run(*").Single()
        For Each kept As String In {"ww2.prw", "hill_22.prj", "hill_22.slp", "chan_14.slp", "Run1_summary.txt"}
            Assert.True(File.Exists(Path.Combine(run, kept)), kept)
        Next
        Assert.InRange(channelCells(), 1, before - 1)
    End Sub

    <Fact>
    Public Sub CreateSubCatchDelineatesTheOutletsWatershed()
        Dim p As New Project()
        p.Run({}, "RecreateNetwork", "1", "60")
        ' With corner 400000, 4000000, 30 m cells and 14 rows (top edge 4000420), the point gives
        ' column (250/30 = 8.3 → 8) and row ((4000420-4000070)/30 = 11.7 → 11), and that cell's
        ' centre 400255, 4000075 goes to tmpdem1.pnt.
        p.Run({}, "CreateSubCatch", "400250", "4000070")
        Assert.Equal("Point: 400255 4000075", File.ReadAllLines(p.FilePath("tmpdem1.pnt"))(0))
        Dim subwta = p.GridRows("subwta.asc")
        ' The outlet cell takes channel id 34, and the cell below it lies outside the watershed.
        Assert.Equal("34", subwta(11)(8))
        Assert.Equal("0", subwta(12)(8))
        ' These are the non-zero ids of the whole grid, compared as sorted strings.
        Assert.Equal({"11", "12", "13", "14", "21", "22", "24", "32", "33", "34"},
                     subwta.SelectMany(Function(row) row).Where(Function(v) v <> "0").Distinct().OrderBy(Function(v) v))
    End Sub

    ''' <summary>
    ''' By the same arithmetic, the points are row 12, column 2 (off the network), row 4, column 8
    ''' (top of the channel) and row 9, column 8 (where channels join).
    ''' </summary>
    <Theory>
    <InlineData("400075", "4000045", "Not a channel cell.")>
    <InlineData("400255", "4000285", "Cell can not be a source cell.")>
    <InlineData("400255", "4000135", "Cell can not be a convergence cell.")>
    Public Sub CreateSubCatchRefusesAPointThatIsNoOutlet(ByVal x As String, ByVal y As String, ByVal message As String)
        Dim p As New Project()
        p.Run({}, "RecreateNetwork", "1", "60")
        Dim seen = p.Run({}, "CreateSubCatch", x, y)
        Assert.Equal("Choose Another Channel Cell|" + message, seen.Single())
        ' A refused point has to stop the task before subwta.asc is written.
        Assert.False(File.Exists(p.FilePath("subwta.asc")))
    End Sub

    <Fact>
    Public Sub CreateNewRunSubCatchKeepsTheLastRunAndDelineatesAgain()
        Dim p As Project = Simulated()
        File.Delete(p.FilePath("subwta.asc"))
        ' 4000160 gives row (4000420-4000160)/30 = 8.7 → 8, so the outlet moves up to row 8,
        ' column 8 and row 9 drops out.
        p.Run({}, "CreateNewRunSubCatch", "400250", "4000160")
        Assert.True(File.Exists(Path.Combine(Directory.GetDirectories(p.Folder, "Run(*").Single(), "ww2.prw")))
        Dim subwta = p.GridRows("subwta.asc")
        Assert.NotEqual("0", subwta(8)(8))
        Assert.Equal("0", subwta(9)(8))
    End Sub

    <Fact>
    Public Sub AcceptWatershedRunsWeppAndNamesTheResultsInASecondProcess()
        Dim p As Project = Delineated()
        ' The assessment-name boxes come from a separate process that only xdotool can answer, so
        ' only their window titles are compared.
        Dim titles = p.RunChild("AcceptWatershed")
        Assert.Equal({"GWTaskManager", "Onsite Assessment Name", "Offsite Assessment Name"}, titles)
        Assert.False(File.Exists(p.FilePath("runwepp.bat")))
        Assert.True(File.Exists(p.FilePath("ww2.prw")))
        Assert.True(File.Exists(p.FilePath("channels.txt")))
        Assert.Equal({"Offsite1_0thy_events.txt", "Offsite1_0thy_return_periods.txt", "Offsite1_0thy_summary.txt", "Onsite1p_thy_summary.txt"},
                     Directory.GetFiles(p.FilePath("Reports")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(p.WorkingDir + "RasterDataset\Offsite1_0thy", File.ReadAllLines(p.FilePath("gridnames.txt"))(3))
        ' Without soil and land-cover grids, topwepp4 gives every hill the first soil, then the
        ' first management, before topwepp2 adds the channels.
        Dim shed() As String = File.ReadAllLines(p.FilePath("weppshed.txt"))
        Assert.Equal({"soil[11] = ""KEITH.sol""", "soil[12] = ""KEITH.sol"""}, shed.Skip(1).Take(2))
        Assert.Contains("management[22] = ""grass.rot""", shed)
        ' The default tolerable value 1 in metric units means classing with T 1 and factor 1.
        AssertClasses(p, "flowpath.arc", "weppfloss.asc", 1, 1)
    End Sub

    <Fact>
    Public Sub RerunWeppRunsWeppAgainWithTheNewTolerableValue()
        Dim p As Project = Delineated()
        p.RunChild("AcceptWatershed")
        ' RerunWEPP reads the new tolerable value (2) and the English-units flag (False) from
        ' newtvalue.txt.
        File.WriteAllLines(p.FilePath("newtvalue.txt"), {"2", "False"})
        Dim titles = p.RunChild("RerunWEPP")
        Assert.Equal({"GWTaskManager", "Onsite Assessment Name", "Offsite Assessment Name"}, titles)
        Assert.True(File.Exists(p.FilePath("Reports/NewOffsite1_0_summary.txt")))
        Assert.Equal(p.WorkingDir + "RasterDataset\NewOnsite1_0", File.ReadAllLines(p.FilePath("gridnames.txt"))(1))
        AssertClasses(p, "flowpath.arc", "weppfloss.asc", 2, 1)
    End Sub

    <Fact>
    Public Sub HillParaChangesTheHillsManagementThroughTopwepp4()
        Dim p As Project = Simulated()
        ' The answers go to the dialogs in order: Yes changes hill 22's management, and No keeps
        ' its soil.
        Dim seen = p.Run({"Yes", "No"}, "HillPara", "400105", "4000285", p.WorkingDir + "WEPP\")
        Assert.Equal({"Change Land Management?|The current Land Management on Hill 22 is grass.rot." + vbCrLf + "Do you want to change this managment?",
                      "Change Soil?|The current Soil on Hill 22 is KEITH.sol." + vbCrLf + "Do you want to change this soil?"}, seen)
        Dim shed() As String = File.ReadAllLines(p.FilePath("weppshed.txt"))
        Assert.Contains("management[22] = ""tilled.rot""", shed)
        Assert.Contains("soil[22] = ""KEITH.sol""", shed)
        ' Hill 21 keeps grass.rot, so only the chosen hill changed.
        Assert.Contains("management[21] = ""grass.rot""", shed)
        Assert.False(File.Exists(p.FilePath("HillPara.bat")))
    End Sub
End Class
