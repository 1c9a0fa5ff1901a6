' Runs one step of a grid-based watershed workflow chosen by a task file. Main reads task.txt from
' the current directory: line one is the working folder, line two the task name, and the following
' lines are that task's arguments; it then calls one routine. The routines pass data to each other
' only through files in the working folder: ASCII grids with a six-line header (ncols, nrows,
' xllcorner, yllcorner, cellsize, nodata), weppshed.txt parameter lines, batch files that run
' external executables, and result lists such as yes.txt and gridnames.txt. AcceptWatershed ends
' by writing a new task.txt for AcceptWatershed2 and starting this program again, so that step
' runs in a second process. Each routine traps its own errors and shows them in a message box
' instead of throwing, so a failed step lets its caller carry on.
Imports System.IO

Module GWTaskManager

    Public Sub Main()
        Try
            Dim WorkingDir As String
            ' task.txt is read from the process's current directory, not from WorkingDir, and
            ' AcceptWatershed writes the follow-up task file to the same place.
            Dim FileName As String = CurDir() + "\task.txt"
            Dim sr As StreamReader = File.OpenText(FileName)
            ' WorkingDir is used as a prefix with file names appended directly (WorkingDir +
            ' "weppshed.txt"), so the line must end with a backslash.
            WorkingDir = sr.ReadLine()
            Dim Task As String = sr.ReadLine
            ' Each case reads exactly the argument lines it needs, in order. A task name that
            ' matches no case does nothing, and the reader is then just closed.
            Select Case Task
                Case "RecreateNetwork"
                    Dim CSA As String = sr.ReadLine
                    Dim MSCL As String = sr.ReadLine
                    CreateNetwork(WorkingDir, CSA, MSCL)
                Case "CreateSubCatch"
                    Dim PointX As String = sr.ReadLine
                    Dim PointY As String = sr.ReadLine
                    CreateSubCatch(WorkingDir, PointX, PointY)
                Case "CreateNewRunSubCatch"
                    Dim PointX As String = sr.ReadLine
                    Dim PointY As String = sr.ReadLine
                    ' MoveData runs first so the previous run's project, slope and report files
                    ' are copied to a timed folder before the new delineation writes into
                    ' WorkingDir.
                    MoveData(WorkingDir)
                    CreateSubCatch(WorkingDir, PointX, PointY)
                Case "CreateNewRunNetwork"
                    Dim CSA As String = sr.ReadLine
                    Dim MSCL As String = sr.ReadLine
                    MoveData(WorkingDir)
                    CreateNetwork(WorkingDir, CSA, MSCL)
                Case "AcceptWatershed"
                    ' The reader is closed before AcceptWatershed because that routine deletes and
                    ' rewrites task.txt in the current directory and starts a second instance that
                    ' opens it; an open handle would block the delete. The Close after End Select
                    ' then has no effect on the closed reader.
                    sr.Close()
                    File.Delete(WorkingDir + "task.txt")
                    ' The two names are only the default text offered in the naming prompts of the
                    ' AcceptWatershed2 step. ReRun False makes the generated batch include the
                    ' climport.exe line.
                    AcceptWatershed(WorkingDir, "Onsite1p_thy", "Offsite1_0thy", False)
                Case "AcceptWatershed2"
                    Dim OnsiteName As String = sr.ReadLine
                    Dim OffsiteName As String = sr.ReadLine
                    ' This is the task that AcceptWatershed writes before it launches the second
                    ' process, which then arrives here.
                    AcceptWatershed2(WorkingDir, OnsiteName, OffsiteName, False)
                Case "HillPara"
                    Dim PointX As String = sr.ReadLine
                    Dim PointY As String = sr.ReadLine
                    Dim WEPPDir As String = sr.ReadLine
                    ChangeHillParameters(WorkingDir, PointX, PointY, WEPPDir)
                Case "RerunWEPP"
                    sr.Close()
                    File.Delete(WorkingDir + "task.txt")
                    ' Same path as AcceptWatershed, but ReRun True leaves out the climport.exe
                    ' line, and the default names differ.
                    AcceptWatershed(WorkingDir, "NewOnsite1_0", "NewOffsite1_0", True)
                Case "NewTValue"
                    Dim TValue As String = sr.ReadLine
                    Dim UseEng As String = sr.ReadLine
                    ' TValue and UseEng stay as text here. NewTValue converts the value, and
                    ' UseEng only matters when it is exactly "True" in ConvertToTValue.
                    NewTValue(WorkingDir, TValue, UseEng)
                Case "WEPPonHill"
                    Dim PointX As String = sr.ReadLine
                    Dim PointY As String = sr.ReadLine
                    Dim WEPPDir As String = sr.ReadLine
                    WEPPonHillslope(WorkingDir, PointX, PointY, WEPPDir)
                Case "HillInfo"
                    Dim PointX As String = sr.ReadLine
                    Dim PointY As String = sr.ReadLine
                    HillSlopeInfo(WorkingDir, PointX, PointY)
                Case "VBFlow"
                    ' The whole conversion is handed to VBFlow.StartConversion with only the
                    ' working folder.
                    Dim VBFConv As New VBFlow
                    VBFConv.StartConversion(WorkingDir)
            End Select
            sr.Close()
        Catch ex As Exception
            ' Reaching this handler means task.txt itself could not be opened or read, or a called
            ' routine let an error escape its own handler.
            MsgBox("An Error has occured. Error code: MainErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTaskManager Error")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the six header lines of an ASCII grid and returns them so they can be written out
    ''' again later. It also sets X and Y through FindValue to the last column and row index (ncols
    ''' - 1, nrows - 1). The reader is left just past the header, so the caller can pass it to
    ''' CopyGRID with Flag False without reopening the file. Example: ncols 120 and nrows 80 set X =
    ''' 119 and Y = 79.
    ''' </summary>
    Public Function FirstSixLines(ByRef NetworkFile As StreamReader, ByRef X As Integer, ByRef Y As Integer) As String()
        Dim Firstsix(5) As String
        Try
            Dim I As Integer
            For I = 0 To 5
                Firstsix(I) = NetworkFile.ReadLine
                If I = 0 Then
                    X = FindValue(Firstsix(I), 1)
                ElseIf I = 1 Then
                    Y = FindValue(Firstsix(I), 2)
                End If
            Next
        Catch ex As Exception
            MsgBox("An Error has occured. Error code: FSLErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTaskManager Error")
        End Try
        ' After a read error the message is shown, and the partly filled array is still returned,
        ' with X and Y possibly not set.
        Return Firstsix
    End Function

    ''' <summary>
    ''' Removes the keyword from a header line and returns the number minus one, which is the
    ''' highest zero-based index. LineNumber 1 selects "ncols" and any other value selects "nrows".
    ''' Example: "nrows         80" trims to "80" and returns 79.
    ''' </summary>
    Public Function FindValue(ByVal Line As String, ByVal LineNumber As Integer) As Integer
        Dim Value As Integer
        Try
            Dim TmpValue As String
            If LineNumber = 1 Then
                TmpValue = Line.Replace("ncols", " ")
            Else
                TmpValue = Line.Replace("nrows", " ")
            End If
            TmpValue = TmpValue.Trim
            ' The implicit string-to-Integer conversion throws on text that is not a number. Value
            ' then stays 0, and the function returns -1 after the message.
            Value = TmpValue
        Catch ex As Exception
            MsgBox("An Error has occured. Error code: FValErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTask Internal Error")
        End Try
        Return Value - 1
    End Function

    ''' <summary>
    ''' Turns a space-separated grid row into integers. The replacements go from the longest run to
    ''' the shortest so that each run of two to six spaces becomes a single comma; the empty fields
    ''' of a longer run or a blank line are dropped. Example: "  3     12  7" becomes "3,12,7". On
    ''' any error the message is shown and the function returns Nothing.
    ''' </summary>
    Public Function GetValues(ByVal Line As String) As Integer()
        On Error GoTo GValError
        Line = Line.Trim                    'Just remove the leading and ending spaces
        Line = Line.Replace("      ", ",")      'and this should be the constant number of spaces
        Line = Line.Replace("     ", ",")
        Line = Line.Replace("    ", ",")
        Line = Line.Replace("   ", ",")
        Line = Line.Replace("  ", ",")
        Line = Line.Replace(" ", ",")
        Dim II As Integer
        Dim Results() As String = Line.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries) 'Then I remove the spaces and replace them with commas to convert the line to string array
        ' A blank line splits into no tokens, so the upper bound is -1 and a zero-length array is
        ' returned.
        Dim TempValues(Results.GetUpperBound(0)) As Integer
        For II = 0 To Results.GetUpperBound(0)
            ' Each token is converted to Integer implicitly, and a non-numeric token jumps to
            ' GValError.
            TempValues(II) = Results(II)
        Next
        Return TempValues
