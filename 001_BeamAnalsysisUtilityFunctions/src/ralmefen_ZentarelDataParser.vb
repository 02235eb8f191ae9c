' Turns SMath matrix arguments into plain .NET arrays for beam analysis. Each reader evaluates its
' matrix numerically, turns the result into text with ModifySeparator, removes the "mat(" prefix
' and the last character, splits on DataSeparator, and reads the cell in row r, column i at flat
' index i + r*iCols. Each cell then goes through a unit-specific Extract function. Load readers
' return one uData or mpData per column; support readers use row 0 for the support kind and row 1
' for its location. Span and node routines add the beam ends 0 and Span, sort, and then derive
' span lengths or node lists through the shared insert, lookup and sort helpers at the end.
' Results come back through the ByRef Output array and the optional DataCount.
Imports Microsoft.VisualBasic.Interaction
Imports SMath.Manager
Imports SMath.Math
Imports System.Math
Imports SMath.Math.Numeric
Imports SMath.Math.Symbolic
Module ralmefen_ZentarelDataParser
    ''' <summary>
    ''' Joins the number and unit into the text "Num*Unit", parses it into terms and evaluates it in
    ''' context, then returns the evaluated object as a string rather than a Double.
    ''' </summary>
    Public Function ApplyUnit(ByRef context As Store, ByVal Num As Double, ByVal Unit As String) As String
        Dim Str1 As Term() = TermsConverter.ToTerms(Num & "*" & Unit)
        Return Computation.NumericCalculation(Str1, context).obj.ToString
    End Function

#Region "Load Data List"

