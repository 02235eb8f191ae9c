' Merges several evaluated SMath load objects into one system string, shifting the y values of
' load-ID-1 systems against the outline of distributed loads. CombineMatrix classifies each
' argument and collects the systems with load ID 3 or 4. It then uses GetYCorrection to find one y
' shift per load matrix of each ID-1 system. ApplyCorrection applies those shifts by editing cells
' through Push_LoadArrowY and Push_LoadLabelY. All work is done on text: 'mat(' and 'sys(' are
' stripped, cells are split on the first character of DataSeparator, and the last two tokens of a
' string are its row and column counts.
Imports System.Math
Imports SMath.Math.Computation
Imports SMath.Math.Numeric
Imports SMath.Manager
Imports SMath.Math.Symbolic


#Region "Combine Matrix Module"
Module CombineMatrixModule

    ''' <summary>
    ''' NeedCorrection starts true for every argument with load ID 1. YCorrection is filled only for
    ''' systems with that ID, and only SYS entries are ever corrected.
    ''' </summary>
    Structure MatSysData
        ' holds Matrix/System data for the RalmeFen eXtended tool.
        ' The Matrix/System YCorrection sum is used to correct
        ' the load arrow for other acting loads
        Public Data As String
        Public DataType As DType
        Public YCorrection() As Double
        Public NeedCorrection As Boolean
    End Structure

    Enum DType
        NIL
        MAT
        SYS
    End Enum

    ''' <summary>
    ''' The result is 'sys(' followed by all pieces, then count and ',1)', which makes a one-column
    ''' system. The count adds each system's row count after correction plus 1 per plain matrix, so
    ''' a 3-row system and one matrix give 4. Any NIL argument makes the function return an empty
    ''' string.
    ''' </summary>
    Function CombineMatrix(ByVal root As Term, ByVal args()() As Term, ByRef context As SMath.Math.Store) As String
        Dim i, j As Integer
        Dim CellCountHz As Integer
        Dim CellCountVert As Integer
        Dim Data As String
        Dim arrowDataX(-1) As String
        Dim ArgDataString As String = ""
        Dim ExistData As String = ""
        Dim NewData As String = ""
        Dim GlobalArgsCount As Integer = root.ArgsCount
        Dim ArgObject() As MatSysData = New MatSysData(GlobalArgsCount - 1) {}
        Dim DataSep As String = DataSeparator()
        Dim AddN As String
        Dim ADataX() As String
        Dim DataCount As Integer
        Dim ArrowTailY As Double
        Dim ArrowCorrectionY() As Double

        For i = 0 To GlobalArgsCount - 1
            Dim OBJX As TNumber = NumericCalculation(args(i), context)
            ArgObject(i).Data = ModifySeparator(OBJX.obj.ToString)
            If IsMatrix(args(i), context) Then
                ArgObject(i).DataType = DType.MAT

            ElseIf IsTSystem(args(i), context) Then
                ArgObject(i).DataType = DType.SYS

            Else
                ArgObject(i).DataType = DType.NIL
            End If

            Dim Load_ID As Integer = GetLoadID(args(i), context)
            ArgObject(i).NeedCorrection = (Load_ID = 1)
            If Load_ID = 3 Or Load_ID = 4 Then
                ' load id 3 and 4 are Distributed and Uniform load. Distributed load acting on the same span must be combined
                ' as multiple distributed loads must be handled seperately by BEAM, total poential for a span. The load arrow must be
                ' relocated accordingly
                PushStringArray(arrowDataX, ModifySeparator(OBJX.obj.ToString))
            End If
        Next 'i

        For i = 0 To GlobalArgsCount - 1
            If IsTSystem(args(i), context) AndAlso (GetLoadID(args(i), context) = 1) Then
                Dim BMS As TNumber = NumericCalculation(args(i), context)
                CellCountVert = SRow(args(i), context)
                CellCountHz = SCol(args(i), context)

                ' The text ends with a separator, the row count, a separator, the column count and
                ' ')', so the digits of both counts plus 3 characters are cut. For example, 12
                ' rows and 1 column remove 2+1+3 = 6 characters.
                Dim CellCountLen As Integer = CellCountVert.ToString.Length + CellCountHz.ToString.Length + 3
                Data = ModifySeparator(BMS.obj.ToString)
                AddN = Mid(Data, 1, Data.Length - CellCountLen)
                ' Each separator before 'mat' becomes '!', so the split yields one string per
                ' member matrix.
                AddN = AddN.Replace("sys(", "").Replace(DataSep & "mat", "!mat")
                ADataX = AddN.Split("!")
                ' Only members 0 to n-3 (all but the last two) are corrected. ApplyCorrection
                ' later uses the next member for label shifts and drops the final one.
                DataCount = ADataX.GetUpperBound(0) - 2
                ReDim ArrowCorrectionY(DataCount)

                For j = 0 To DataCount
                    ' Cell (1,2) is read as the arrow tail y, whose sign chooses max or min in
                    ' GetYCorrection. Cell (1,1) is read as the x at which the outline is sampled.
                    ArrowTailY = EDouble(GetData(ADataX(j), 1, 2), context)
                    Dim xLoc As String = GetData(ADataX(j), 1, 1)
                    ArrowCorrectionY(j) = GetYCorrection(arrowDataX, EDouble(xLoc, context), context, ArrowTailY)
                Next

                ArgObject(i).YCorrection = ArrowCorrectionY
                ArgObject(i).NeedCorrection = True
            End If
        Next

        ExistData = ""
        DataCount = 0
        For i = 0 To GlobalArgsCount - 1
            If ArgObject(i).DataType = DType.SYS Then
                Data = ArgObject(i).Data

                If ArgObject(i).NeedCorrection Then
                    ApplyCorrection(Data, ArgObject(i).YCorrection, context)
                End If

                ' The counts are read after the correction, which drops one matrix from the system.
                CellCountVert = StrRow(Data)
                CellCountHz = StrCol(Data)

                Dim CellCountLen As Integer = CellCountVert.ToString.Length + CellCountHz.ToString.Length + 3
                AddN = Data.Replace("sys(", "")
                NewData = Mid(AddN, 1, Len(AddN) - CellCountLen)
                ExistData = If(ExistData = "", NewData, ExistData & DataSep & NewData)
                DataCount += StrRow(Data)

            ElseIf ArgObject(i).DataType = DType.MAT Then
                NewData = ArgObject(i).Data

                ExistData = If(ExistData = "", NewData, ExistData & DataSep & NewData)
                DataCount += 1
            Else
                Return ""
            End If
        Next

        CombineMatrix = "sys(" & ExistData & DataSep & DataCount & DataSep & "1)"
    End Function


    ''' <summary>
    ''' Every ')' and 'mat(' is removed before the split, so the second-to-last token is the
    ''' appended row count; with a comma separator, 'mat(1,2,3,4,2,2)' gives 2. On a 'sys(' string
    ''' the prefix stays only in the first token, which leaves the last two intact.
    ''' </summary>
    Function StrRow(ByVal arg As String) As Integer
        Dim DSep = DataSeparator()
        Dim s As String = arg.Replace("mat(", "").Replace(")", "")
        Dim temp As String() = s.Split(DSep(0))
        StrRow = CInt(temp(UBound(temp, 1) - 1))
    End Function

    Function StrCol(ByVal arg As String) As Integer
        Dim DSep = DataSeparator()
        Dim s As String = arg.Replace("mat(", "").Replace(")", "")
        Dim temp As String() = s.Split(DSep(0))
        StrCol = CInt(temp(UBound(temp, 1)))
    End Function

    ''' <summary>
    ''' Row-major, 1-based lookup at index (Row-1)*cols + (Col-1), so row 3, column 2 of a 2-column
    ''' matrix is index 5. Indexes past the end are clamped to the last cell.
    ''' </summary>
    Function GetData(ByVal sData As String, ByVal Row As Integer, Col As Integer) As String
        Dim DSep = DataSeparator()
        Dim DataRow As Integer = StrRow(sData)
        Dim DataCol As Integer = StrCol(sData)
        Dim CurrentIndex As Integer = Row * DataCol - DataCol + Col - 1 ' for row1, col1(0,0)
        Dim s As String = sData.Replace("mat(", "").Replace(")", "")
        Dim temp As String() = s.Split(DSep(0))
        CurrentIndex = Min(CurrentIndex, DataRow * DataCol - 1)
        GetData = temp(CurrentIndex)
    End Function


    ''' <summary>
    ''' Copies the 1-based cells Lower..Upper, in row-major order, into a two-column matrix with
    ''' half as many rows as cells, so 7..10 gives a 2x2 matrix.
    ''' </summary>
    Function LoadOutline(ByVal sData As String, ByVal Lower As Integer, ByVal Upper As Integer) As String
        Dim i As Integer
        Dim NewStr As String = ""
        Dim DSep As String = DataSeparator()
        Dim s As String = sData.Replace("mat(", "").Replace(")", "")
        Dim temp As String() = s.Split(DSep(0))

        For i = Lower To Upper
            NewStr = If(NewStr = "", temp(i - 1), NewStr & DSep & temp(i - 1))
        Next

        Dim c As Integer = (Upper - Lower + 1) / 2
        LoadOutline = "mat(" & NewStr & DSep & c & DSep & "2)"
    End Function

    ''' <summary>
    ''' For every system in SourceData, each member except the last two is cut to cells 7-10 by
    ''' LoadOutline and passed to LnInterpolate at xLoc. The largest result is kept when the tail y
    ''' is zero or positive, and the smallest when it is negative. Because yValue starts at 0, the
    ''' max case returns at least 0 and the min case at most 0, and an invalid list gives 0.
    ''' </summary>
    Function GetYCorrection(ByVal SourceData() As String, ByVal xLoc As Double, ByRef context As SMath.Math.Store, Optional ByVal ArrowTail_Y As Double = 0) As Double
        Dim i, j As Integer
        Dim AddX1 As String = ""
        Dim AddN1 As String = ""
        Dim AddN2() As String
        Dim yValue As Double
        Dim ArrowSign As Integer = Sign(ArrowTail_Y)
        Dim DataSep As String = DataSeparator()

        If IsValidSList(SourceData) Then
            For i = 0 To UBound(SourceData)
                AddX1 = SourceData(i)
                Dim CellCountVert As Integer = StrRow(AddX1)
                Dim CellCountHZ As Integer = StrCol(AddX1)
                Dim CellCountLen As Integer = CellCountVert.ToString.Length + CellCountHZ.ToString.Length + 3
                AddN2 = Mid(AddX1, 1, AddX1.Length - CellCountLen).Replace("sys(", "").Replace(DataSep & "mat", "!mat").Split("!")

                For j = 0 To UBound(AddN2) - 2
                    AddN1 = LoadOutline(AddN2(j), 7, 10)
                    yValue = If(ArrowSign = 0 Or ArrowSign = 1, Max(yValue, LnInterpolate(context, AddN1, xLoc, 0, 3)), _
                                Min(yValue, LnInterpolate(context, AddN1, xLoc, 0, 3)))
                Next
            Next
        Else
            yValue = 0
        End If
        GetYCorrection = yValue
    End Function

    ''' <summary>
    ''' Adds Y(i) to every column-2 cell of member i, and to column 2 of row i+1 in the member just
    ''' after the corrected ones. It then rebuilds the system without its last member. With 5
    ''' members and 3 values in Y, members 0-2 are shifted, member 3 gets rows 1-3 shifted, and
    ''' member 4 is dropped, leaving 4.
    ''' </summary>
    Sub ApplyCorrection(ByRef SysData As String, ByVal Y() As Double, ByRef context As SMath.Math.Store)
        Dim i As Integer
        Dim DataCount As Integer
        Dim AddX As String
        Dim AddN() As String
        Dim ExistData As String = ""
        Dim DataSep As String = DataSeparator()
        Dim CellCountVert As Integer = StrRow(SysData)
        Dim CellCountHZ As Integer = StrCol(SysData)
        Dim CellCountLen As Integer = CellCountVert.ToString.Length + CellCountHZ.ToString.Length + 3
        AddX = SysData.Replace("sys(", "")
        AddX = Mid(AddX, 1, Len(AddX) - CellCountLen)
        AddX = AddX.Replace(DataSep & "mat", "!mat")
        AddN = AddX.Split("!")
        DataCount = Y.GetUpperBound(0)

        For i = 0 To DataCount
            Push_LoadArrowY(AddN(i), Y(i), context)
            Push_LoadLabelY(AddN(DataCount + 1), Y(i), i + 1, context)
        Next

        'take only those matrices included in the system data, do not include arrow tail info 
        For i = 0 To UBound(AddN) - 1
            ExistData = If(ExistData = "", AddN(i), ExistData & DataSep & AddN(i))
        Next

        'Apply corrected data to the system
        SysData = "sys(" & ExistData & DataSep & (UBound(AddN) - 1 + 1).ToString & DataSep & "1)"
    End Sub

    ''' <summary>
    ''' Adds Y to each column-2 cell and rewrites every other cell. Quoted text is kept verbatim,
    ''' while other cells are evaluated and written with the invariant culture, so a period is the
    ''' decimal point in every locale.
    ''' </summary>
    Sub Push_LoadArrowY(ByRef MatData As String, ByVal Y As Double, ByRef context As SMath.Math.Store)
        Dim i, j As Integer
        Dim DSep = DataSeparator()
        Dim s As String = MatData.Replace("mat(", "").Replace(")", "")
        Dim temp As String() = s.Split(DSep(0))
        Dim d As Double, TmpStr As String
        Dim CellCountVert As Integer = StrRow(MatData)
        Dim CellCountHZ As Integer = StrCol(MatData)

        Dim EndOfMat As Integer = CellCountVert * CellCountHZ - 1
        Dim StartOfCol As Integer = 2
        Dim NewData As String = ""
        Dim dy As Double
        Dim dx As Double

        dy = Abs(EDouble(temp(1), context) - EDouble(temp(3), context) - Y)
        dx = Abs(EDouble(temp(3), context) - EDouble(temp(7), context))

        For i = 0 To EndOfMat
            ' j is the column-2 index of the row that contains i. For 3 columns, i = 1, 4 and 7
            ' give j equal to i, so only those cells are shifted, while i = 0 gives j = -2 and
            ' matches nothing.
            j = (i \ CellCountHZ + If(i Mod CellCountHZ = 0, 0, 1)) * CellCountHZ - CellCountHZ + StartOfCol - 1
            TmpStr = temp(i)

            If i = j Then
                d = EDouble(TmpStr, context) + Y
                NewData = If(NewData = "", d.ToString(System.Globalization.CultureInfo.InvariantCulture), NewData & DSep & d.ToString(System.Globalization.CultureInfo.InvariantCulture))
            Else
                Dim str As String
                If TmpStr.Contains("""") Then
                    str = TmpStr
                Else
                    str = EDouble(TmpStr, context).ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If
                NewData = If(NewData = "", str, NewData & DSep & str)
            End If
        Next 'i

        'rebuild mat(1,1,Y1,2,1,Y2,2,1,Y3,2,1,Y4) string
        MatData = "mat(" & NewData & DSep & CellCountVert & DSep & CellCountHZ & ")"
    End Sub

    ''' <summary>
    ''' Works like Push_LoadArrowY but shifts only one cell, column 2 of the given 1-based row. For
    ''' row 2 of a 3-column matrix, j = 2*3-3+1 = 4.
    ''' </summary>
    Sub Push_LoadLabelY(ByRef MatData As String, ByVal Y As Double, ByVal row As Integer, ByRef context As SMath.Math.Store)
        Dim i, j As Integer
        Dim DSep = DataSeparator()
        Dim s As String = MatData.Replace("mat(", "").Replace(")", "")
        Dim temp As String() = s.Split(DSep(0))
        Dim d As Double, TmpStr As String
        Dim CellCountVert As Integer = StrRow(MatData)
        Dim CellCountHZ As Integer = StrCol(MatData)

        Dim EndOfMat As Integer = CellCountVert * CellCountHZ - 1
        Dim StartOfCol As Integer = 2
        Dim NewData As String = ""

        For i = 0 To EndOfMat
            j = row * CellCountHZ - CellCountHZ + StartOfCol - 1
            TmpStr = temp(i)
            If i = j Then
                d = EDouble(TmpStr, context) + Y
                NewData = If(NewData = "", d.ToString(System.Globalization.CultureInfo.InvariantCulture), NewData & DSep & d.ToString(System.Globalization.CultureInfo.InvariantCulture))
            Else
                Dim str As String
                If TmpStr.Contains("""") Then
                    str = TmpStr
                Else
                    str = EDouble(TmpStr, context).ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If
                NewData = If(NewData = "", str, NewData & DSep & str)
            End If
        Next

        'rebuild mat(1,1,Y1,2,1,Y2,2,1,Y3,2,1,Y4) string
        MatData = "mat(" & NewData & DSep & CellCountVert & DSep & CellCountHZ & ")"
    End Sub

    ''' <summary>
    ''' Returns the first cell of the system's last member matrix as an integer, or 0 for anything
    ''' that is not a system. The trim is two characters longer than the ',rows,cols)' suffix, which
    ''' only shortens the tail of that last matrix and leaves its first token unaffected.
    ''' </summary>
    Function GetLoadID(ByVal args() As Term, ByRef context As SMath.Math.Store) As Integer
        Dim TmpStr As String = ""
        Dim CompareStr As String = ""
        Dim DSep As String = DataSeparator()
        Dim BMS As TNumber = NumericCalculation(args, context)
        CompareStr = ModifySeparator(BMS.obj.ToString)

        If IsTSystem(args, context) Then
            Dim CellCountVert As Integer = SRow(args, context)
            Dim CellCountHZ As Integer = SCol(args, context)
            Dim CellCountLen As Integer = CellCountVert.ToString.Length + CellCountHZ.ToString.Length + 5
            TmpStr = CompareStr.Replace("sys(", "")
            TmpStr = Mid(TmpStr, 1, Len(TmpStr) - CellCountLen)
            TmpStr = TmpStr.Replace(DSep & "mat", "!").Replace("mat", "")
            Dim tmp_array() As String = TmpStr.Split("!")
            TmpStr = tmp_array(UBound(tmp_array, 1))
            TmpStr = TmpStr.Replace("(", "").Replace(")", "")
            Dim sMatch() As String = TmpStr.Split(CChar(DSep))
            GetLoadID = CInt(sMatch(0))
        Else
            GetLoadID = 0 ' load id not found
        End If
    End Function


End Module
#End Region