GValError:
        ' When the caller is CopyGRID, the Nothing result then fails on TmpGrid.GetUpperBound and
        ' is reported as CGridErr.
        MsgBox("An error has occured. Error code: GValErr", MsgBoxStyle.OkOnly, "GWTask Internal Error")
    End Function

    ''' <summary>
    ''' Fills GRID row by row from the reader until the end of the stream; row J takes the integers
    ''' that GetValues parses from line J. The caller must size GRID to at least the rows and
    ''' columns in the file. A longer row raises an index error that is caught and reported, and the
    ''' rows read so far stay in place. Flag True skips the six header lines here; pass False when
    ''' FirstSixLines has already read them from the same reader.
    ''' </summary>
    Public Sub CopyGRID(ByRef GRID(,) As Integer, ByRef File As System.IO.StreamReader, Optional ByVal Flag As Boolean = True)
        Try
            Dim YY As Integer
            If Flag = True Then 'Which means we rid off the FirstSixLines while removal of it is done outside of the call. This avoids reopen of the file
                Dim II As Integer
                For II = 1 To 6
                    File.ReadLine()
                Next
            End If

            Dim J As Integer = 0
            ' Peek returns -1 only at the end of the stream. A trailing blank line therefore still
            ' counts as a row, but it parses to an empty array and writes nothing.
            Do While File.Peek <> -1
                Dim Line As String = File.ReadLine
                Dim TmpGrid() As Integer = GetValues(Line)
                For YY = 0 To TmpGrid.GetUpperBound(0)
                    GRID(J, YY) = TmpGrid(YY)
                Next
                J = J + 1
            Loop
        Catch ex As Exception
            MsgBox("An error has occured. Error code: CGridErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTask Internal Error")
        End Try
    End Sub

    ''' <summary>
    ''' Archives the current run. Every .prj, .prw and .slp file at the top level of WorkingDir, and
    ''' every file in its Reports subfolder, is copied into a new folder named after the current
    ''' time. Example: a short time of "3:45 PM" becomes "3,45", so the folder is Run(3,45). Two
    ''' calls in the same minute use the same folder, and the Reports copies overwrite the earlier
    ''' ones.
    ''' </summary>
    Public Sub MoveData(ByVal WorkingDir As String)
        Try
            Dim CurrentTime As String = System.DateTime.Now.ToShortTimeString
            CurrentTime = Replace(CurrentTime, " PM", "")
            CurrentTime = Replace(CurrentTime, " AM", "")
            CurrentTime = Replace(CurrentTime, ":", ",")
            ' WorkingDir already ends with a backslash, so this path has a doubled separator. Path
            ' normalization treats it as one, so it names the same folder that the Run(...) paths
            ' below build without the extra backslash.
            Dim NewPath As String = WorkingDir + "\Run(" + CurrentTime + ")"
            System.IO.Directory.CreateDirectory(NewPath)
            Dim BATFile As String = WorkingDir + "Copydata.bat"
            Dim PrjFiles() As String = System.IO.Directory.GetFiles(WorkingDir)
            Dim iPrjFiles As Integer = PrjFiles.Length
            Dim NewFile As String
            Dim I As Integer
            For I = 0 To iPrjFiles - 1
                Dim CurrentFile As String = PrjFiles(I)
                ' The destination swaps the WorkingDir prefix of the full path for the Run folder,
                ' so each file keeps its name. Subfolders of WorkingDir are not listed here.
                If CurrentFile.EndsWith(".prj") Then
                    NewFile = Replace(CurrentFile, WorkingDir, WorkingDir + "Run(" + CurrentTime + ")\")
                    FileCopy(CurrentFile, NewFile)
                End If
                If CurrentFile.EndsWith(".prw") Then
                    NewFile = Replace(CurrentFile, WorkingDir, WorkingDir + "Run(" + CurrentTime + ")\")
                    FileCopy(CurrentFile, NewFile)
                End If
                If CurrentFile.EndsWith(".slp") Then
                    NewFile = Replace(CurrentFile, WorkingDir, WorkingDir + "Run(" + CurrentTime + ")\")
                    FileCopy(CurrentFile, NewFile)
                End If
            Next
            ' GetFiles throws if Reports does not exist. The copy then ends with the MDataErr
            ' message after the project files have already been archived.
            Dim CurrentDirInfo As New IO.DirectoryInfo(WorkingDir + "Reports\")
            Dim NewDirInfo As New IO.DirectoryInfo(WorkingDir + "Run(" + CurrentTime + ")\")
            For Each File As IO.FileInfo In CurrentDirInfo.GetFiles
                File.CopyTo(System.IO.Path.Combine(NewDirInfo.FullName, File.Name), True)
            Next

        Catch ex As Exception
            MsgBox("An error has occured. Error code: MDataErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTask Internal Error")
        End Try
    End Sub

#Region "Excute utms.exe"
    ''' <summary>
    ''' Starts the program with WorkingDir as its current directory and blocks until it exits, so
    ''' the next step sees its output files. A .bat file is run through cmd.exe /c, as Windows runs
    ''' it. On .NET Framework, ProcessStartInfo uses the shell by default, so WindowStyle takes effect.
    ''' Failures only show a message, so callers carry on as if the program had run.
    ''' </summary>
    Public Sub ExcuteExe(ByVal WorkingDir As String, ByVal ExeName As String, ByVal InputFile As String, ByVal HideWin As Boolean)
        Try
            Dim mProcessInfo As New ProcessStartInfo
            mProcessInfo.FileName = ExeName
            ' The full path drops the trailing backslash, which a child process cannot start in on Mono.
            mProcessInfo.WorkingDirectory = IO.Path.GetFullPath(WorkingDir)
            mProcessInfo.Arguments = InputFile
            ' A batch file is run by cmd.exe with the argument after its name, where it arrives as
            ' %1. Every caller in this module passes "1", and none of the batches written here
            ' reads it.
            If ExeName.EndsWith(".bat") Then
                mProcessInfo.FileName = "cmd.exe"
                mProcessInfo.Arguments = "/c " + ExeName + " " + InputFile
            End If
            If HideWin = True Then
                mProcessInfo.WindowStyle = ProcessWindowStyle.Hidden
            End If
            Dim myprocess As System.Diagnostics.Process = System.Diagnostics.Process.Start(mProcessInfo)
            myprocess.WaitForExit()
        Catch ex As Exception
            MsgBox("An Error has occured. Error code: ExcuExeErr" + ExeName + ":\n" + ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Lets the user replace the management and then the soil of the hill under a map point. It
    ''' does this by running topwepp4.exe through HillPara.bat for that hill id. The id is the
    ''' subwta.arc value from CheckCellData. A point outside the watershed, or on a channel, stops
    ''' the whole process through End after a message. Each stage first shows the current value from
    ''' weppshed.txt. If the user accepts, the tool is repeated until weppshed.txt no longer holds
    ''' the [null] entry for that hill.
    ''' </summary>
    Public Sub ChangeHillParameters(ByVal WorkingDir As String, ByVal X As String, ByVal Y As String, ByVal WEPPDir As String)
        Try
            Dim OldMan As String = ""
            Dim OldSoil As String = ""

            Dim CellStatus As String = CheckCellData(WorkingDir, X, Y)
            Dim ChanCell As Integer
            If CellStatus <> "0" Then
                ' The last digit of the cell value decides the type. A value ending in 4 (24 Mod
                ' 10 = 4) is refused below as a channel, while 22 or 23 pass as hills.
                ChanCell = CInt(CellStatus) Mod 10
            Else
                MsgBox("The point you selected is outside the watersed.", MsgBoxStyle.Critical, "Please Select a Point Within the Watershed")
                End
            End If

            If ChanCell = 4 Then
                MsgBox("This is a Channel Cell. Please Select a Hill.", MsgBoxStyle.OkOnly, "Channel Cell Selected")
                End
            End If

            Dim BatchFile As String
            Dim BAT As System.IO.StreamWriter
            Dim Command As String

            'First Get the Current Management and Soil Parameters
            Dim MySR As StreamReader = File.OpenText(WorkingDir + "weppshed.txt")
            Dim MyLine As String
            Do While MySR.Peek <> -1
                MyLine = MySR.ReadLine
                ' Lines look like management[22] = "name". The prefix and the double quotes are
                ' removed to get the text shown in the prompt, and if no line matches, the empty
                ' default is shown.
                If MyLine.StartsWith("management[" + CellStatus + "]") Then
                    MyLine = Replace(MyLine, "management[" + CellStatus + "] = ", "")
                    MyLine = Replace(MyLine, Chr(34), "")
                    OldMan = MyLine
                End If
                If MyLine.StartsWith("soil[" + CellStatus + "]") Then
                    MyLine = Replace(MyLine, "soil[" + CellStatus + "] = ", "")
                    MyLine = Replace(MyLine, Chr(34), "")
                    OldSoil = MyLine
                End If
            Loop
            MySR.Close()

            BatchFile = WorkingDir + "HillPara.bat"
            Dim Flag As Boolean = False
            Dim Msg As String = "The current Land Management on Hill " + CellStatus + " is " + OldMan + "."
            Msg += ControlChars.NewLine
            Msg += "Do you want to change this managment?"
            Dim MsgResult As Integer = MsgBox(Msg, MsgBoxStyle.YesNo, "Change Land Management?")
            If MsgResult = vbYes Then
                BAT = File.CreateText(BatchFile)
                BAT.WriteLine("@echo off")
                ' The tool receives the *.rot pattern, the hill id and 1. The quotes around the
                ' path keep a WorkingDir that contains spaces as a single argument for cmd.
                Command = Chr(34) + WorkingDir + "topwepp4.exe" + Chr(34) + " *.rot " + CellStatus + " 1"
                BAT.WriteLine(Command)
                BAT.WriteLine("exit")
                BAT.WriteLine("@cls")
                BAT.Close()
                ' Flag ends True only when the scan of weppshed.txt reaches the end without
                ' finding the exact [null] line for this hill. Finding that line shows a message
                ' and runs the tool again, so the loop continues until a value is chosen.
                Do While Flag = False
                    ExcuteExe(WorkingDir, "HillPara.bat", "1", True)
                    MySR = File.OpenText(WorkingDir + "weppshed.txt")
                    Do While MySR.Peek <> -1
                        MyLine = MySR.ReadLine
                        If MyLine = "management[" + CellStatus + "] = [null]" Then
                            MsgBox("Land Management has been set to NULL. Try double clicking your selection.", MsgBoxStyle.Critical, "Land Management is NULL!")
                            Flag = False
                            Exit Do
                        Else
                            Flag = True
                        End If
                    Loop
                    MySR.Close()
                Loop
            End If
            ' The batch file is removed after each stage so the soil stage writes a fresh one.
            ' Flag is reset below so that the soil retry loop starts over.
            If File.Exists(BatchFile) Then
                File.Delete(BatchFile)
            End If
            Flag = False

            Msg = "The current Soil on Hill " + CellStatus + " is " + OldSoil + "."
            Msg += ControlChars.NewLine
            Msg += "Do you want to change this soil?"
            MsgResult = MsgBox(Msg, MsgBoxStyle.YesNo, "Change Soil?")
            If MsgResult = vbYes Then
                BAT = File.CreateText(BatchFile)
                BAT.WriteLine("@echo off")
                ' Same steps as the management stage, with the *.sol pattern and the soil[...]
                ' entry.
                Command = Chr(34) + WorkingDir + "topwepp4.exe" + Chr(34) + " *.sol " + CellStatus + " 1"
                BAT.WriteLine(Command)
                BAT.WriteLine("exit")
                BAT.WriteLine("@cls")
                BAT.Close()
                Do While Flag = False
                    ExcuteExe(WorkingDir, "HillPara.bat", "1", True)
                    MySR = File.OpenText(WorkingDir + "weppshed.txt")
                    Do While MySR.Peek <> -1
                        MyLine = MySR.ReadLine
                        If MyLine = "soil[" + CellStatus + "] = [null]" Then
                            MsgBox("Soil Parameter has been set to NULL. Try double clicking your selection.", MsgBoxStyle.Critical, "Soil Paramter is NULL!")
                            Flag = False
                            Exit Do
                        Else
                            Flag = True
                        End If
                    Loop
                    MySR.Close()
                Loop
            End If
            If File.Exists(BatchFile) Then
                File.Delete(BatchFile)
            End If
        Catch ex As Exception
            MsgBox("An Error has occured. Error code: ChHillParaErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTaskManager Error")
        End Try
    End Sub

    ''' <summary>
    ''' Prepares a single-slope project for the hill or channel under a map point. It copies that
    ''' element's slope file into WEPPDir's DATA\SLOPES folder and writes WEPPDir's
    ''' Data\Projects\geowepp.prj: from a fixed template for a channel, or by editing the element's
    ''' own .prj for a hill. yes.txt in WorkingDir is deleted at the start and written only after
    ''' either branch completes, so its presence means geowepp.prj was prepared for this point.
    ''' </summary>
    Public Sub WEPPonHillslope(ByVal WorkingDir As String, ByVal X As String, ByVal Y As String, ByVal WEPPDir As String)
        Try
            Dim CellStatus As String = ""
            Dim ChanCell As Integer
            Dim Management As String
            Dim Soil As String
            Dim Line As String
            Dim Prj As String
            Dim Copiedfile As String
            Dim SlpLine As String
            Dim ArrSlp() As String
            Dim SlpFile As String
            Dim PrjFile As String

            CellStatus = CheckCellData(WorkingDir, X, Y)
            If System.IO.File.Exists(WorkingDir + "yes.txt") Then
                System.IO.File.Delete(WorkingDir + "yes.txt")
            End If
            If CellStatus <> "0" Then
                ' A value ending in 4 selects the chan_<id> files, and any other value selects the
                ' hill_<id> files.
                ChanCell = CInt(CellStatus) Mod 10

                'Check Flow Path and see if this cell is chan cell
                If ChanCell = 4 Then ' This is a channel cell

                    'First Copy Slope File to geowepp\DATA\SLOPES
                    SlpFile = WorkingDir + "chan_" + CellStatus + ".slp"
                    Copiedfile = WEPPDir + "DATA\SLOPES\chan_" + CellStatus + ".slp"
                    FileCopy(SlpFile, Copiedfile)

                    'Get Slope from Slopefile
                    PrjFile = WorkingDir + "chan_" + CellStatus + ".prj"
                    Prj = WEPPDir + "Data\Projects\geowepp.prj"
                    Dim SlpSR As System.IO.StreamReader = File.OpenText(SlpFile)
                    Dim I As Integer
                    ' The loop leaves the fourth line of the slope file in SlpLine. That line is
                    ' split on single spaces, and its second field is taken as the length; for
                    ' example, "2 105.3" gives 105.3. The fields must be separated by exactly one
                    ' space for index 1 to hold the number.
                    For I = 0 To 3
                        SlpLine = SlpSR.ReadLine
                    Next
                    SlpLine = Trim(SlpLine)
                    ArrSlp = Split(SlpLine, " ")
                    SlpLine = ArrSlp(1)
                    Dim Drain As Single = SlpLine
                    SlpSR.Close()

                    Dim wshedsr As System.IO.StreamReader = File.OpenText(WorkingDir + "weppshed.txt")

                    ' The first line of weppshed.txt is taken as the climate entry. Only "climate
                    ' = " is removed, so any quotes around the file name stay.
                    Line = wshedsr.ReadLine
                    Line = Replace(Line, "climate = ", "")
                    Dim Climate As String = Trim(Line)

                    'Get The Soil
                    Do While wshedsr.Peek <> -1
                        Line = wshedsr.ReadLine
                        If Line.StartsWith("management[" + CellStatus + "]") Then
                            Line = Replace(Line, "management[" + CellStatus + "] = ", "")
                            Management = Trim(Line)
                        End If
                        ' Unlike ChangeHillParameters, quotes are kept here, so the file names go
                        ' into the project exactly as weppshed.txt writes them.
                        If Line.StartsWith("soil[" + CellStatus + "]") Then
                            Line = Replace(Line, "soil[" + CellStatus + "] = ", "")
                            Soil = Trim(Line)
                        End If
                    Loop
                    wshedsr.Close()
                    ' The template uses the slope file's length for the overall length and as the
                    ' single soil and management distance, with no breaks, and runs two simulation
                    ' years.
                    Dim PrjWriter As System.IO.StreamWriter = File.CreateText(PrjFile)
                    PrjWriter.WriteLine("#")
                    PrjWriter.WriteLine("# WEPP project for GeoWEPP Hillslope function")
                    PrjWriter.WriteLine("#")
                    PrjWriter.WriteLine("Version = 98.6")
                    PrjWriter.WriteLine("Name = " + CellStatus)
                    PrjWriter.WriteLine("Comments {")
                    PrjWriter.WriteLine("Represenative Channel Slope " + CellStatus)
                    PrjWriter.WriteLine("}")
                    PrjWriter.WriteLine("Units = Metric")
                    PrjWriter.WriteLine("Landuse = 1")
                    PrjWriter.WriteLine("Length = " & Drain)
                    PrjWriter.WriteLine("Profile {")
                    PrjWriter.WriteLine("   File = chan_" + CellStatus + ".slp")
                    PrjWriter.WriteLine("}")
                    PrjWriter.WriteLine("Climate {")
                    PrjWriter.WriteLine("   File = " + Climate)
                    PrjWriter.WriteLine("}")
                    PrjWriter.WriteLine("Soil {")
                    PrjWriter.WriteLine("   Breaks = 0")
                    PrjWriter.WriteLine("   default {")
                    PrjWriter.WriteLine("      Distance = " & Drain)
                    PrjWriter.WriteLine("      File = " + Soil)
                    PrjWriter.WriteLine("}")
                    PrjWriter.WriteLine("}")
                    PrjWriter.WriteLine("Management {")
                    PrjWriter.WriteLine("   Breaks = 0")
                    PrjWriter.WriteLine("   default {")
                    PrjWriter.WriteLine("      Distance = " & Drain)
                    PrjWriter.WriteLine("      File = " + Management)
                    PrjWriter.WriteLine("}")
                    PrjWriter.WriteLine("}")
                    PrjWriter.WriteLine("RunOptions {")
                    PrjWriter.WriteLine("Version = 1")
                    PrjWriter.WriteLine("SoilLossOutputType = 1")
                    PrjWriter.WriteLine("SoilLossOutputFile = AutoName")
                    PrjWriter.WriteLine("PlotFile = AutoName")
                    PrjWriter.WriteLine("EventFile = AutoName")
                    PrjWriter.WriteLine("FinalSummaryFile = AutoName")
                    PrjWriter.WriteLine("SimulationYears = 2")
                    PrjWriter.WriteLine("SmallEventByPass = 1")
                    PrjWriter.WriteLine("}")
                    PrjWriter.Close()
                    ' The chan_<id>.prj kept in WorkingDir has exactly the same text as the
                    ' geowepp.prj it is copied over.
                    FileCopy(PrjFile, Prj)

                Else ' Else this is not a channel cell
                    'First Copy Slope File to geowepp\DATA\SLOPES
                    SlpFile = WorkingDir + "hill_" + CellStatus + ".slp"

                    Copiedfile = WEPPDir + "DATA\SLOPES\hill_" + CellStatus + ".slp"

                    FileCopy(SlpFile, Copiedfile)


                    'Get Slope from Slopefile
                    PrjFile = WorkingDir + "hill_" + CellStatus + ".prj"

                    Prj = WEPPDir + "Data\Projects\geowepp.prj"
                    Dim SlpSR As System.IO.StreamReader = File.OpenText(SlpFile)
                    Dim I As Integer
                    For I = 0 To 3
                        SlpLine = SlpSR.ReadLine
                    Next
                    SlpLine = Trim(SlpLine)
                    ArrSlp = Split(SlpLine, " ")
                    SlpLine = ArrSlp(1)
                    Dim TotalLen As Single = SlpLine
                    SlpSR.Close()

                    Dim PrjSR As System.IO.StreamReader = File.OpenText(PrjFile)
                    Dim CurLine As String
                    Dim Dir As System.IO.StreamWriter = File.CreateText(Prj)
                    For I = 0 To 35
                        CurLine = PrjSR.ReadLine
                        Select Case I
                            Case 1
                                CurLine = "# WEPP project for GeoWEPP Hillslope function"
                            Case 4
                                CurLine = "Name = " + CellStatus
                            Case 6
                                CurLine = "Represenative Slope " + CellStatus
                            Case 10
                                CurLine = "Length = " & TotalLen
                            Case 12
                                CurLine = Replace(CurLine, "default", "Hill_" + CellStatus)
                            Case 20
                                CurLine = "      Distance = " & TotalLen
                            Case 27
                                CurLine = "      Distance = " & TotalLen
                        End Select
                        Dir.WriteLine(CurLine)
                    Next
                    ' These four lines close the project after the 36 copied lines; they add graph
                    ' output and two simulation years.
                    CurLine = "GraphFile = AutoName"
                    Dir.WriteLine(CurLine)
                    CurLine = "SimulationYears = 2"
                    Dir.WriteLine(CurLine)
                    CurLine = "SmallEventByPass = 1"
                    Dir.WriteLine(CurLine)
                    CurLine = "}"
                    Dir.WriteLine(CurLine)
                    Dir.Close()
                    PrjSR.Close()
                End If
                ' Reached in both the channel and the hill branch, only after the project file has
                ' been written and closed.
                Dim Yessw As System.IO.StreamWriter = File.CreateText(WorkingDir + "yes.txt")
                Yessw.WriteLine("yes")
                Yessw.Close()
            Else
                MsgBox("You have selected a point outside the watershed.", MsgBoxStyle.OkOnly, "Must Choose A Hillslope or Channel!")
            End If
        Catch ex As Exception
            MsgBox("An error has occured. Error code: WOHErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTask Internal Error")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns, as text, the subwta.arc value of the cell holding the point; "0" marks a point
    ''' outside the watershed. Row 0 is the northern edge, so the row index is counted down from the
    ''' last row. Example with xllcorner 400000, yllcorner 4000000, cellsize 30 and 100 rows: X
    ''' 400095 gives Int(95 / 30) = column 3, and Y 4000095 gives row 99 - 3 = 96. A point off the
    ''' grid raises an error, shows the message and returns "0", as outside the watershed.
    ''' </summary>
    Public Function CheckCellData(ByVal WorkingDir As String, ByVal XCoord As String, ByVal YCoord As String) As String
        On Error GoTo ChCSubError
        ' Only indexes 0 to 5 are filled. Reading the sixth header line puts the next ReadLine on
        ' the first grid row.
        Dim FirstSix(6) As String
        Dim GRID(,) As String
        Dim SubwtaName As String = WorkingDir + "subwta.arc"
        Dim SubwtaFile As System.IO.StreamReader = File.OpenText(SubwtaName)
        Dim I As Integer
        For I = 0 To 5
            FirstSix(I) = SubwtaFile.ReadLine()
        Next
        Dim Line As String = FirstSix(0)
        Line = Replace(Line, "ncols", " ") : Line = Trim(Line)
        Dim ncols As Integer = Line
        Line = FirstSix(1)
        Line = Replace(Line, "nrows", " ") : Line = Trim(Line)
        Dim nrows As Integer = Line
        Line = FirstSix(2)
        Line = Replace(Line, "xllcorner", " ") : Line = Trim(Line)
        Dim xllcorner As Single = Line
        Line = FirstSix(3)
        Line = Replace(Line, "yllcorner", " ") : Line = Trim(Line)
        Dim yllcorner As Single = Line
        Line = FirstSix(4)
        Line = Replace(Line, "cellsize", " ") : Line = Trim(Line)
        Dim cellsize As Single = CSng(Line)
        ' VB array bounds are upper indices, so GRID gets one spare row and column. nrows and
        ' ncols are then reduced to the last index, which both the loops and the row flip below
        ' use.
        ReDim GRID(nrows, ncols)
        Dim STmp(ncols) As String
        nrows = nrows - 1
        ncols = ncols - 1
        For I = 0 To nrows
            Line = SubwtaFile.ReadLine
            Line = Trim(Line)
            ' Runs of ten down to two spaces are each turned into one space, longest first, so
            ' that splitting on a single space gives one token per cell. Example: "1    22  0"
            ' becomes "1 22 0".
            Line = Replace(Line, "          ", " ")
            Line = Replace(Line, "         ", " ")
            Line = Replace(Line, "        ", " ")
            Line = Replace(Line, "       ", " ")
            Line = Replace(Line, "      ", " ")
            Line = Replace(Line, "     ", " ")
            Line = Replace(Line, "    ", " ")
            Line = Replace(Line, "   ", " ")
            Line = Replace(Line, "  ", " ")
            STmp = Split(Line, " ")
            For J As Integer = 0 To ncols
                GRID(I, J) = STmp(J)
            Next
        Next
        SubwtaFile.Close()
        Dim CellX As Integer = Int((CSng(XCoord) - xllcorner) / cellsize)
        Dim CellY As Integer = nrows - Int((CSng(YCoord) - yllcorner) / cellsize)
        ' The value is returned as the file's text, for example "22". Callers compare it with "0"
        ' and use it to build weppshed.txt keys.
        Return GRID(CellY, CellX)
ChCSubError:
        MsgBox("An Error has occured. Error code: CheCellErr", MsgBoxStyle.OkOnly, "GWTaskManager Error")
        Return "0"
    End Function

    ''' <summary>
    ''' Reclassifies the onsite grid (flowpath.arc) and the offsite grid (wepploss.arc) against a
    ''' new tolerable value. For each grid that exists, it asks for a name until one of at most 13
    ''' characters is given that is not an existing folder under WorkingDir. It then writes the
    ''' classed grid with ConvertToTValue. Finally it records both chosen paths in gridnames.txt,
    ''' with "No" for a grid that was missing.
    ''' </summary>
    Public Sub NewTValue(ByVal WorkingDir As String, ByVal NewTValue As String, ByVal UseEng As String)
        Try
            Dim msg As String = "Remember to use different layer names than the ones already in use."
            MsgBox(msg)
            If NewTValue = 0.001 Then NewTValue = 0 'This is a hack to be VBFLow independant, other wise VB will use engineering notation app. to numbers that are really small
            Dim curTVal As Single = NewTValue
            Dim FlowPath As String
            Dim DestFile As String
            Dim WEPPFL As String
            Dim Flag As Boolean = True
            Dim OnsitePath As String = "No"
            FlowPath = WorkingDir + "flowpath.arc"
            If System.IO.File.Exists(FlowPath) Then
                WEPPFL = WorkingDir + "weppfloss.asc"
                msg = "Please specify a name for the Onsite Assessment."
                Do While Flag = True
                    Dim Title As String = "Onsite Assessment Name"
                    ' Example: NewTValue "0.5" gives the default Onsite0_5thy, and "0" gives
                    ' Onsite0thy.
                    Dim DefaultData As String = "Onsite" + NewTValue + "thy"
                    DefaultData = Replace(DefaultData, ".", "_")
                    Dim Response As String = InputBox(msg, Title, DefaultData)
                    Response = Replace(Response, " ", "_")
                    ' Under 14 means at most 13 characters. A cancelled prompt returns an empty
                    ' string, which makes the path WorkingDir itself; that folder exists, so the
                    ' prompt repeats. After the first pass the message switches to the File Exists
                    ' text, even when the name was only too long.
                    If Response.Length < 14 Then
                        OnsitePath = WorkingDir + Response
                        ' FolderExists returns True for a name that is taken, which keeps the loop
                        ' going. On its own error it returns False, and the name is accepted.
                        Flag = FolderExists(OnsitePath)
                    Else
                        MsgBox("Name exceeds 13 characters. Please specify a different name.", MsgBoxStyle.OkOnly, "Name Too Long")
                    End If
                    msg = "File Exists. Please specify a different name for the Onsite Assessment."
                Loop
                ' Only the classed weppfloss.asc is written from flowpath.arc. The chosen name
                ' goes only into gridnames.txt.
                ConvertToTValue(WEPPFL, FlowPath, curTVal, UseEng)
            End If
            FlowPath = WorkingDir + "wepploss.arc"
            Flag = True
            Dim OffsitePath As String = "No"
            If System.IO.File.Exists(FlowPath) Then
                DestFile = WorkingDir + "wepploss.asc"
                msg = "Please specify a name for the Offsite Assessment."
                Do While Flag = True
                    Dim Title As String = "Offsite Assessment Name"
                    Dim DefaultData As String = "Offsite" + NewTValue + "thy"
                    DefaultData = Replace(DefaultData, ".", "_")
                    Dim Response As String = InputBox(msg, Title, DefaultData)
                    Response = Replace(Response, " ", "_")
                    If Response.Length < 14 Then
                        OffsitePath = WorkingDir + Response
                        Flag = FolderExists(OffsitePath)
                    Else
                        MsgBox("Name exceeds 13 characters. Please specify a different name.", MsgBoxStyle.OkOnly, "Name Too Long")
                    End If
                    msg = "File Exists. Please specify a different name for the Offsite Assessment."
                Loop
                ConvertToTValue(DestFile, FlowPath, curTVal, UseEng)
            End If
            ' The file is deleted and recreated with two lines: the onsite path, then the offsite
            ' path.
            If System.IO.File.Exists(WorkingDir + "gridnames.txt") Then
                System.IO.File.Delete(WorkingDir + "gridnames.txt")
            End If
            Dim gnsw As System.IO.StreamWriter = System.IO.File.CreateText(WorkingDir + "gridnames.txt")
            gnsw.WriteLine(OnsitePath)
            gnsw.WriteLine(OffsitePath)
            gnsw.Close()
        Catch ex As Exception
            MsgBox("An Error has occured. Error code: NTValErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTaskManager Error")
        End Try
    End Sub

    ''' <summary>
    ''' First half of the watershed run. It makes sure Reports and channels.txt exist, writes
    ''' runwepp.bat to run the external tools and rename their output grids, then runs the batch
    ''' hidden and waits for it. It then writes a task.txt for AcceptWatershed2 in the current
    ''' directory and starts GWTaskManager.exe from there, waiting while that second process does
    ''' the naming and report step. Onsite and Offsite are only passed on as the default names for
    ''' that step.
    ''' </summary>
    Public Sub AcceptWatershed(ByVal WorkingDir As String, ByVal Onsite As String, ByVal Offsite As String, ByVal ReRun As Boolean)
        Try
            If Not System.IO.Directory.Exists(WorkingDir + "Reports") Then
                ' The test uses no separator and the creation uses one, but because WorkingDir
                ' ends with a backslash, both name the same Reports folder.
                System.IO.Directory.CreateDirectory(WorkingDir + "\Reports")
            End If

            'Write the Channel Classification file which is need to run watershed 
            Dim Chan As String = WorkingDir + "channels.txt"
            ' Written only when missing, so an existing channels.txt in the folder is kept. Each
            ' line holds three fields separated by |.
            If Not System.IO.File.Exists(Chan) Then
                Dim CHNsw As System.IO.StreamWriter = System.IO.File.CreateText(Chan)
                CHNsw.WriteLine("1|OnEarth|1")
                CHNsw.WriteLine("2|OnEarth|2")
                CHNsw.WriteLine("3|OnGravel|2")
                CHNsw.WriteLine("4|OnGravel|3")
                CHNsw.WriteLine("5|OnRock|3")
                CHNsw.Close()
            End If

            'write a .bat file which will run runwepp and msgmerge to finish up
            Dim ntmfile As String = WorkingDir + "runwepp.bat"
            Dim ntCfile As System.IO.StreamWriter = System.IO.File.CreateText(ntmfile)
            Dim bat As String
            ntCfile.WriteLine("@echo off")
            ' The old loss grids are deleted first, so the copies at the end of the batch can only
            ' pick up grids produced by this run.
            ntCfile.WriteLine("del wepploss.arc")
            ntCfile.WriteLine("del weppfloss.arc")
            ntCfile.WriteLine("del weppLoss.arc")
            ntCfile.WriteLine("del weppFLoss.arc")
            ' A rerun (ReRun True) leaves out the climport.exe line.
            If ReRun = False Then
                bat = Chr(34) + WorkingDir + "climport.exe" + Chr(34) + " *.cli 0 1"
                ntCfile.WriteLine(bat)
            End If
            Dim soilfile As String = WorkingDir + "soilsmap.asc"
            ' topwepp4.exe is run for soils only when soilsmap.asc is absent, and for rotations
            ' (below) only when landcov.asc is absent.
            If Not System.IO.File.Exists(soilfile) Then
                bat = Chr(34) + WorkingDir + "\topwepp4.exe" + Chr(34) + " *.sol 0 1"
                ntCfile.WriteLine(bat)
            End If
            Dim landfile As String = WorkingDir + "landcov.asc"
            If Not System.IO.File.Exists(landfile) Then
                bat = Chr(34) + WorkingDir + "\topwepp4.exe" + Chr(34) + " *.rot 0 1"
                ntCfile.WriteLine(bat)
            End If
            ' topwepp2 runs on every call, after the optional steps above.
            bat = Chr(34) + WorkingDir + "topwepp2" + Chr(34)
            ntCfile.WriteLine(bat)
            ntCfile.WriteLine("del *.out")
            ntCfile.WriteLine("del gridnames.txt")
            ntCfile.WriteLine("del wepploss.asc")
            ntCfile.WriteLine("del weppfloss.asc")
            ntCfile.WriteLine("del absLoss.asc")
            ntCfile.WriteLine("del absFLoss.asc")
            ' The new grids are copied under the names that the rest of the module reads:
            ' flowpath.arc for NewTValue and AcceptWatershed2, watershed.arc for AcceptWatershed2,
            ' and absLoss.asc and absFLoss.asc, whose presence AcceptWatershed2 checks.
            ntCfile.WriteLine("del watershed.arc")
            ntCfile.WriteLine("del flowpath.arc")
            ntCfile.WriteLine("copy wepploss.arc watershed.arc")
            ntCfile.WriteLine("copy weppfloss.arc flowpath.arc")
            ntCfile.WriteLine("copy weppLoss.arc absLoss.asc")
            ntCfile.WriteLine("copy weppFLoss.arc absFLoss.asc")
            ntCfile.WriteLine("exit")
            ntCfile.WriteLine("@cls")
            ntCfile.Close()
            ExcuteExe(WorkingDir, "runwepp.bat", "1", True)
            ' The batch can be deleted at this point because ExcuteExe waited for it to finish.
            System.IO.File.Delete(ntmfile)
            ' The old task file is replaced. Main closed its reader before calling here, so the
            ' delete can go ahead.
            System.IO.File.Delete(CurDir() + "\task.txt")
            Dim tfile As String = CurDir() + "\task.txt"
            Dim ntfile As System.IO.StreamWriter = System.IO.File.CreateText(tfile)
            ntfile.WriteLine(WorkingDir)
            ntfile.WriteLine("AcceptWatershed2")
            ntfile.WriteLine(Onsite)
            ntfile.WriteLine(Offsite)
            ntfile.Close()
            ' The child runs Main with the AcceptWatershed2 task just written. Its working
            ' directory is the current directory, so it finds this task.txt, and this process
            ' waits until the child exits.
            ExcuteExe(CurDir(), "GWTaskManager.exe", "1", True)
        Catch ex As Exception
            MsgBox("An error has occured. Error code: AccWaterSh1" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTaskManager Error")
        End Try
    End Sub

    ''' <summary>
    ''' Second half of the watershed run, executed in the process that AcceptWatershed starts. If
    ''' either absolute loss grid exists, it asks for new onsite and offsite assessment names and
    ''' classes the loss grids with ConvertToTValue. It copies the summary, return-period and event
    ''' reports into Reports under the chosen name. It then writes gridnames.txt with four lines:
    ''' onsite difference path, onsite path, offsite difference path and offsite path. Entries for a
    ''' grid that is absent stay "No".
    ''' </summary>
    Public Sub AcceptWatershed2(ByVal WorkingDir As String, ByVal Onsite As String, ByVal Offsite As String, ByVal ReRun As Boolean)
        Try
            Dim Msg As String
            Dim AssessmentName As String = ""    'this is a variable used to get Name (note RasterDataset)
            Dim RasterData As String = "RasterDataset"
            Dim AbsSLDif As String = "No"
            Dim OffsitePath As String = "No"
            Dim AbsSYDif As String = "No"
            Dim OnsitePath As String = "No"
            Dim Flag As Boolean
            ' absLoss.asc and absFLoss.asc are the copies made at the end of runwepp.bat, so no
            ' names are asked for when the tools produced neither grid.
            If System.IO.File.Exists(WorkingDir + "absFLoss.asc") Or System.IO.File.Exists(WorkingDir + "absLoss.asc") Then
                MsgBox("All layer names must be different. Max of 13 characters!")

                ' The tolerable value and unit flag come from newtvalue.txt when the add-in left one
                ' for a rerun; otherwise T is 1 in metric units.
                Dim TValue As Single = 1
                Dim UseEng As String = "False"
                If System.IO.File.Exists(WorkingDir + "newtvalue.txt") Then
                    ' newtvalue.txt holds the value on its first line and the unit flag on its
                    ' second; "True" turns on the 0.466 scaling in ConvertToTValue.
                    Dim NewT() As String = System.IO.File.ReadAllLines(WorkingDir + "newtvalue.txt")
                    TValue = NewT(0)
                    UseEng = NewT(1)
                End If

                Dim BasicName As String
                Dim FlowPath As String
                Dim AddTitle As String
                Dim DestFile As String

                FlowPath = WorkingDir + "flowpath.arc"
                OnsitePath = "No"
                Dim dumTime As Date = Date.Now
                Dim shortDumTime As String = dumTime.ToShortTimeString
                shortDumTime = Replace(shortDumTime, " PM", "")
                shortDumTime = Replace(shortDumTime, " AM", "")
                ' Example: "3:45 PM" becomes "3h45", which gives paths such as
                ' RasterDataset\AbsSL(3h45). These paths are only recorded in gridnames.txt; no
                ' folder is created here.
                shortDumTime = Replace(shortDumTime, ":", "h")

                If System.IO.File.Exists(FlowPath) Then

                    AbsSLDif = WorkingDir + RasterData + "\AbsSL(" + shortDumTime + ")"

                    DestFile = WorkingDir + "weppfloss.asc"
                    Dim title As String
                    Dim DefaultData As String

                    Flag = True
                    Msg = "Please specify a name for the Onsite Assessment.  No Spaces or commas."
                    Do While Flag = True
                        title = "Onsite Assessment Name"
                        DefaultData = Onsite
                        AssessmentName = InputBox(Msg, title, DefaultData)

                        ' In VB, an empty string equals Nothing, so both a cancelled prompt and an
                        ' empty answer ask the question again.
                        Do While AssessmentName = Nothing
                            Msg = "Onsite assessment name cannot be null or canncelled" + ControlChars.NewLine + "Please specify a name for the Onsite Assessment.  No Spaces or commas."
                            AssessmentName = InputBox(Msg, title, DefaultData)
                        Loop
                        AssessmentName = Replace(AssessmentName, " ", "_") : AssessmentName = Replace(AssessmentName, ",", "_")
                        ' The name must be at most 13 characters and must not be an existing
                        ' folder under WorkingDir\RasterDataset. FolderExists returning True
                        ' repeats the outer loop.
                        If AssessmentName.Length < 14 Then
                            OnsitePath = WorkingDir + RasterData + "\" + AssessmentName
                            Flag = FolderExists(OnsitePath)
                        Else
                            MsgBox("Name exceeds 13 characters. Please specify a different name.", MsgBoxStyle.OkOnly, "Name Too Long")
                        End If
                        Msg = "File exists." + ControlChars.NewLine + "Please specify a different name for the Onsite Assessment."
                    Loop

                    ' The onsite classes go from flowpath.arc into weppfloss.asc, and the run's
                    ' summary.txt is copied into Reports as <name>_summary.txt.
                    ConvertToTValue(DestFile, FlowPath, TValue, UseEng)
                    BasicName = WorkingDir + "Reports\" + AssessmentName + "_summary.txt"
                    AddTitle = WorkingDir + "summary.txt"
                    FileCopy(AddTitle, BasicName)
                End If

                Flag = True
                FlowPath = WorkingDir + "watershed.arc"
                If System.IO.File.Exists(FlowPath) Then
                    DestFile = WorkingDir + "wepploss.asc"

                    AbsSYDif = WorkingDir + RasterData + "\AbsSY(" + shortDumTime + ")"

                    Msg = "Please specify a name for the Offsite Assessment. No Spaces or commas."
                    Do While Flag = True
                        Dim title As String = "Offsite Assessment Name"
                        Dim DefaultData As String = Offsite
                        AssessmentName = InputBox(Msg, title, DefaultData)

                        Do While AssessmentName = Nothing
                            Msg = "Offsite assessment name cannot be null or canncelled" + ControlChars.NewLine + "Please specify a name for the Onsite Assessment.  No Spaces or commas."
                            AssessmentName = InputBox(Msg, title, DefaultData)
                        Loop

                        AssessmentName = Replace(AssessmentName, " ", "_") : AssessmentName = Replace(AssessmentName, ",", "_")
                        If AssessmentName.Length < 14 Then
                            OffsitePath = WorkingDir + RasterData + "\" + AssessmentName
                            Flag = FolderExists(OffsitePath)
                        Else
                            MsgBox("Name exceeds 13 characters. Please specify a different name.", MsgBoxStyle.OkOnly, "Name Too Long")
                        End If
                        Msg = "File exists." + ControlChars.NewLine + "Please specify a different name for the Offsite Assessment."
                    Loop

                    ' The offsite grid, watershed.arc, is classed into wepploss.asc.
                    ConvertToTValue(DestFile, FlowPath, TValue, UseEng)
                    FlowPath = WorkingDir + "ww2output.txt"

                    If System.IO.File.Exists(FlowPath) Then

                        Dim ww2output As StreamReader = System.IO.File.OpenText(FlowPath)
                        Dim ww2line As String
                        Dim J As Integer = 0
                        BasicName = WorkingDir + "Reports\" + AssessmentName + "_summary.txt"
                        Dim newsummary As System.IO.StreamWriter = System.IO.File.CreateText(BasicName)
                        Dim FlagSummary As Boolean = False
                        ' Only the text after the line ending with AVERAGE ANNUAL VALUES FOR
                        ' WATERSHED is copied, under a two-line heading. If that line is absent,
                        ' the summary file is created empty.
                        Do While ww2output.Peek <> -1
                            ww2line = ww2output.ReadLine
                            If FlagSummary = True Then
                                newsummary.WriteLine(ww2line)
                            End If
                            If ww2line.EndsWith("AVERAGE ANNUAL VALUES FOR WATERSHED") Then
                                newsummary.WriteLine("WEPP Watershed Simulation for Representative Hillslopes and Channels")
                                newsummary.WriteLine(" ")
                                FlagSummary = True
                            End If
                        Loop
                        ww2output.Close()
                        newsummary.Close()

                    End If
                End If

                ' At this point AssessmentName holds the offsite name when watershed.arc existed and
                ' the onsite name otherwise. The return period and event reports take that name.
                FlowPath = WorkingDir + "return_periods.txt"
                If System.IO.File.Exists(FlowPath) Then
                    BasicName = WorkingDir + "Reports\" + AssessmentName + "_return_periods.txt"
                    FileCopy(FlowPath, BasicName)
                End If

                FlowPath = WorkingDir + "ww2events.txt"
                If System.IO.File.Exists(FlowPath) Then
                    BasicName = WorkingDir + "Reports\" + AssessmentName + "_events.txt"
                    FileCopy(FlowPath, BasicName)
                End If

                'Now write out a file with the names of the saved files for processing at a later time.
                Dim ngnfile As String = WorkingDir + "gridnames.txt"
                Dim ntCfile As System.IO.StreamWriter = System.IO.File.CreateText(ngnfile)
                ntCfile.WriteLine(AbsSLDif)
                ntCfile.WriteLine(OnsitePath)
                ntCfile.WriteLine(AbsSYDif)
                ntCfile.WriteLine(OffsitePath)
                ntCfile.Close()
            End If
        Catch ex As Exception
            MsgBox("An error has occured. Error code: AccWaterSh2" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTaskManager Error")
        End Try
    End Sub


    ''' <summary>
    ''' Builds the channel network. It writes csa and mscl to one line of csa.inp in fixed columns,
    ''' then writes network.bat. The batch runs demanly.exe, dednm.exe with one.inp as input and
    ''' rasfor.exe, then copies NETFUL.ARC to netful.asc. The batch is run through cmd.exe, the call
    ''' waits for it to finish, and the batch file is left in WorkingDir.
    ''' </summary>
    Public Sub CreateNetwork(ByVal WorkingDir As String, ByVal csa As String, ByVal mscl As String)
        Try
            ' The values sit at fixed positions: csa starts at column 15, and mscl starts 29
            ' spaces after csa's last character, so a longer csa shifts mscl. Example: csa "5" and
            ' mscl "100" give "    1         5", then 29 spaces, then "100". Write adds no line
            ' ending.
            Dim Temp As String = "    1         " + csa + "                             " + mscl
            Dim SysFile As String = WorkingDir + "csa.inp"
            Dim ntCfile As StreamWriter = File.CreateText(SysFile)
            ntCfile.Write(Temp)
            ntCfile.Close()
            Dim mbatfile As String = WorkingDir + "network.bat"
            Dim batwriter As System.IO.StreamWriter = File.CreateText(mbatfile)
            batwriter.WriteLine("@echo off")
            Dim bat As String = Chr(34) + WorkingDir + "demanly.exe" + Chr(34)
            batwriter.WriteLine(bat)
            bat = Chr(34) + WorkingDir + "dednm.exe" + Chr(34) + " <one.inp"
            batwriter.WriteLine(bat)
            bat = Chr(34) + WorkingDir + "rasfor.exe" + Chr(34)
            batwriter.WriteLine(bat)
            batwriter.WriteLine("del netful.asc")
            batwriter.WriteLine("copy NETFUL.ARC netful.asc")
            batwriter.WriteLine("Exit")
            batwriter.WriteLine("@cls")
            batwriter.Close()
            ' ChDir also changes what CurDir() returns for the rest of this process.
            ChDir(WorkingDir)
            Dim mProcessInfo As New ProcessStartInfo
            ' The trailing backslash is dropped from the working directory, so C:\proj\ becomes
            ' C:\proj.
            mProcessInfo.WorkingDirectory = WorkingDir.Remove(WorkingDir.Length - 1, 1)
            mProcessInfo.FileName = "cmd.exe"
            mProcessInfo.Arguments = "/c network.bat"
            Dim myprocess As System.Diagnostics.Process = System.Diagnostics.Process.Start(mProcessInfo)
            myprocess.WaitForExit()
        Catch ex As Exception
            MsgBox("An error has occured. Error code: CNet2Err" & ControlChars.Lf & ControlChars.Cr & ex.Message, _
                   MsgBoxStyle.OkOnly, "GWTask Internal Error")
        End Try
    End Sub

#Region "Convert Grid File to Coded Values"
    ''' <summary>
    ''' Reads an ASCII grid, optionally scales it, and replaces each value with a class from 1 to 10
    ''' according to where it lies relative to TValue. It writes the original six header lines and
    ''' the classed rows to DestFile. Rows are split on single spaces, so the source must separate
    ''' its values with exactly one space, and each row must hold ncols values.
    ''' </summary>
    Public Sub ConvertToTValue(ByVal DestFile As String, ByVal SourceFile As String, ByVal TValue As Single, ByVal UseEng As String)
        'This subroutine takes a grid file and generates T value groupings based on the taue value from a watershed.

        Try
            Dim dummy As Single
            Dim Ncols As Integer
            Dim J As Integer
            Dim I As Integer
            Dim Mline() As String
            Dim Nrows As Integer
            Dim TmpVal(,) As Single
            Dim NoDataValue As Single
            Dim GridValues As String
            ' Slot 6 is never filled. The sixth header line supplies the nodata value, for example
            ' "nodata_value -9999".
            Dim TmpStrArr(6) As String
            Dim aFile As System.IO.StreamReader = System.IO.File.OpenText(SourceFile)
            For I = 0 To 5
                TmpStrArr(I) = aFile.ReadLine()
            Next
            Dim Line As String = TmpStrArr(0)
            Line = Replace(Line, "ncols", " ") : Line = Trim(Line)
            Ncols = Line
            Line = TmpStrArr(1)
            Line = Replace(Line, "nrows", " ") : Line = Trim(Line)
            Nrows = Line
            Line = TmpStrArr(5)
            Line = Replace(Line, "nodata_value", " ") : Line = Trim(Line)
            NoDataValue = Line
            ReDim TmpVal(Nrows, Ncols)
            ReDim Mline(Ncols)
            Nrows = Nrows - 1
            Ncols = Ncols - 1
            For I = 0 To Nrows
                Line = aFile.ReadLine
                Line = Trim(Line)
                Mline = Split(Line, " ")

                For J = 0 To Ncols
                    TmpVal(I, J) = Mline(J)
                Next
            Next
            ' Only the exact text "True" turns on the scaling. Cells equal to the nodata value are
            ' left unchanged, so they still match it in the class tests below.
            If UseEng = "True" Then
                For I = 0 To Nrows
                    For J = 0 To Ncols

                        If TmpVal(I, J) <> NoDataValue Then
                            TmpVal(I, J) = TmpVal(I, J) * 0.466
                        End If
                    Next
                Next

            End If
            aFile.Close()

            ' Every test reads the original value from dummy, so at most one class applies to a
            ' cell. With TValue 1: -2 gives 1, -0.5 gives 2, 0.1 gives 3, 0.3 gives 4, 0.6 gives
            ' 5, 0.9 gives 6, 1.5 gives 7, 2.5 gives 8, 3.5 gives 9 and 5 gives 10. A nodata value
            ' below -TValue stays unchanged. With TValue 0, negatives give 1, zero gives 3 and
            ' positives give 10.
            For I = 0 To Nrows
                For J = 0 To Ncols
                    dummy = TmpVal(I, J)
                    If dummy < (-1 * TValue) And dummy <> NoDataValue Then TmpVal(I, J) = 1
                    If dummy < 0 And dummy >= (-1 * TValue) Then TmpVal(I, J) = 2
                    If dummy >= 0 And dummy <= (0.25 * TValue) Then TmpVal(I, J) = 3
                    If dummy > (0.25 * TValue) And dummy <= (0.5 * TValue) Then TmpVal(I, J) = 4
                    If dummy > (0.5 * TValue) And dummy <= (0.75 * TValue) Then TmpVal(I, J) = 5
                    If dummy > (0.75 * TValue) And dummy <= TValue Then TmpVal(I, J) = 6
                    If dummy > TValue And dummy <= (2 * TValue) Then TmpVal(I, J) = 7
                    If dummy > (2 * TValue) And dummy <= (3 * TValue) Then TmpVal(I, J) = 8
                    If dummy > (3 * TValue) And dummy <= (4 * TValue) Then TmpVal(I, J) = 9
                    If dummy > (4 * TValue) Then TmpVal(I, J) = 10
                Next
            Next

            Dim aTFile As System.IO.StreamWriter = System.IO.File.CreateText(DestFile)
            For I = 0 To 5
                aTFile.WriteLine(TmpStrArr(I))
            Next

            For I = 0 To Nrows
                GridValues = ""
                For J = 0 To Ncols
                    ' Each value is followed by a space, so every written row ends with one.
                    GridValues = GridValues & TmpVal(I, J) & " "
                Next
                aTFile.WriteLine(GridValues)
            Next
            aTFile.Close()
        Catch ex As Exception
            MsgBox("An error has occured. Error code: CTValErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTaskManager Error")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Copies the yllcorner header line (the fourth line) of OffsiteFile into OnsiteFile.
    ''' OnsiteFile is rewritten with exactly nrows + 6 lines, where nrows is taken from OffsiteFile;
    ''' for example, nrows 80 reads and writes 86 lines, and any later lines are dropped. OnsiteFile
    ''' is deleted before the rewrite, so between those steps its content exists only in memory.
    ''' </summary>
    Public Sub CorrectFlowCoord(ByVal OffsiteFile As String, ByVal OnsiteFile As String)
        Try
            Dim sr As StreamReader = File.OpenText(OffsiteFile)
            Dim I As Integer
            Dim Templine As String
            Dim Nrows As String = Nothing
            Dim Nyll As String = Nothing
            For I = 0 To 3
                Templine = sr.ReadLine
                If I = 1 Then
                    Nrows = Templine
                ElseIf I = 3 Then
                    Nyll = Templine
                End If
            Next
            sr.Close()
            Nrows = Trim(Replace(Nrows, "nrows", ""))
            Dim NLines As Integer = CInt(Nrows) + 6
            Dim Temp(NLines) As String
            Dim Asr As StreamReader = File.OpenText(OnsiteFile)
            For I = 0 To NLines - 1
                Temp(I) = Asr.ReadLine
                If I = 3 Then Temp(I) = Nyll
            Next
            Asr.Close()
            File.Delete(OnsiteFile)
            Dim Asw As StreamWriter = File.CreateText(OnsiteFile)
            For I = 0 To NLines - 1
                Asw.WriteLine(Temp(I))
            Next
            Asw.Close()

        Catch ex As Exception
            MsgBox("An error has occured. Error code: CFlowErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTask Internal Error")
            Exit Sub
        End Try
    End Sub

#Region "Create Subwatershed"
    ''' <summary>
    ''' Delineates a subcatchment at a chosen channel point. CheckChannelCell must accept the point
    ''' with code 6, which also moves PointX and PointY to the centre of that cell; any other code
    ''' shows the reason. It then clears the previous point and conversion files and takes the UTM
    ''' zone from utmzone.txt, asking once and saving the answer if the file is missing. It writes
    ''' the point to tmpdem1.pnt and, in fixed-width form, to bluebook.f81, then runs utms.bat.
    ''' </summary>
    Public Sub CreateSubCatch(ByVal WorkingDir As String, ByVal PointX As String, ByVal PointY As String)
        Try
            Dim channelc As Integer
            Dim tPrompt As String
            Dim UTMZone As String
            Dim UTMFile As String
            Dim PointLine As String
            Dim tFile As StreamWriter
            Dim bFile As StreamReader
            Dim sTitle As String
            Dim sDefault As String

            CheckChannelCell(WorkingDir, channelc, PointX, PointY)

            If channelc <> 6 Then
                ' Codes from CheckChannelCell: 4 means not on a netful channel, 5 means no
                ' neighbour matches, and 7 means more than one neighbour matches.
                If channelc = 4 Then tPrompt = "Not a channel cell."
                If channelc = 5 Then tPrompt = "Cell can not be a source cell."
                If channelc = 7 Then tPrompt = "Cell can not be a convergence cell."
                MsgBox(tPrompt, MsgBoxStyle.OkOnly, "Choose Another Channel Cell")
            Else
                Dim UTMTempFile As String
                Dim UTMSource As String
                Dim mbatfile As String
                Dim bat As String
                Dim batwriter As StreamWriter

                ' Old outputs are removed so that only this run's tools recreate them.
                UTMTempFile = WorkingDir + "tmpdem1.pnt"
                If System.IO.File.Exists(UTMTempFile) Then
                    System.IO.File.Delete(UTMTempFile)
                End If


                UTMTempFile = WorkingDir + "bluebook.f81"
                If System.IO.File.Exists(UTMTempFile) Then
                    System.IO.File.Delete(UTMTempFile)
                End If


                UTMTempFile = WorkingDir + "bluebook.f80"
                If System.IO.File.Exists(UTMTempFile) Then
                    System.IO.File.Delete(UTMTempFile)
                End If

                UTMTempFile = WorkingDir + "bluebook.sum"
                If System.IO.File.Exists(UTMTempFile) Then
                    System.IO.File.Delete(UTMTempFile)
                End If

                UTMTempFile = WorkingDir + "subwta.asc"
                If System.IO.File.Exists(UTMTempFile) Then
                    System.IO.File.Delete(UTMTempFile)
                End If

                UTMFile = WorkingDir + "utmzone.txt"
                If System.IO.File.Exists(UTMFile) = False Then
                    tPrompt = "Please Specify the UTM Zone for your data - "
                    sTitle = "UTM Zone is needed to locate nearest GLIGEN climate station."
                    sDefault = "16"
                    ' A cancelled prompt returns an empty string, which is still saved and then
                    ' reused on later calls.
                    UTMZone = InputBox(tPrompt, sTitle, sDefault)
                    tFile = File.CreateText(UTMFile)
                    tFile.WriteLine(UTMZone)
                    tFile.Close()
                Else
                    bFile = System.IO.File.OpenText(UTMFile)
                    UTMZone = bFile.ReadLine
                    bFile.Close()
                End If

                PointLine = "Point: " + PointX + " " + PointY
                ' make a point in GISoutputs for use of TOPAZ
                UTMTempFile = WorkingDir + "tmpdem1.pnt"
                tFile = System.IO.File.CreateText(UTMTempFile)
                tFile.WriteLine(PointLine)
                tFile.Close()

                'Assume DEM is in UTM coordinates (as it should be) if not you have to change stuff... That is why you are prompted for the UTM zone.  Really we should get the projection from the DEM.
                'Start with Converting point in GISoutputs file by making a unique file which will be used to convert to topaz.f81 (i.e., actually convert the point)
                'Find UTM Easting and Northing
                Dim UTMEasting As String
                Dim UTMNorthing As String
                Dim UTMEast As String
                Dim UTMNorth As String
                ' The coordinate is split into its integer part and its first four decimals,
                ' truncated and written with four digits. Example: "400105.25" gives "400105" and
                ' "2500", "400105.05" gives "0500"; a zero fraction is written as "0000".
                UTMEasting = CInt(Fix(CDbl(PointX)))
                UTMNorthing = CInt(Fix(CDbl(PointY)))
                UTMEast = CInt(Fix((PointX - UTMEasting) * 10000)).ToString("0000")
                UTMNorth = CInt(Fix((PointY - UTMNorthing) * 10000)).ToString("0000")
                If UTMEast = "0" Then UTMEast = "0000"
                If UTMNorth = "0" Then UTMNorth = "0000"

                ' The fields are joined with no separators: "0", easting integer, four fraction
                ' digits, northing integer, four fraction digits, zone. Example: a centre of
                ' 400105, 4000105 in zone 16 gives 040010500004000105000016 after the fixed
                ' prefix.
                PointLine = "      *81*    Point:                        0" + UTMEasting + UTMEast + UTMNorthing + UTMNorth + UTMZone + ""
                UTMSource = WorkingDir + "bluebook.f81"
                tFile = System.IO.File.CreateText(UTMSource)
                tFile.WriteLine(PointLine)
                tFile.Close()

                ChDir(WorkingDir)
                mbatfile = WorkingDir + "utms.bat"
                batwriter = System.IO.File.CreateText(mbatfile)
                batwriter.WriteLine("@echo off")
                batwriter.WriteLine("del bluebook.f80")
                batwriter.WriteLine("del bluebook.sum")

                ' utms.exe and dednm.exe read their input from utms.inp and one.inp in WorkingDir
                ' through redirection, so those files must already exist there.
                bat = Chr(34) + WorkingDir + "utms.exe" + Chr(34) + " <utms.inp"
                batwriter.WriteLine(bat)
                bat = Chr(34) + WorkingDir + "convdem.exe" + Chr(34)
                batwriter.WriteLine(bat)
                bat = Chr(34) + WorkingDir + "dednm.exe" + Chr(34) + " <one.inp"
                batwriter.WriteLine(bat)
                bat = Chr(34) + WorkingDir + "raspro.exe" + Chr(34)
                batwriter.WriteLine(bat)
                bat = Chr(34) + WorkingDir + "rasfor.exe" + Chr(34)
                batwriter.WriteLine(bat)
                batwriter.WriteLine("del subwta.asc")
                batwriter.WriteLine("copy SUBWTA.ARC subwta.asc")
                batwriter.WriteLine("del NotDone2.txt")

                batwriter.WriteLine("exit")
                batwriter.WriteLine("@cls")
                batwriter.Close()
                ' HideWin False keeps the window visible, and the call waits for the whole batch
                ' to finish.
                ExcuteExe(WorkingDir, "utms.bat", "1", False)
            End If
        Catch ex As Exception
            MsgBox("An error has occured. Error code: CSubErr" & ControlChars.Lf & ControlChars.Cr & ex.Message, MsgBoxStyle.OkOnly, "GWTask Internal Error")
            Exit Sub
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns DirectoryInfo.Exists for the path. On an error, such as an invalid path, the message
    ''' is shown and the function runs off its end, returning False. The naming loops treat that as
    ''' a free name.
    ''' </summary>
    Public Function FolderExists(ByVal FolderPath As String) As Boolean
        On Error GoTo FldBye
        Dim Fold As New System.IO.DirectoryInfo(FolderPath)
        Return Fold.Exists
FldBye:
        MsgBox("An error has occured. Error code: FldExErr", MsgBoxStyle.OkOnly, "GWTask Internal Error")
    End Function

    ''' <summary>
    ''' Shows the ids and parameters of the hill under a map point: the subwta.arc value, the
    ''' matching number from topaz2wepp.txt, and the climate, management and soil entries from
    ''' weppshed.txt. Like ChangeHillParameters, it ends the process for a point outside the
    ''' watershed or on a channel.
    ''' </summary>
    Public Sub HillSlopeInfo(ByVal WorkingDir As String, ByVal X As String, ByVal Y As String)
        Try
            Dim TopazHill As Integer
            Dim Management As String
            Dim Soil As String
            Dim Climate As String
            Dim WEPPHill As Integer

            Management = " "
            Soil = " "
            Climate = " "

            Dim CellStatus As String = CheckCellData(WorkingDir, X, Y)
            If CellStatus <> "0" Then
                TopazHill = CInt(CellStatus) Mod 10
            Else
                MsgBox("The point you selected is outside the watersed.", MsgBoxStyle.Critical, "Please Select a Point Within the Watershed")
                End
            End If

            If TopazHill = 4 Then
                MsgBox("This is a Channel Cell. Please Select a Hill.", MsgBoxStyle.OkOnly, "Channel Cell Selected")
                End
            End If

            ' Get the hill translation from Topazm2w file

            Dim Line As String
            Dim FileReader As StreamReader = File.OpenText(WorkingDir + "topaz2wepp.txt")
            ' The first line is skipped as a header. Every other line is split on exactly three
            ' spaces; when its first field equals the cell value, the second field becomes
            ' WEPPHill. The last match wins, and WEPPHill stays 0 if nothing matches.
            Line = FileReader.ReadLine

            Dim SearchArr() As String

            Do While FileReader.Peek <> -1
                Line = FileReader.ReadLine
                SearchArr = Split(Line, "   ")
                If SearchArr(0) = CellStatus Then
                    WEPPHill = SearchArr(1)
                End If
            Loop
            FileReader.Close()

            'First Get the Current Management and Soil Parameters
            Dim MySR As StreamReader = File.OpenText(WorkingDir + "weppshed.txt")
            Do While MySR.Peek <> -1
                Line = MySR.ReadLine
                If Line.StartsWith("climate =") Then
                    ' Only "climate =" is removed, so the shown value keeps the space that
                    ' followed the equals sign. Quotes are stripped, as for management and soil,
                    ' and a missing entry shows the " " default.
                    Line = Replace(Line, "climate =", "")
                    Line = Replace(Line, Chr(34), "")
                    Climate = Line
                End If
                If Line.StartsWith("management[" + CellStatus + "]") Then
                    Line = Replace(Line, "management[" + CellStatus + "] = ", "")
                    Line = Replace(Line, Chr(34), "")
                    Management = Line
                End If
                If Line.StartsWith("soil[" + CellStatus + "]") Then
                    Line = Replace(Line, "soil[" + CellStatus + "] = ", "")
                    Line = Replace(Line, Chr(34), "")
                    Soil = Line
                End If
            Loop
            MySR.Close()

            Dim Myinfo As String = "Topaz Hill Number: " + CellStatus + ControlChars.NewLine
            Myinfo += "WEPP Hill Number: " + CStr(WEPPHill) + ControlChars.NewLine
            Myinfo += "Climate: " + Climate + ControlChars.NewLine
            Myinfo += "Land Management: " + Management + ControlChars.NewLine
            Myinfo += "Soil: " + Soil

            MsgBox(Myinfo, MsgBoxStyle.OkOnly, "Selected Hill Parameters")

        Catch ex As Exception
            MsgBox("An error has occured. Error code: HillSloInfoErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTaskManager Error")
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Classifies the point against netful.arc and flovec.arc and returns the result in okcell. It
    ''' is 4 when the netful cell is not 1. Otherwise it is 5, 6 or 7 when none, one or several
    ''' neighbours are netful channel cells that carry the flovec code paired with their position.
    ''' Only for 6 are X and Y replaced by the cell centre. On an error, okcell keeps the caller's
    ''' value.
    ''' </summary>
    Public Sub CheckChannelCell(ByVal WorkingDir As String, ByRef okcell As Integer, ByRef X As String, ByRef Y As String)
        'See if selected point is on the channel (high flow, with 8 neighboring cells)
        'if true, then check if it is either a source or confluence cell
        Try
            Dim Xu As Double
            Dim Yu As Double
            Dim TempString() As String
            Dim FirstSix(6) As String
            Dim netful As String = WorkingDir + "netful.arc"
            Dim sr As StreamReader = File.OpenText(netful)
            Dim I As Integer
            For I = 0 To 5
                FirstSix(I) = sr.ReadLine
            Next
            Dim Line As String = FirstSix(0)
            Line = Replace(Line, "ncols", " ") : Line = Trim(Line)
            Dim ncols As Integer = Line
            Line = FirstSix(1)
            Line = Replace(Line, "nrows", " ") : Line = Trim(Line)
            Dim nrows As Integer = Line
            Line = FirstSix(2)
            Line = Replace(Line, "xllcorner", " ") : Line = Trim(Line)
            Dim xllcorner As Double = Line
            Line = FirstSix(3)
            Line = Replace(Line, "yllcorner", " ") : Line = Trim(Line)
            Dim yllcorner As Double = Line
            Line = FirstSix(4)
            Line = Replace(Line, "cellsize", " ") : Line = Trim(Line)
            Dim cellsize As Double = Line

            Dim GRID(nrows, ncols) As String
            Dim FGRID(nrows, ncols) As String
            Dim STmp(ncols) As String
            Dim hsub As Double
            Dim vsub As Double
            Dim outpara As Double
            Dim zx As Integer
            Dim zy As Integer

            nrows = nrows - 1
            ncols = ncols - 1
            For I = 0 To nrows
                Line = sr.ReadLine
                Line = Trim(Line)
                Line = Replace(Line, "          ", " ")
                Line = Replace(Line, "         ", " ")
                Line = Replace(Line, "        ", " ")
                Line = Replace(Line, "       ", " ")
                Line = Replace(Line, "      ", " ")
                Line = Replace(Line, "     ", " ")
                Line = Replace(Line, "    ", " ")
                Line = Replace(Line, "   ", " ")
                Line = Replace(Line, "  ", " ")
                STmp = Split(Line, " ")
                For J As Integer = 0 To ncols
                    GRID(I, J) = STmp(J)
                Next
            Next
            sr.Close()

            'Find within network.txt the grid that has the line
            'loop is from left to right of the watershed
            outpara = CDbl(xllcorner)
            hsub = outpara + cellsize
            For I = 0 To ncols
                If CDbl(X) >= outpara And CDbl(X) < hsub Then
                    zx = I
                    Xu = outpara + (cellsize / 2)
                    I = ncols
                Else
                    outpara = hsub
                    hsub = outpara + cellsize
                End If
            Next
            'loop is from lower to upper of the watershed
            outpara = CDbl(yllcorner)
            vsub = outpara + cellsize
            For I = nrows To 0 Step -1
                If CDbl(Y) >= outpara And CDbl(Y) < vsub Then
                    zy = I
                    Yu = outpara + (cellsize / 2)
                    I = 0
                Else
                    outpara = vsub
                    vsub = outpara + cellsize
                End If
            Next
            Dim CellValue As Integer = 0

            ' The netful text is converted to Integer. A non-numeric cell raises an error that the
            ' Catch reports.
            CellValue = GRID(zy, zx)
            'Is the selected point on the channel?  Not all channel cells have a value of 1.  Channel cells upstream from simulated channel cell have values of 4.  These are unsimulated channels that do not drain to simulated channel grid.
            If CellValue = 1 Then
                'Is the selected point a source (need flow direction grid) or confluence?
                Dim flowvec As String = WorkingDir + "flovec.arc"

                ' flovec.arc must have the same dimensions as netful.arc. Its header is skipped,
                ' and its rows are parsed into FGRID the same way.
                sr = File.OpenText(flowvec)
                For I = 0 To 5
                    sr.ReadLine()
                Next

                For I = 0 To nrows
                    Line = sr.ReadLine
                    Line = Trim(Line)
                    Line = Replace(Line, "          ", " ")
                    Line = Replace(Line, "         ", " ")
                    Line = Replace(Line, "        ", " ")
                    Line = Replace(Line, "       ", " ")
                    Line = Replace(Line, "      ", " ")
                    Line = Replace(Line, "     ", " ")
                    Line = Replace(Line, "    ", " ")
                    Line = Replace(Line, "   ", " ")
                    Line = Replace(Line, "  ", " ")
                    TempString = Split(Line, " ")
                    For J As Integer = 0 To ncols
                        FGRID(I, J) = TempString(J)
                    Next
                Next
                sr.Close()

                'Checks the neighboring cells in netful file.  Counter for channel cells.  If = 0, it is a source; if >1, than a confluence.
                'Check topaz documentation for numbers assigned w/ each cell direction taken from
                'the flowvec file.
                Dim ChanCnt As Integer = 1
                ' A neighbour counts when it is "1" in netful and its flovec code matches its
                ' position: 9 upper left, 8 above, 7 upper right, 6 left, 4 right, 3 lower left, 2
                ' below, 1 lower right. A selected cell in row 0 or column 0 produces an index of
                ' -1, which the Catch reports.
                Dim ChanCheck As Integer = 0

                'Check 9
                If FGRID(zy - 1, zx - 1) = "9" And GRID(zy - 1, zx - 1) = "1" Then ChanCheck = ChanCheck + 1
                'Check 8
                If FGRID(zy - 1, zx) = "8" And GRID(zy - 1, zx) = "1" Then ChanCheck = ChanCheck + 1
                'Check 7
                If FGRID(zy - 1, zx + 1) = "7" And GRID(zy - 1, zx + 1) = "1" Then ChanCheck = ChanCheck + 1
                'Check 6
                If FGRID(zy, zx - 1) = "6" And GRID(zy, zx - 1) = "1" Then ChanCheck = ChanCheck + 1
                'Check 4
                If FGRID(zy, zx + 1) = "4" And GRID(zy, zx + 1) = "1" Then ChanCheck = ChanCheck + 1
                'Check 3
                If FGRID(zy + 1, zx - 1) = "3" And GRID(zy + 1, zx - 1) = "1" Then ChanCheck = ChanCheck + 1
                'Check 2
                If FGRID(zy + 1, zx) = "2" And GRID(zy + 1, zx) = "1" Then ChanCheck = ChanCheck + 1
                'Check 1
                If FGRID(zy + 1, zx + 1) = "1" And GRID(zy + 1, zx + 1) = "1" Then ChanCheck = ChanCheck + 1

                'Watershed outlet is also confluence, but should be treated as biggest cell

                If ChanCheck = 0 Then
                    ' No matching neighbour gives code 5, which CreateSubCatch refuses as a source
                    ' cell.
                    okcell = 5
                ElseIf ChanCheck > 1 Then
                    okcell = 7
                Else
                    okcell = 6
                    ' Exactly one match gives code 6. The ByRef coordinates become the cell
                    ' centre, which CreateSubCatch then writes to its point files.
                    X = CStr(Xu)
                    Y = CStr(Yu)
                End If
            Else
                okcell = 4
            End If
        Catch ex As Exception
            MsgBox("An error has occured. Error code: CheChanCellErr" + ControlChars.NewLine + ex.Message, MsgBoxStyle.OkOnly, "GWTaskManager Error")
            Exit Sub
        End Try
    End Sub

End Module