#Region "Txt coded data input to uData() type"
    ''' <summary>
    ''' Reads a 3-row matrix, one column per segment: row 0 is a value read with ExtractIn4, and
    ''' rows 1 and 2 are the start and end positions read with ExtractFt.
    ''' </summary>
    Public Sub SplitToIDataList(ByVal EData() As Term, ByRef context As Store, ByRef Output() As uData, Optional ByRef DataCount As Integer = 0)
        Dim i, j As Integer
        Dim x As String = ""
        Dim iRows, iCols As Integer
        Dim vOutput() As uData
        iRows = MRow(EData, context)
        iCols = MCol(EData, context)
        ' The array is sized before the row check, so a matrix without exactly 3 rows still yields
        ' iCols all-zero entries, and DataCount keeps whatever value the caller passed in.
        ReDim vOutput(iCols - 1)         'locating outputs memory
        If iRows <> 3 Then
            Output = vOutput
            Exit Sub
        End If
        Dim vData As String = ModifySeparator(Computation.NumericCalculation(EData, context).obj.ToString)
        Dim v As String = DataSeparator()
        Dim vData2 As String = vData.Replace("mat(", "")
        ' Drops the last character of the text, which the flat-index reads below never use.
        vData2 = Mid(vData2, 1, Len(vData2) - 1)
        Dim vData3() As String = vData2.Split(v)
        j = 0
        For i = 0 To iCols - 1              '1D List
            ' With iCols = 4, column 1 reads flat items 1, 5 and 9, which are rows 0, 1 and 2 of
            ' that column.
            Dim sItms() As String = {vData3(i + 0 * iCols), vData3(i + 1 * iCols), vData3(i + 2 * iCols)}        'node values of 1D Matrix elements
            Dim Wa, La, Lb As Double
            Wa = ExtractIn4(TermsConverter.ToTerms(sItms(0)), context, x)
            La = ExtractFt(TermsConverter.ToTerms(sItms(1)), context, x)
            Lb = ExtractFt(TermsConverter.ToTerms(sItms(2)), context, x)
            With vOutput(j)
                .La = La
                .Lb = Lb
                .Wa = Wa
                ' Wb copies Wa, so each column describes a constant value between La and Lb, in
                ' the same shape that trapezoidal loads use.
                .Wb = Wa
            End With
            j += 1
        Next i
        Output = vOutput
        DataCount = iCols
    End Sub

    ''' <summary>
    ''' Works the same way as SplitToIDataList, except that row 0 is read with ExtractKsi.
    ''' </summary>
    Public Sub SplitToEDataList(ByVal EData() As Term, ByRef context As Store, ByRef Output() As uData, Optional ByRef DataCount As Integer = 0)
        Dim i, j As Integer
        Dim x As String = ""
        Dim iRows, iCols As Integer
        Dim vOutput() As uData
        iRows = MRow(EData, context)
        iCols = MCol(EData, context)
        ReDim vOutput(iCols - 1)         'locating outputs memory
        If iRows <> 3 Then
            Output = vOutput
            Exit Sub
        End If
        Dim vData As String = ModifySeparator(Computation.NumericCalculation(EData, context).obj.ToString)
        Dim v As String = DataSeparator()
        Dim vData2 As String = vData.Replace("mat(", "")
        vData2 = Mid(vData2, 1, Len(vData2) - 1)
        Dim vData3() As String = vData2.Split(v)
        j = 0
        For i = 0 To iCols - 1              '1D List
            Dim sItms() As String = {vData3(i + 0 * iCols), vData3(i + 1 * iCols), vData3(i + 2 * iCols)}        'node values of 1D Matrix elements
            Dim Wa, La, Lb As Double
            Wa = ExtractKsi(TermsConverter.ToTerms(sItms(0)), context, x)
            La = ExtractFt(TermsConverter.ToTerms(sItms(1)), context, x)
            Lb = ExtractFt(TermsConverter.ToTerms(sItms(2)), context, x)
            With vOutput(j)
                .La = La
                .Lb = Lb
                .Wa = Wa
                .Wb = Wa
            End With
            j += 1
        Next i
        Output = vOutput
        DataCount = iCols
    End Sub

    ''' <summary>
    ''' Appends Input2 after Input1. For example, 2 and 3 items give 5, with Input2 stored at
    ''' indices 2 to 4.
    ''' </summary>
    Public Sub MergeTDataList(ByVal Input1() As uData, ByVal Input2() As uData, ByRef Output() As uData)
        Dim i, N1, N2 As Integer
        Dim vOutput() As uData
        N1 = UBound(Input1)
        N2 = UBound(Input2)
        vOutput = Input1
        ' ReDim Preserve allocates a new array and copies into it, so the caller's Input1 array
        ' keeps its original length.
        ReDim Preserve vOutput(0 To N1 + 1 + N2 + 1 - 1)
        For i = 0 To N2
            vOutput(N1 + 1 + i) = Input2(i)
        Next i
        Output = vOutput
    End Sub

    ''' <summary>
    ''' Reads a 4-row matrix per column: start and end magnitudes (ExtractKipPerFt), then start and
    ''' end positions (ExtractFt).
    ''' </summary>
    Public Sub SplitToTDataList(ByVal tData() As Term, ByRef context As Store, ByRef Output() As uData, Optional ByRef DataCount As Integer = 0)  'input: K/ft(values); ft (positions)
        Dim i, j As Integer
        Dim x As String = ""
        Dim vOutput() As uData
        ' If the input is not a matrix, the result is one zeroed entry with DataCount 0. Callers
        ' should therefore trust DataCount rather than the array length.
        If Not IsMatrix(tData, context) Then
            ReDim vOutput(0)
            Output = vOutput
            DataCount = 0
            Exit Sub
        End If
        Dim iRows, iCols As Integer
        iRows = MRow(tData, context)
        iCols = MCol(tData, context)
        ReDim vOutput(iCols - 1)         'locating outputs memory
        ' A matrix with the wrong row count shows a message box and returns the same single zeroed
        ' entry with count 0, replacing the array sized just above.
        If iRows <> 4 Then
            MsgBox("Invalid Trapezoidal Load Input Matrix !", , "Input Error:")
            ReDim vOutput(0)
            Output = vOutput
            DataCount = 0
            Exit Sub
        End If

        Dim vData As String = ModifySeparator(Computation.NumericCalculation(tData, context).obj.ToString)
        Dim v As String = DataSeparator()
        Dim vData2 As String = vData.Replace("mat(", "")
        vData2 = Mid(vData2, 1, Len(vData2) - 1)
        Dim vData3() As String = vData2.Split(v)
        j = 0
        For i = 0 To iCols - 1              '1D List
            Dim sItms() As String = {vData3(i + 0 * iCols), vData3(i + 1 * iCols), vData3(i + 2 * iCols), vData3(i + 3 * iCols)}        'node values of 1D Matrix elements
            Dim Wa, Wb, La, Lb As Double
            Wa = ExtractKipPerFt(TermsConverter.ToTerms(sItms(0)), context, x)
            Wb = ExtractKipPerFt(TermsConverter.ToTerms(sItms(1)), context, x)
            La = ExtractFt(TermsConverter.ToTerms(sItms(2)), context, x)
            Lb = ExtractFt(TermsConverter.ToTerms(sItms(3)), context, x)
            With vOutput(j)
                .La = La
                .Lb = Lb
                .Wa = Wa
                .Wb = Wb
            End With
            j += 1
        Next i
        Output = vOutput
        DataCount = iCols
    End Sub

    ''' <summary>
    ''' Reads uniform loads: a 3-row matrix holding magnitude (ExtractKipPerFt), start and end
    ''' position. A non-matrix input returns one zeroed entry with count 0.
    ''' </summary>
    Public Sub SplitToUDataList(ByVal tData() As Term, ByRef context As Store, ByRef Output() As uData, Optional ByRef DataCount As Integer = 0)  'input: K/ft(values); ft (positions)
        Dim i, j As Integer
        Dim x As String = ""
        Dim vOutput() As uData
        If Not IsMatrix(tData, context) Then
            ReDim vOutput(0)
            Output = vOutput
            DataCount = 0
            Exit Sub
        End If
        Dim iRows, iCols As Integer
        iRows = MRow(tData, context)
        iCols = MCol(tData, context)
        ReDim vOutput(iCols - 1)         'locating outputs memory
        ' If the row count is not 3, the result is iCols zeroed entries, and DataCount keeps the
        ' caller's value.
        If iRows <> 3 Then
            Output = vOutput
            Exit Sub
        End If
        Dim vData As String = ModifySeparator(Computation.NumericCalculation(tData, context).obj.ToString)
        Dim v As String = DataSeparator()
        Dim vData2 As String = vData.Replace("mat(", "")
        vData2 = Mid(vData2, 1, Len(vData2) - 1)
        Dim vData3() As String = vData2.Split(v)
        j = 0
        For i = 0 To iCols - 1              '1D List
            Dim sItms() As String = {vData3(i + 0 * iCols), vData3(i + 1 * iCols), vData3(i + 2 * iCols)}        'node values of 1D Matrix elements
            Dim Wa, La, Lb As Double
            Wa = ExtractKipPerFt(TermsConverter.ToTerms(sItms(0)), context, x)
            La = ExtractFt(TermsConverter.ToTerms(sItms(1)), context, x)
            Lb = ExtractFt(TermsConverter.ToTerms(sItms(2)), context, x)
            With vOutput(j)
                .La = La
                .Lb = Lb
                .Wa = Wa
                .Wb = Wa
            End With
            j += 1
        Next i
        Output = vOutput
        DataCount = iCols
    End Sub

    ''' <summary>
    ''' Reads point loads, two rows per column: magnitude via ExtractKip and position via ExtractFt.
    ''' The row count is never checked, and rows past the second are ignored.
    ''' </summary>
    Public Sub SplitToPDataList(ByVal pData() As Term, ByRef context As Store, ByRef Output() As mpData, Optional ByRef DataCount As Integer = 0)  'input: Kip(values); ft (positions)
        Dim i, j As Integer
        Dim vOutput() As mpData
        If Not IsMatrix(pData, context) Then
            ReDim vOutput(0)
            Output = vOutput
            DataCount = 0
            Exit Sub
        End If
        Dim iRows, iCols As Integer
        iRows = MRow(pData, context)
        iCols = MCol(pData, context)
        ReDim vOutput(iCols - 1)         'locating outputs memory
        Dim x As String = ""
        Dim vData As String = ModifySeparator(Computation.NumericCalculation(pData, context).obj.ToString)
        Dim v As String = DataSeparator()
        Dim vData2 As String = vData.Replace("mat(", "")
        vData2 = Mid(vData2, 1, Len(vData2) - 1)
        Dim vData3() As String = vData2.Split(v)
        j = 0
        For i = 0 To iCols - 1              '1D List
            Dim sItms() As String = {vData3(i + 0 * iCols), vData3(i + 1 * iCols)}        'node values of 1D Matrix elements
            Dim Wa, La As Double
            Wa = ExtractKip(TermsConverter.ToTerms(sItms(0)), context, x)
            La = ExtractFt(TermsConverter.ToTerms(sItms(1)), context, x)
            With vOutput(j)
                .La = La
                .Wa = Wa
            End With
            j += 1
        Next i
        Output = vOutput
        DataCount = iCols
    End Sub

    ''' <summary>
    ''' Reads concentrated moments the same way, using ExtractKipFt for row 0. Again the row count
    ''' is not checked and only rows 0 and 1 are read.
    ''' </summary>
    Public Sub SplitToMDataList(ByVal mData() As Term, ByRef context As Store, ByRef Output() As mpData, Optional ByRef DataCount As Integer = 0)  'input: Kip-ft(values); ft (positions)
        Dim i, j As Integer
        Dim vOutput() As mpData
        If Not IsMatrix(mData, context) Then
            ReDim vOutput(0)
            Output = vOutput
            DataCount = 0
            Exit Sub
        End If
        Dim iRows, iCols As Integer
        iRows = MRow(mData, context)
        iCols = MCol(mData, context)
        ReDim vOutput(iCols - 1)         'locating outputs memory
        Dim x As String = ""
        Dim vData As String = ModifySeparator(Computation.NumericCalculation(mData, context).obj.ToString)
        Dim v As String = DataSeparator()
        Dim vData2 As String = vData.Replace("mat(", "")
        vData2 = Mid(vData2, 1, Len(vData2) - 1)
        Dim vData3() As String = vData2.Split(v)
        j = 0
        For i = 0 To iCols - 1              '1D List
            Dim sItms() As String = {vData3(i + 0 * iCols), vData3(i + 1 * iCols)}        'node values of 1D Matrix elements
            Dim Wa, La As Double
            Wa = ExtractKipFt(TermsConverter.ToTerms(sItms(0)), context, x)
            La = ExtractFt(TermsConverter.ToTerms(sItms(1)), context, x)
            With vOutput(j)
                .La = La
                .Wa = Wa
            End With
            j += 1
        Next i
        Output = vOutput
        DataCount = iCols
    End Sub

#End Region


#End Region

#Region "Load Spans and Node Function "
    ''' <summary>
    ''' Turns support locations (row 1 of SupportMtx) into the lengths between consecutive nodes,
    ''' after adding both beam ends.
    ''' </summary>
    Public Sub SplitToSpanList(ByVal SupportMtx() As Term, ByVal BeamSpan() As Term, ByRef context As Store, ByRef Output() As Double, Optional ByRef DataCount As Integer = 0)
        Dim iRows, iCols As Integer

        iRows = MRow(SupportMtx, context)
        iCols = MCol(SupportMtx, context)
        Dim i, j As Integer
        Dim Xloc_i As Double
        Dim vOutput(iCols - 1) As Double

        Dim x As String = ""
        ' Span is the total beam length. It is added below as the right end node.
        Dim Span As Double = ExtractFt(BeamSpan, context, x)

        Dim vData As String = ModifySeparator(Computation.NumericCalculation(SupportMtx, context).obj.ToString)
        Dim v As String = DataSeparator()
        Dim vData2 As String = vData.Replace("mat(", "")
        vData2 = Mid(vData2, 1, Len(vData2) - 1)
        Dim vData3() As String = vData2.Split(v)

        j = 0
        For i = 0 To iCols - 1
            Xloc_i = ExtractFt(TermsConverter.ToTerms(vData3(i + 1 * iCols)), context, x)
            vOutput(j) = Xloc_i
            j += 1
        Next

        ' 0 and Span are only added when no support already sits at exactly that value, so ends
        ' already listed as supports are not duplicated.
        InsertData(vOutput, 0)
        InsertData(vOutput, Span)
        SortData(vOutput)

        ' For supports at 10 and 25 with Span 40, the sorted nodes are 0, 10, 25, 40, giving span
        ' lengths 10, 15 and 15.
        Dim Output2(UBound(vOutput) - 1) As Double

        For i = 0 To UBound(vOutput) - 1
            Output2(i) = vOutput(i + 1) - vOutput(i)
        Next

        Output = Output2
        ' DataCount is the number of nodes (4 in the example above), which is one more than the
        ' number of span lengths in Output.
        DataCount = UBound(vOutput) + 1
    End Sub

    ''' <summary>
    ''' Returns only the support kinds, in ascending location order, because GetNodeData has already
    ''' sorted them. Beam ends added there appear as FreeEND.
    ''' </summary>
    Public Sub SplitToNodeTypeList(ByVal SupportMtx() As Term, ByVal BeamSpan() As Term, ByRef context As Store, ByRef Output() As PlotSupportModule.SupportType, Optional ByRef DataCount As Integer = 0)
        Dim x As String = ""
        Dim Span As Double = ExtractFt(BeamSpan, context, x)
        Dim vOutput() As NodeData = GetNodeData(SupportMtx, Span, context)
        Dim i As Integer

        ReDim Output(UBound(vOutput))
        For i = 0 To UBound(vOutput)
            Output(i) = vOutput(i).NodeType
        Next i
        DataCount = UBound(vOutput) + 1
    End Sub

    Public Sub SplitToNodeLocList(ByVal SupportMtx() As Term, ByVal BeamSpan() As Term, ByRef context As Store, ByRef Output() As Double, Optional ByRef DataCount As Integer = 0)
        Dim x As String = ""
        Dim Span As Double = ExtractFt(BeamSpan, context, x)
        Dim vOutput() As NodeData = GetNodeData(SupportMtx, Span, context)
        Dim i As Integer

        ReDim Output(UBound(vOutput))
        For i = 0 To UBound(vOutput)
            Output(i) = vOutput(i).NodeLocation
        Next i
        ' This re-sorts the locations independently of the types, so the order matches
        ' SplitToNodeTypeList only because GetNodeData already sorted them by location.
        SortData(Output)
        DataCount = UBound(Output) + 1
    End Sub

    ''' <summary>
    ''' Builds the node list from a 2-row support matrix: row 0 is the support kind as text and row
    ''' 1 its location. It then adds the beam ends and sorts by location.
    ''' </summary>
    Public Function GetNodeData(ByVal SupportMtx() As Term, ByVal Span As Double, ByRef context As Store) As NodeData()

        Dim i, j As Integer
        Dim x As String = ""

        Dim iRows, iCols As Integer
        Dim vOutput() As NodeData

        iRows = MRow(SupportMtx, context)
        iCols = MCol(SupportMtx, context)
        ReDim vOutput(iCols - 1)         'locating outputs memory

        ' Any runtime error from here on jumps to ErrExit, which raises it again for the caller.
        On Error GoTo ErrExit

        ' If the matrix does not have exactly 2 rows, the result is iCols default nodes, with no
        ' end nodes added and no sorting.
        If iRows <> 2 Then GetNodeData = vOutput : Exit Function

        Dim vData As String = ModifySeparator(Computation.NumericCalculation(SupportMtx, context).obj.ToString)
        Dim v As String = DataSeparator()
        Dim vData2 As String = vData.Replace("mat(", "")
        vData2 = Mid(vData2, 1, Len(vData2) - 1)
        Dim vData3() As String = vData2.Split(v)

        j = 0
        For i = 0 To iCols - 1              '1D List
            Dim sItms() As String = {vData3(i + 0 * iCols), vData3(i + 1 * iCols)}        'node values of 1D Matrix elements
            Dim nType As PlotSupportModule.SupportType
            Dim nLoc As Double
            ' Support text that is not recognised becomes SupportType value 0.
            nType = ExtractNodeType(TermsConverter.ToTerms(sItms(0)), context)
            nLoc = ExtractFt(TermsConverter.ToTerms(sItms(1)), context, x)
            With vOutput(j)
                .NodeType = nType
                .NodeLocation = nLoc
            End With
            j += 1
        Next

        ' The ends at 0 and Span are added as FreeEND nodes unless a support already has exactly
        ' that location, in which case that support's kind is kept.
        InsertNodeData(vOutput, 0)
        InsertNodeData(vOutput, Span)
        SortNodeData(vOutput)

        Return vOutput

ErrExit:
        Err.Raise(Err.Number, , Err.Description)
    End Function

    ''' <summary>
    ''' Appends a FreeEND node at xLoc only when no existing node has that exact Double location.
    ''' The array is replaced through ByRef.
    ''' </summary>
    Public Sub InsertNodeData(ByRef InOutData() As NodeData, ByVal xLoc As Double)
        Dim newData() As NodeData = InOutData

        If IsNodeFound(newData, xLoc) Then
        Else
            ReDim Preserve newData(UBound(newData) + 1)
            With newData(UBound(newData))
                .NodeLocation = xLoc
                .NodeType = PlotSupportModule.SupportType.FreeEND
            End With
        End If
        InOutData = newData
    End Sub

    ''' <summary>
    ''' Uses exact equality, so 10.0 and 10.0000001 count as different nodes. When there is no
    ''' match, the default return value is False.
    ''' </summary>
    Public Function IsNodeFound(ByVal dList() As NodeData, ByVal xLoc As Double) As Boolean
        For i As Integer = 0 To UBound(dList)
            If dList(i).NodeLocation = xLoc Then IsNodeFound = True : Exit For
        Next
    End Function

    ''' <summary>
    ''' Exchange sort into ascending NodeLocation: every later element smaller than position i is
    ''' swapped in. It takes O(n²) comparisons and does not keep the order of nodes with equal
    ''' locations.
    ''' </summary>
    Public Sub SortNodeData(ByRef InOutData() As NodeData)
        On Error Resume Next
        Dim i, j As Integer
        Dim arrayLow As Integer
        Dim arrayHigh As Integer
        Dim temp As NodeData

        arrayLow = LBound(InOutData)
        arrayHigh = UBound(InOutData)
        For i = arrayLow To arrayHigh
            For j = i + 1 To arrayHigh
                If InOutData(i).NodeLocation > InOutData(j).NodeLocation Then
                    temp = InOutData(i)
                    InOutData(i) = InOutData(j)
                    InOutData(j) = temp
                End If
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' The evaluated term is cleaned with UnSmathString, then trimmed and upper-cased, so "pin", "
    ''' Pinned" and "PIN" all match PIN.
    ''' </summary>
    Public Function ExtractNodeType(ByVal InputTerm() As Term, ByRef context As Store) As PlotSupportModule.SupportType
        Dim Data1 As String = UnSmathString(Computation.NumericCalculation(InputTerm, context).obj.ToString).Trim.ToUpper

        Select Case Data1
            Case "ROLLER"
                ExtractNodeType = PlotSupportModule.SupportType.ROLLER
            Case "PINNED", "PIN"
                ExtractNodeType = PlotSupportModule.SupportType.PIN
            Case "FIXED", "FIX"
                ExtractNodeType = PlotSupportModule.SupportType.FIXED
            ' Any other text, including hinge or free-end names, maps to 0, not to a named support
            ' kind.
            Case Else
                ExtractNodeType = 0
        End Select
    End Function

