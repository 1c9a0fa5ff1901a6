''' <summary>The task manager's tasks, each run through Main on task.txt as the add-in runs it.</summary>
Public Class HillTasks
    ' Map points of cells of the test DEM's watershed (subwta): hill 22 at row 4, column 3; the
    ' channel 14 at row 5, column 8; row 12, column 2 lies outside.
    Const HillX = "400105", HillY = "4000285"
    ''' <summary>
    ''' Both points sit on cell centres of the 30 m grid whose top edge is 4000000 + 14 × 30 =
    ''' 4000420: 400255 gives column (255/30 = 8.5 → 8), and 4000255 gives row ((4000420-4000255)/30
    ''' = 5.5 → 5).
    ''' </summary>
    Const ChannelX = "400255", ChannelY = "4000255"

    <Fact>
    Public Sub HillInfoShowsTheHillsNumbersClimateManagementAndSoil()
        Dim p As Project = Simulated()
        Dim seen = p.Run({}, "HillInfo", HillX, HillY)
        ' The climate, management and soil shown are the defaults that cmd2.txt names.
        Assert.Equal("Selected Hill Parameters|Topaz Hill Number: 22" + vbCrLf + "WEPP Hill Number: 5" + vbCrLf +
                     "Climate:  Colorado\CHEESMAN CO.cli" + vbCrLf + "Land Management: grass.rot" + vbCrLf + "Soil: KEITH.sol", seen.Single())
    End Sub

    <Fact>
    Public Sub HillInfoFindsTheHillOnAGridOfFractionalCellSize()
        Dim p As Project = Simulated()
        ' The same grid with cells of 2.5 m: the centre of row 4, column 3 (hill 22).
        Dim subwta() As String = File.ReadAllLines(p.FilePath("SUBWTA.ARC"))
        ' Index 4 is the cellsize line of the header; with 2.5 m cells the grid's top edge becomes
        ' 4000000 + 14 × 2.5 = 4000035.
        subwta(4) = "cellsize 2.5"
        File.WriteAllLines(p.FilePath("SUBWTA.ARC"), subwta)
        ' 400008.75 gives column (8.75/2.5 = 3.5 → 3), and 4000023.75 gives row
        ' ((4000035-4000023.75)/2.5 = 4.5 → 4), the hill 22 cell again; a cell size cut to 2 or 3
        ' would land elsewhere.
        Dim seen = p.Run({}, "HillInfo", "400008.75", "4000023.75")
        Assert.StartsWith("Selected Hill Parameters|Topaz Hill Number: 22" + vbCrLf, seen.Single())
    End Sub

    <Fact>
    Public Sub HillInfoOutsideTheWatershedSaysSoAndEnds()
        Dim p As Project = Simulated()
        ' The task shows its message and ends, so it runs as its own process and only the window
        ' title is compared.
        Dim titles = p.RunChild("HillInfo", "400075", "4000045")
        Assert.Equal({"Please Select a Point Within the Watershed"}, titles)
    End Sub

    ''' <summary>
    ''' Creates the folders WEPPonHill writes into and returns the WEPP path with a trailing
    ''' backslash, as task.txt gives folders.
    ''' </summary>
    Private Shared Function WeppDir(ByVal p As Project) As String
        Directory.CreateDirectory(p.FilePath("WEPP/DATA/SLOPES"))
        Directory.CreateDirectory(p.FilePath("WEPP/Data/Projects"))
        Return p.WorkingDir + "WEPP\"
    End Function

    <Fact>
    Public Sub WeppOnHillWritesTheHillProjectIntoWepp()
        Dim p As Project = Simulated()
        ' WEPPonHill takes the point and the WEPP folder, and it must raise no dialog.
        Dim seen = p.Run({}, "WEPPonHill", HillX, HillY, WeppDir(p))
        Assert.Empty(seen)
        Assert.True(File.Exists(p.FilePath("yes.txt")))
        Assert.True(File.Exists(p.FilePath("WEPP/DATA/SLOPES/hill_22.slp")))
        Dim prj() As String = File.ReadAllLines(p.FilePath("WEPP/Data/Projects/geowepp.prj"))
        Assert.Equal("Name = 22", prj(4))
        Assert.Equal("Length = 67.5", prj(10))
        Assert.Equal("   File = Hill_22.slp", prj(12))
        Assert.Equal("      Distance = 67.5", prj(27))
        ' The project ends with its run settings; SimulationYears 2 follows years = 2 in cmd2.txt.
        Assert.Equal({"GraphFile = AutoName", "SimulationYears = 2", "SmallEventByPass = 1", "}"}, prj.Skip(36))
    End Sub

    <Fact>
    Public Sub WeppOnHillOnAChannelWritesTheChannelProject()
        Dim p As Project = Simulated()
        p.Run({}, "WEPPonHill", ChannelX, ChannelY, WeppDir(p))
        Assert.True(File.Exists(p.FilePath("WEPP/DATA/SLOPES/chan_14.slp")))
        Dim prj() As String = File.ReadAllLines(p.FilePath("WEPP/Data/Projects/geowepp.prj"))
        ' For a channel, the project written into WEPP must equal chan_14.prj in the project
        ' folder.
        Assert.Equal(prj, File.ReadAllLines(p.FilePath("chan_14.prj")))
        Assert.Equal({"Length = 150", "Profile {", "   File = chan_14.slp", "}", "Climate {", "   File = ""Colorado\CHEESMAN CO.cli"""}, prj.Skip(10).Take(6))
        Assert.Contains("      File = ""KEITH.sol""", prj)
        Assert.Contains("      File = ""grass.rot""", prj)
    End Sub

    ''' <summary>
    ''' "True" selects English units, where each value is scaled by 0.466 before it is classed
    ''' against T.
    ''' </summary>
    <Theory>
    <InlineData("False", 1.0)>
    <InlineData("True", 0.466)>
    Public Sub NewTValueClassesBothGridsInEitherUnit(ByVal useEng As String, ByVal factor As Double)
        Dim p As Project = Simulated()
        ' The first answer closes the opening dialog, and the next two name the onsite and offsite
        ' grids, which gridnames.txt then lists under the working folder.
        Dim seen = p.Run({"OK", "Onsite2", "Offsite2"}, "NewTValue", "2", useEng)
        Assert.Equal({"Onsite Assessment Name", "Offsite Assessment Name"}, seen.Skip(1).Select(Function(s) s.Split("|"c)(0)))
        AssertClasses(p, "flowpath.arc", "weppfloss.asc", 2, factor)
        AssertClasses(p, "wepploss.arc", "wepploss.asc", 2, factor)
        Assert.Equal({p.WorkingDir + "Onsite2", p.WorkingDir + "Offsite2"}, File.ReadAllLines(p.FilePath("gridnames.txt")))
    End Sub

    <Fact>
    Public Sub AcceptWatershed2NamesTheResultsAndWritesTheReports()
        Dim p As Project = Simulated()
        ' "My Onsite" contains a space, which appears as My_Onsite in gridnames.txt and in the
        ' report name, while MyOffsite stays as typed.
        Dim seen = p.Run({"OK", "My Onsite", "MyOffsite"}, "AcceptWatershed2", "Onsite1p_thy", "Offsite1_0thy")
        Assert.Contains("All layer names must be different", seen(0))
        AssertClasses(p, "flowpath.arc", "weppfloss.asc", 1, 1)
        AssertClasses(p, "watershed.arc", "wepploss.asc", 1, 1)
        Dim names() As String = File.ReadAllLines(p.FilePath("gridnames.txt"))
        ' The absolute-loss grids take names starting with AbsSL( and AbsSY(, listed first and
        ' third.
        Assert.StartsWith(p.WorkingDir + "RasterDataset\AbsSL(", names(0))
        Assert.Equal(p.WorkingDir + "RasterDataset\My_Onsite", names(1))
        Assert.StartsWith(p.WorkingDir + "RasterDataset\AbsSY(", names(2))
        Assert.Equal(p.WorkingDir + "RasterDataset\MyOffsite", names(3))
        ' The onsite report is a copy of summary.txt under the chosen name.
        Assert.Equal(File.ReadAllText(p.FilePath("summary.txt")), File.ReadAllText(p.FilePath("Reports/My_Onsite_summary.txt")))
        Dim offsite() As String = File.ReadAllLines(p.FilePath("Reports/MyOffsite_summary.txt"))
        Assert.Equal("WEPP Watershed Simulation for Representative Hillslopes and Channels", offsite(0))
        Assert.StartsWith("Total precipitation", offsite(2))
        Assert.True(File.Exists(p.FilePath("Reports/MyOffsite_return_periods.txt")))
        Assert.True(File.Exists(p.FilePath("Reports/MyOffsite_events.txt")))
    End Sub

    <Fact>
    Public Sub AcceptWatershed2TakesTheTolerableValueOfARerun()
        Dim p As Project = Simulated()
        ' A rerun leaves T 3 and English units in newtvalue.txt, so classing has to use T 3 and
        ' factor 0.466 instead of the defaults.
        File.WriteAllLines(p.FilePath("newtvalue.txt"), {"3", "True"})
        Dim seen = p.Run({"OK", "On3", "Off3"}, "AcceptWatershed2", "NewOnsite1_0", "NewOffsite1_0")
        Assert.Equal(3, seen.Count)
        AssertClasses(p, "flowpath.arc", "weppfloss.asc", 3, 0.466)
        AssertClasses(p, "watershed.arc", "wepploss.asc", 3, 0.466)
    End Sub

    <Fact>
    Public Sub VBFlowWritesTheFlowSubcatchments()
        Dim p As Project = Delineated()
        p.Run({}, "VBFlow")
        Dim header = File.ReadAllLines(p.FilePath("NHillNum.SGZ")).Take(6)
        ' NHillNum.SGZ shares the six header lines of subwta.asc, so both grids line up cell by
        ' cell.
        Assert.Equal(File.ReadAllLines(p.FilePath("subwta.asc")).Take(6), header)
        Dim subwta = p.GridRows("subwta.asc"), hills = p.GridRows("NHillNum.SGZ")
        Dim labelled As Integer = 0
        For r As Integer = 0 To subwta.Length - 1
            For c As Integer = 0 To subwta(r).Length - 1
                ' Ids ending in 4 mark channel cells, and these carry over unchanged.
                If subwta(r)(c).EndsWith("4") Then
                    Assert.Equal(subwta(r)(c), hills(r)(c))
                ElseIf hills(r)(c) <> "0" Then
                    ' A hill cell takes the id of the channel cell it drains into.
                    Assert.NotEqual("0", subwta(r)(c))
                    Assert.EndsWith("4", hills(r)(c))
                    labelled += 1
                End If
            Next
        Next
        ' More than ten hill cells must be labelled, so an empty grid cannot pass.
        Assert.True(labelled > 10)
        ' Row 5, column 7 lies just west of channel 14 at row 5, column 8 and takes its id.
        Assert.Equal("14", hills(5)(7))
        ' Wider gaps between the values and a blank last line read the same.
        Dim before() As String = File.ReadAllLines(p.FilePath("NHillNum.SGZ"))
        Dim flovec() As String = File.ReadAllLines(p.FilePath("FLOVEC.ARC"))
        ' Each space between values becomes eight spaces and an empty line is appended, while the
        ' six header lines stay as they are.
        File.WriteAllLines(p.FilePath("FLOVEC.ARC"), flovec.Take(6).Concat(flovec.Skip(6).Select(Function(l) l.Replace(" ", "        "))).Concat({""}))
        p.Run({}, "VBFlow")
        ' The second run has to write exactly what the first run wrote.
        Assert.Equal(before, File.ReadAllLines(p.FilePath("NHillNum.SGZ")))
    End Sub
End Class
