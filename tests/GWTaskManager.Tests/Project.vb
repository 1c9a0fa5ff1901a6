Imports System.Diagnostics
Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A temporary project folder as the launcher leaves it (the RequiredFiles, a small DEM, cmd2.txt,
''' utmzone.txt), and the ways the add-in runs the task manager in it.
''' </summary>
Public Class Project
    Public Shared ReadOnly RepoRoot As String = FindRoot()
    Public Shared ReadOnly RequiredFiles As String = Path.Combine(RepoRoot, "build", "GeoWEPP", "RequiredFiles")
    ''' <summary>A map point on the main channel with one channel cell draining to it (row 11, column 8).</summary>
    Public Const OutletX As String = "400250"
    Public Const OutletY As String = "4000070"

    Public ReadOnly Folder As String

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "GeoWEPP.sln"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    Public Sub New()
        ' A space in the folder's name, as user and program folders often have.
        Folder = Path.Combine(Path.GetTempPath(), "gwtask " + Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Folder)
        For Each f As String In Directory.GetFiles(RequiredFiles)
            File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
        ' A valley draining south along column 8 with a side valley from the west, on a NODATA
        ' border with one exit cell.
        Dim dem As New List(Of String) From {"ncols 16", "nrows 14", "xllcorner 400000", "yllcorner 4000000", "cellsize 30", "NODATA_value -9999"}
        For r As Integer = 0 To 13
            Dim cells As New List(Of String)
            For c As Integer = 0 To 15
                If (r = 0 Or r = 13 Or c = 0 Or c = 15) And Not (r = 13 And c = 8) Then
                    cells.Add("-9999")
                Else
                    Dim z As Double = 100 + 3 * (12 - r) + 4 * Math.Abs(c - 8)
                    If c < 8 Then z -= 3.5 * Math.Max(0, 2 - Math.Abs(r - 6)) * (8 - c) / 4
                    cells.Add(z.ToString("0.0", Globalization.CultureInfo.InvariantCulture))
                End If
            Next
            dem.Add(String.Join(" ", cells))
        Next
        File.WriteAllLines(Path.Combine(Folder, "dem.asc"), dem)
        File.WriteAllLines(Path.Combine(Folder, "cmd2.txt"), {
            "Root = " + Path.Combine(RepoRoot, "build", "GeoWEPP") + "\WEPP\", "climate = ""Colorado\CHEESMAN CO.cli""",
            "management = ""grass.rot""", "soil = ""KEITH.sol""", "channel = ""DITCH""", "channelWidth = 3", "years = 2",
            "SoilLossGrid", "SedimentGrid", "RunoffGrid", "RunWatershed", "RunFlowpaths",
            "ManagementGrid = ""landcov.asc""", "SoilGrid = ""soilsmap.asc""", "end of file"})
        File.WriteAllText(Path.Combine(Folder, "utmzone.txt"), "13" + vbCrLf)
    End Sub

    ''' <summary>The folder as the add-in names it in task.txt: with a trailing backslash.</summary>
    Public ReadOnly Property WorkingDir As String
        Get
            Return Folder + "\"
        End Get
    End Property

    Public Function FilePath(ByVal name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ''' <summary>Runs a task through Main in this process, answering its dialogs in order; returns
    ''' each dialog as "title|text".</summary>
    Public Function Run(ByVal answers() As String, ByVal ParamArray task() As String) As List(Of String)
        File.WriteAllLines(FilePath("task.txt"), {WorkingDir}.Concat(task))
        Dim saved As String = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(Folder)
        Using d As New Dialogs(answers)
            Try
                Global.GWTaskManager.GWTaskManager.Main()
            Finally
                Directory.SetCurrentDirectory(saved)
            End Try
            Assert.False(d.Seen.Any(Function(s) s.Contains("Error code")), String.Join(vbLf, d.Seen))
            Return d.Seen
        End Using
    End Function

    ''' <summary>Runs GWTaskManager.exe as its own process in the folder, as the add-in does,
    ''' pressing Enter on each window it opens (xdotool); returns the window titles seen.</summary>
    Public Function RunChild(ByVal ParamArray task() As String) As List(Of String)
        File.WriteAllLines(FilePath("task.txt"), {WorkingDir}.Concat(task))
        Dim titles As New List(Of String)
        Dim start As New ProcessStartInfo("mono", "GWTaskManager.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False}
        Using p As Process = Process.Start(start)
            Dim deadline As Date = Date.Now.AddMinutes(2)
            Do Until p.WaitForExit(300) OrElse Date.Now > deadline
                For Each w As String In Xdotool("search --onlyvisible --name .")
                    Dim title As String = Xdotool("getwindowname " + w).FirstOrDefault()
                    If title <> "" And title <> "OK" Then
                        titles.Add(title)
                        Threading.Thread.Sleep(500)
                        Xdotool("key --window " + w + " Return")
                        Exit For
                    End If
                Next
            Loop
            If Not p.HasExited Then p.Kill()
        End Using
        Return titles
    End Function

    Private Shared Function Xdotool(ByVal args As String) As String()
        Dim start As New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(start)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    ''' <summary>Runs a stand-in program of the folder under mono, as its batch files do.</summary>
    Public Sub RunProgram(ByVal name As String)
        Dim start As New ProcessStartInfo("mono", name) With {.WorkingDirectory = Folder, .UseShellExecute = False}
        Using p As Process = Process.Start(start)
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>The data rows of an ASCII grid file.</summary>
    Public Function GridRows(ByVal name As String) As String()()
        Return File.ReadAllLines(FilePath(name)).Skip(6).Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).ToArray()
    End Function
End Class

''' <summary>
''' Answers the message and input boxes the code under test raises in this process: a Windows
''' Forms timer ticks inside their modal loops, types the next answer into an input box and clicks
''' OK, or clicks the button a message box answer names ("Yes", "No", default "OK").
''' </summary>
Public Class Dialogs
    Implements IDisposable
    Private ReadOnly Answers As New Queue(Of String)
    Private ReadOnly Handled As New HashSet(Of Form)
    Private WithEvents Clock As New Timer With {.Interval = 100}
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(ByVal answers() As String)
        For Each a As String In answers
            Me.Answers.Enqueue(a)
        Next
        Clock.Start()
    End Sub

    Private Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Handled.Contains(f) OrElse Not f.Visible Then Continue For
            Handled.Add(f)
            Dim field As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim text As String = If(field IsNot Nothing, CStr(field.GetValue(f)),
                String.Join(" ", AllControls(f).OfType(Of Label)().Select(Function(l) l.Text)))
            Seen.Add(f.Text + "|" + text)
            Dim answer As String = If(Answers.Count > 0, Answers.Dequeue(), Nothing)
            Dim box As TextBox = AllControls(f).OfType(Of TextBox)().FirstOrDefault()
            If box IsNot Nothing Then
                If answer IsNot Nothing Then box.Text = answer
                answer = "OK"
            End If
            Dim buttons = AllControls(f).OfType(Of Button)()
            Dim button As Button = If(buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = If(answer, "OK")), buttons.First())
            button.PerformClick()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Stop()
        Clock.Dispose()
    End Sub
End Class

''' <summary>Projects at the stages the add-in's jobs leave them.</summary>
Public Module Stages
    ''' <summary>A network (CSA 1 ha, MSCL 60 m) and the subcatchments of the outlet, made by the
    ''' task manager through its batch files and the TOPAZ stand-in.</summary>
    Public Function Delineated() As Project
        Dim p As New Project()
        p.Run({}, "RecreateNetwork", "1", "60")
        p.Run({}, "CreateSubCatch", Project.OutletX, Project.OutletY)
        Return p
    End Function

    ''' <summary>A delineated project with the files runwepp.bat leaves after the WEPP stand-in.</summary>
    Public Function Simulated() As Project
        Dim p As Project = Delineated()
        Directory.CreateDirectory(p.FilePath("Reports"))
        p.RunProgram("topwepp2.exe")
        File.Copy(p.FilePath("wepploss.arc"), p.FilePath("watershed.arc"))
        File.Copy(p.FilePath("wepploss.arc"), p.FilePath("absLoss.asc"))
        File.Copy(p.FilePath("weppfloss.arc"), p.FilePath("flowpath.arc"))
        File.Copy(p.FilePath("weppfloss.arc"), p.FilePath("absFLoss.asc"))
        Return p
    End Function

    ''' <summary>Checks that each cell of the classed grid holds the class of the source cell for
    ''' tolerable value T (values multiplied by factor first): 1 below -T, 2 up to 0, 3 to 10 for
    ''' the bands 1/4 T, 1/2 T, 3/4 T, T, 2 T, 3 T, 4 T and above; NODATA stays.</summary>
    Public Sub AssertClasses(ByVal p As Project, ByVal source As String, ByVal classed As String, ByVal T As Double, ByVal factor As Double)
        Dim bounds() As Double = {-1, 0, 0.25, 0.5, 0.75, 1, 2, 3, 4}
        Dim values = p.GridRows(source), classes = p.GridRows(classed)
        Dim counted As New HashSet(Of String)
        For r As Integer = 0 To values.Length - 1
            For c As Integer = 0 To values(r).Length - 1
                Dim v As Double = Double.Parse(values(r)(c), Globalization.CultureInfo.InvariantCulture)
                If v = -9999 Then
                    Assert.Equal("-9999", classes(r)(c))
                    Continue For
                End If
                Dim expected As Integer = 1 + bounds.Count(Function(b) Math.Round(v * factor, 5) > b * T Or (b = 0 And v * factor >= 0))
                Assert.Equal(CStr(expected), classes(r)(c))
                counted.Add(classes(r)(c))
            Next
        Next
        Assert.True(counted.Count >= 3, "too few classes to tell the rule: " + String.Join(",", counted))
    End Sub
End Module