#End Region

#Region "Data Functions"
    ''' <summary>
    ''' Double counterpart of InsertNodeData: appends Item only if no element equals it exactly.
    ''' </summary>
    Public Sub InsertData(ByRef InOutData() As Double, ByVal Item As Double)
        Dim newData() As Double = InOutData

        If IsDDataFound(newData, Item) Then
        Else
            ReDim Preserve newData(UBound(newData) + 1)
            newData(UBound(newData)) = Item
        End If
        InOutData = newData
    End Sub

    ''' <summary>
    ''' Sorts the doubles in place into ascending order, using the same exchange sort as
    ''' SortNodeData.
    ''' </summary>
    Public Sub SortData(ByRef InOutData() As Double)
        On Error Resume Next
        Dim i, j As Integer
        Dim arrayLow As Integer
        Dim arrayHigh As Integer
        Dim temp As Double

        arrayLow = LBound(InOutData)
        arrayHigh = UBound(InOutData)
        For i = arrayLow To arrayHigh
            For j = i + 1 To arrayHigh
                If InOutData(i) > InOutData(j) Then
                    temp = InOutData(i)
                    InOutData(i) = InOutData(j)
                    InOutData(j) = temp
                End If
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Exact-equality search; the result stays False if no element matches.
    ''' </summary>
    Public Function IsDDataFound(ByVal dList() As Double, ByVal Item As Double) As Boolean
        For i As Integer = 0 To UBound(dList)
            If dList(i) = Item Then IsDDataFound = True : Exit For
        Next
    End Function
    ''' <summary>
    ''' Counts entries equal to the HINGE constant (2). For example, {1, 2, 2, 3} gives 2. The list
    ''' holds plain integers, not PlotSupportModule.SupportType values.
    ''' </summary>
    Public Function CountHinge(ByVal xNodeLst() As Integer) As Integer
        Dim i, iCount As Integer
        iCount = 0
        For i = 0 To UBound(xNodeLst)
            If xNodeLst(i) = ralmefen_ZentarelAddedDeclaration.HINGE Then iCount = iCount + 1
        Next i
        Return iCount
    End Function
#End Region
End Module
