Public Class VBFlow
    '================================================================================
    'SUB: StartConversion
    'PURPOSE: Read the TOPAZ grids of WorkingDir and write the flow subcatchments to NHillNum.SGZ
    '================================================================================
    Public Sub StartConversion(ByVal WorkingDir As String)
        '================================================================================
        'INPUT: WorkingDir = project folder ending with a backslash, holding flovec.arc (flow
        '       vectors), netful.arc (network) and subwta.arc (subcatchments)
        'OUTPUT: NHillNum.SGZ under the six header lines of subwta.arc
        '================================================================================
        Dim X As Integer
        Dim Y As Integer
        Dim SubwtaFile As IO.StreamReader = IO.File.OpenText(WorkingDir + "subwta.arc")
        Dim SixLines() As String = FirstSixLines(SubwtaFile, X, Y)
        Dim Boundary(Y, X) As Integer
        CopyGRID(Boundary, SubwtaFile, False)
        SubwtaFile.Close()
        Dim FlowVectors(Y, X) As Integer
        Dim FlowFile As IO.StreamReader = IO.File.OpenText(WorkingDir + "flovec.arc")
        CopyGRID(FlowVectors, FlowFile)
        FlowFile.Close()
        Dim Network(Y, X) As Integer
        Dim NetworkFile As IO.StreamReader = IO.File.OpenText(WorkingDir + "netful.arc")
        CopyGRID(Network, NetworkFile)
        NetworkFile.Close()

        'GRID holds the subcatchment id on channel cells and 0 elsewhere; Boundary becomes 1 inside
        Dim GRID(Y, X) As Integer
        For i = 0 To Y
            For j = 0 To X
                If Network(i, j) = 1 Then GRID(i, j) = Boundary(i, j)
                If Boundary(i, j) <> 0 Then Boundary(i, j) = 1
            Next
        Next
        CreateFlowCatchment(GRID, FlowVectors, Network, Boundary, Y, X)

        Dim OutFile As IO.StreamWriter = IO.File.CreateText(WorkingDir + "NHillNum.SGZ")
        writeGRID(GRID, SixLines, OutFile, Y, X)
        OutFile.Close()
    End Sub
    '================================================================================
    'FUNCTION: GetDecValues
    'PURPOSE: Function returns an array of Decimal values from a record or delimited
    '             text line
    '================================================================================
    Public Function GetDecValues(ByVal Line As String) As Decimal()
        '================================================================================
        'INPUT: Line = a delimited string (i.e. "Orange,Apple,Banana")
        '================================================================================
        Dim Values() As Decimal
        Dim Delim() As Char

        'Remove leading and trailing blanks
        Line = Line.Trim()

        'Replace blanks by commas, need to use 10 blank as a maximum delimiter
        'Order of operations here is important, want to knock down the longest spaces
        'first and then the short ones later
        Line = Line.Replace("          ", ",")
        Line = Line.Replace("         ", ",")
        Line = Line.Replace("        ", ",")
        Line = Line.Replace("       ", ",")
        Line = Line.Replace("      ", ",")
        Line = Line.Replace("     ", ",")
        Line = Line.Replace("    ", ",")
        Line = Line.Replace("   ", ",")
        Line = Line.Replace("  ", ",")
        ' Each run of up to 10 blanks is now one comma. For example, "1.5   2  3" becomes
        ' "1.5,2,3". A run longer than 10 blanks, or a comma already in the line, leaves two
        ' commas in a row, and the empty entry between them is dropped.
        Line = Line.Replace(" ", ",")

        'Split the new line into an array of decimal values
        ReDim Delim(0)
        Delim(0) = ","
        Dim ReadData() As String
        ReadData = Line.Split(Delim, StringSplitOptions.RemoveEmptyEntries)

        ' This sizes the array to exactly one value per field.
        ReDim Values(ReadData.GetUpperBound(0))

        'Copy string values to decimals
        For X = 0 To ReadData.GetUpperBound(0)
            ' Text is converted to Decimal with the current culture. A non-numeric entry throws; a
            ' blank line gives no entries.
            Values(X) = ReadData(X)
        Next

        'Return values and exit
        GetDecValues = Values
    End Function
    '================================================================================
    'FUNCTION: CreateNeighborhood
    'PURPOSE: Create an array for sub-catchement neighbors from GRID and FlowVectors
    '================================================================================
    Public Function CreateNeighborhood(ByVal i As Integer, ByVal j As Integer, ByRef GRID(,) As Integer, ByRef FlowVectors(,) As Integer, _
                                       ByRef Boundary(,) As Integer, ByRef Neighbors(,) As Integer) As Boolean
        '================================================================================
        'INPUT: i = row index for grid cell (Y) compairs with row 1 :::: i-1
        '       j = col index for grid cell (X) compairs with col 2 :::: j-1
        '       GRID = subcatchment grid
        '       FlowVectors = integer grid containing flow vector values 1-9
        '       Boundary = grid values within the model area (Boundary = 1, Out = 0)
        'OUTPUT: Neighbors = neighbor array containing Value for indentified subcatchment
        '================================================================================
        'Set all Neighbors to 0
        For X = 0 To 2
            ' Neighbors must be at least 3 by 3, and the centre (1,1) keeps this 0. GRID and
            ' FlowVectors are read at i±1 and j±1 without bounds checks, so (i, j) needs a
            ' neighbour on all eight sides inside the arrays.
            For Y = 0 To 2
                Neighbors(X, Y) = 0
            Next
        Next

        'Initialize Val
        Dim Val As Integer = 10

        'Start compairing flow vectors
        '1st Ring---------------------------------------------------------
        '1)To the Upper Left, Value = 9
        If (GRID(i - 1, j - 1) = 0 And FlowVectors(i - 1, j - 1) = 9 And Boundary(i - 1, j - 1) = 1) Then
            ' Callers only test whether an entry is -1, so the stored value only needs to differ
            ' from -1. A matched neighbour is one inside the model area whose GRID is 0 and whose
            ' flow code is the one listed for that side.
            Neighbors(0, 0) = Val
        Else
            Neighbors(0, 0) = -1
        End If

        '2) Directly above, Value = 8
        If (GRID(i - 1, j) = 0 And FlowVectors(i - 1, j) = 8 And Boundary(i - 1, j) = 1) Then
            Neighbors(0, 1) = Val
        Else
            Neighbors(0, 1) = -1
            Val = Val + 10
        End If

        '3)To the Upper Right, Value = 7
        If (GRID(i - 1, j + 1) = 0 And FlowVectors(i - 1, j + 1) = 7 And Boundary(i - 1, j + 1) = 1) Then
            Neighbors(0, 2) = Val
        Else
            Neighbors(0, 2) = -1
            Val = Val + 10
        End If
        '-----------------------------------------------------------------
        '2nd Ring---------------------------------------------------------
        '4) Directly Right, Value = 4
        If (GRID(i, j + 1) = 0 And FlowVectors(i, j + 1) = 4 And Boundary(i, j + 1) = 1) Then
            Neighbors(1, 2) = Val
        Else
            Neighbors(1, 2) = -1
            Val = Val + 10
        End If

        '5)To the Lower Right, Value = 1
        If (GRID(i + 1, j + 1) = 0 And FlowVectors(i + 1, j + 1) = 1 And Boundary(i + 1, j + 1) = 1) Then
            Neighbors(2, 2) = Val
        Else
            Neighbors(2, 2) = -1
            Val = Val + 10
        End If

        '6) Directly Below, Value = 2
        If (GRID(i + 1, j) = 0 And FlowVectors(i + 1, j) = 2 And Boundary(i + 1, j) = 1) Then
            Neighbors(2, 1) = Val
        Else
            Neighbors(2, 1) = -1
            Val = Val + 10
        End If

        '7)To the Lower Left, Value = 3
        If (GRID(i + 1, j - 1) = 0 And FlowVectors(i + 1, j - 1) = 3 And Boundary(i + 1, j - 1) = 1) Then
            Neighbors(2, 0) = Val
        Else
            Neighbors(2, 0) = -1
            Val = Val + 10
        End If
        '-----------------------------------------------------------------
        '3rd Ring---------------------------------------------------------
        '8) Directly Left, Value = 6
        If (GRID(i, j - 1) = 0 And FlowVectors(i, j - 1) = 6 And Boundary(i, j - 1) = 1) Then
            'Only assign if a value has been set
            If (Neighbors(0, 0) <> -1) Then
                Neighbors(1, 0) = Neighbors(0, 0)
                ' This block runs at most once. The left cell takes the upper-left value, then
                ' that value is copied clockwise through lower-left, below, lower-right, right,
                ' upper-right and above. The first neighbour still at -1 stops the copy, so only
                ' an unbroken run joined to the upper-left cell shares its value.
                Do While (True)
                    If (Neighbors(2, 0) = -1) Then Exit Do Else Neighbors(2, 0) = Neighbors(1, 0)
                    If (Neighbors(2, 1) = -1) Then Exit Do Else Neighbors(2, 1) = Neighbors(2, 0)
                    If (Neighbors(2, 2) = -1) Then Exit Do Else Neighbors(2, 2) = Neighbors(2, 1)
                    If (Neighbors(1, 2) = -1) Then Exit Do Else Neighbors(1, 2) = Neighbors(2, 2)
                    If (Neighbors(0, 2) = -1) Then Exit Do Else Neighbors(0, 2) = Neighbors(1, 2)
                    If (Neighbors(0, 1) = -1) Then Exit Do Else Neighbors(0, 1) = Neighbors(0, 2)
                    Exit Do
                Loop
            Else
                Neighbors(1, 0) = Val
            End If
        Else
            Neighbors(1, 0) = -1
        End If

    End Function
    '================================================================================
    'SUB: CopyDecGrid
    'PURPOSE: Copy a GRID INTO A GRID, VECTOR OR WHAT EVER
    '================================================================================
    Public Sub CopyDecGRID(ByRef GRID(,) As Decimal, ByRef File As IO.StreamReader, Optional ByVal Flag As Boolean = True)
        '================================================================================
        'INPUT: 'File = a SERR formated GRID file
        '       'Flag = input true or false to skip the first 6 lines of a SEER Top, BND, DIR,
        '       SY or SYF file or to simply read in the first line. True = 6 lines, false =0
        'OUTPUT: GRID = SEER Grid
        '================================================================================
        Dim Line As String       'Holds the individual line of a SEER GRID file

        'First, open the Grid and skip the header (the next 6 lines)
        '>>Top,BND or DIR (new version) File has a 6 line header
        'Optional parameter Flag =True will skill the first 6 lines
        If Flag = True Then
            ' The six header lines are discarded unread, so nothing in them is checked.
            For X = 1 To 6  'Top, BND or DIR file specific
                File.ReadLine()
            Next
        End If

        'Now populate our 2D array
        '---Next comes the array "Dimensions"
        Dim Y As Integer = 0
        ' Reading stops when Peek returns -1 at the end of the stream. Every remaining line is
        ' parsed as data; a blank trailing one gives no values.
        Do While File.Peek() <> -1
            Dim DecLine() As Decimal
            Line = File.ReadLine  'now read the first line of data
            DecLine = GetDecValues(Line)  'convert the line to array of Decimal values

            'Copy DecLine into GRID
            For X = 0 To DecLine.GetUpperBound(0)
                ' GRID must already be large enough for every data row and every value in it, or
                ' this assignment throws. A row shorter than the others leaves its later cells
                ' with whatever they held before.
                GRID(Y, X) = DecLine(X)
            Next
            Y = Y + 1
        Loop
    End Sub
    '================================================================================
    'SUB: writeGrid
    'PURPOSE: Write a GRID
    '================================================================================
    Public Sub writeGRID(ByRef GRID(,) As Integer, ByRef SixLines() As String, ByRef File As IO.StreamWriter, ByVal Y As Integer, ByVal X As Integer)
        ' SixLines must hold at least six entries, which are written verbatim as the header.
        For i = 0 To 5  'Write out a 6 line header
            Dim line As String
            line = SixLines(i)
            File.WriteLine(line)
        Next

        'Now write out the array created in FlowVector() using the array index X and Y to step thru each line
        For i = 0 To Y
            ' Y and X are inclusive upper bounds, so Y + 1 rows of X + 1 values are written.
            Dim line As String = ""
            For j = 0 To X
                ' Every value is preceded by one blank, so a row 1, 2, 3 is written as " 1 2 3".
                ' GetDecValues trims the leading blank when the file is read back.
                line = line & " " & GRID(i, j)
            Next
            'Output a single line from our array
            File.WriteLine(line)
        Next
    End Sub
    '================================================================================
    'SUB: CreateFlowCatchment
    'PURPOSE: determine and create the Flow subatchemtent grid network
    '================================================================================
    Public Sub CreateFlowCatchment(ByRef GRID(,) As Integer, ByRef FlowVectors(,) As Integer, _
                                   ByRef Network(,) As Integer, ByRef Boundary(,) As Integer, _
                                   ByVal Y As Integer, ByVal X As Integer)
        Dim HillNum As Integer              'Numerical value of current GRID cell.  Becomes the Subcathcment index for the GRID.
        Dim Done As Boolean = False         'Boolean to check when Function stops looking at cells
        Dim Neighbors(,) As Integer         'Neighbors Array to hold values from the neioghbors subroutine, this sub is inside
        ReDim Neighbors(2, 2)               'Neighbors.  Contains information about whether a cell has been previously defined.
        '================================================================================
        For i = 0 To Y     'Rows from top to bottom (x indexer)
            ' Cells are scanned top to bottom and left to right, and Y and X are inclusive upper
            ' bounds. A cell reached from an earlier outlet keeps that outlet's label, so the
            ' first outlet in scan order wins.
            For j = 0 To X   'Columns from left to right (y indexer)
                'Look for a 1 (flow network is here), only but check on cells not previously identified
                If (Network(i, j) = 1 And Boundary(i, j) = 1) Then
                    ' The label is the outlet cell's own GRID value, and every upstream cell found
                    ' from this outlet receives it.
                    HillNum = GRID(i, j)     'This will be our Subcathc in NHillNum.SGZ
                    'Now perfrom the neighborhood evauluation on the neighbors of X
                    Done = CreateNeighborhood(i, j, GRID, FlowVectors, Boundary, Neighbors)
                    'Sequential pattern of looking as GRID cells here, starting at the far upper left
                    '1st Ring-----------------------------------------------------
                    'Boundary handling...Any index that equal -1 (Out of the model area) or 0 (undefined yet)?
                    'Look to the upper left, Neighbors(0,0)
                    If (Neighbors(0, 0) <> -1) Then
                        ' The label is written before recursing. FlowPathRecurrsion only enters
                        ' cells whose GRID is still 0, so a labelled cell is never revisited. This
                        ' only holds when HillNum is not 0.
                        GRID(i - 1, j - 1) = HillNum
                        Call FlowPathRecurrsion(GRID, Boundary, FlowVectors, i - 1, j - 1, HillNum)
                    End If

                    'Look to the immediate top, Neighbors(0,1)
                    If (Neighbors(0, 1) <> -1) Then
                        GRID(i - 1, j) = HillNum
                        Call FlowPathRecurrsion(GRID, Boundary, FlowVectors, i - 1, j, HillNum)
                    End If

                    'Look to the upper right, Neighbors(0,2)
                    If (Neighbors(0, 2) <> -1) Then
                        GRID(i - 1, j + 1) = HillNum
                        Call FlowPathRecurrsion(GRID, Boundary, FlowVectors, i - 1, j + 1, HillNum)
                    End If
                    '------------------------------------------------------------

                    '2nd Ring-----------------------------------------------------
                    'Look to the immediate right, Neighbors(1,2)
                    If (Neighbors(1, 2) <> -1) Then
                        GRID(i, j + 1) = HillNum
                        Call FlowPathRecurrsion(GRID, Boundary, FlowVectors, i, j + 1, HillNum)
                    End If

                    'Look to the lower right, Neighbors(2,2)
                    If (Neighbors(2, 2) <> -1) Then
                        GRID(i + 1, j + 1) = HillNum
                        Call FlowPathRecurrsion(GRID, Boundary, FlowVectors, i + 1, j + 1, HillNum)
                    End If
                    '------------------------------------------------------------

                    '2nd Ring-----------------------------------------------------

                    'Look to the immediate bottom, Neighbors(2,1)
                    If (Neighbors(2, 1) <> -1) Then
                        GRID(i + 1, j) = HillNum
                        Call FlowPathRecurrsion(GRID, Boundary, FlowVectors, i + 1, j, HillNum)
                    End If

                    'Look to the lower left, Neighbors(2,0)
                    If (Neighbors(2, 0) <> -1) Then
                        GRID(i + 1, j - 1) = HillNum
                        Call FlowPathRecurrsion(GRID, Boundary, FlowVectors, i + 1, j - 1, HillNum)
                    End If

                    '3rd Ring------------------------------------------------------
                    'Look to the immediate left, Neighbors(1,0)
                    If (Neighbors(1, 0) <> -1) Then
                        GRID(i, j - 1) = HillNum
                        Call FlowPathRecurrsion(GRID, Boundary, FlowVectors, i, j - 1, HillNum)
                    End If
                End If
            Next
        Next
    End Sub
    '===========================================================================================
    Public Sub FlowPathRecurrsion(ByRef GRID(,) As Integer, ByRef Bound(,) As Integer, _
                                    ByRef FlowVector(,) As Integer, ByVal Y As Integer, ByVal X As Integer, ByVal HillNum As Integer)
        '===========================================================================================
        'This reicurrsive subroutine is designed to check the neioghborhood (vertically, horizontally, and diagonally)
        'In addition to HillNum, FlowVectors Array is passed to compair with the initial Boundary_Array
        'value of GRID cell Y ,X before assigning HillNum toGRID location.
        '===========================================================================================

        '1) Check to the Upper Left, FlowVector = 9------------------------------------------------
        If (GRID(Y - 1, X - 1) = 0 And Bound(Y - 1, X - 1) = 1) Then
            ' Each side is tested for the same flow code CreateNeighborhood uses for that side, so
            ' change both together. Neighbours are read without bounds checks, so no cell with
            ' Bound = 1 may sit on the outer edge of the arrays.
            If (FlowVector(Y - 1, X - 1) = 9) Then
                GRID(Y - 1, X - 1) = HillNum
                ' Recursion depth equals the length of the longest upstream chain, using one stack
                ' frame per cell on the path.
                Call FlowPathRecurrsion(GRID, Bound, FlowVector, Y - 1, X - 1, HillNum)
            End If
        Else : End If
        '2) Check directly above, FlowVector = 8----------------------------------------------------
        If (GRID(Y - 1, X) = 0 And Bound(Y - 1, X) = 1) Then
            If (FlowVector(Y - 1, X) = 8) Then
                GRID(Y - 1, X) = HillNum
                Call FlowPathRecurrsion(GRID, Bound, FlowVector, Y - 1, X, HillNum)
            End If
        Else : End If
        '3)Check to the upper right, FlowVector = 7-----------------------------------------------
        If (GRID(Y - 1, X + 1) = 0 And Bound(Y - 1, X + 1) = 1) Then
            If (FlowVector(Y - 1, X + 1) = 7) Then
                GRID(Y - 1, X + 1) = HillNum
                Call FlowPathRecurrsion(GRID, Bound, FlowVector, Y - 1, X + 1, HillNum)
            End If
        Else : End If
        '4) Check directly right, FlowVector = 4
        If (GRID(Y, X + 1) = 0 And Bound(Y, X + 1) = 1) Then
            If (FlowVector(Y, X + 1) = 4) Then
                GRID(Y, X + 1) = HillNum
                Call FlowPathRecurrsion(GRID, Bound, FlowVector, Y, X + 1, HillNum)
            End If
        Else : End If
        '5)Check to the lower right, FlowVector = 1----------------------------------------------
        If (GRID(Y + 1, X + 1) = 0 And Bound(Y + 1, X + 1) = 1) Then
            If (FlowVector(Y + 1, X + 1) = 1) Then
                GRID(Y + 1, X + 1) = HillNum
                Call FlowPathRecurrsion(GRID, Bound, FlowVector, Y + 1, X + 1, HillNum)
            End If
        Else : End If
        '6)Check directly bottom, FlowVector = 2----------------------------------------------------
        If (GRID(Y + 1, X) = 0 And Bound(Y + 1, X) = 1) Then
            If (FlowVector(Y + 1, X) = 2) Then
                GRID(Y + 1, X) = HillNum
                Call FlowPathRecurrsion(GRID, Bound, FlowVector, Y + 1, X, HillNum)
            End If
        Else : End If
        '7)Check to the lower left, FlowVector = 3----------------------------------------------
        If (GRID(Y + 1, X - 1) = 0 And Bound(Y + 1, X - 1) = 1) Then
            If (FlowVector(Y + 1, X - 1) = 3) Then
                GRID(Y + 1, X - 1) = HillNum
                Call FlowPathRecurrsion(GRID, Bound, FlowVector, Y + 1, X - 1, HillNum)
            End If
        Else : End If
        '8)Check directly left, FlowVector = 6----------------------------------------------------
        If (GRID(Y, X - 1) = 0 And Bound(Y, X - 1) = 1) Then
            If (FlowVector(Y, X - 1) = 6) Then
                GRID(Y, X - 1) = HillNum
                Call FlowPathRecurrsion(GRID, Bound, FlowVector, Y, X - 1, HillNum)
            End If
        Else : End If
    End Sub
End Class
