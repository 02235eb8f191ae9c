' Turns one element of an analysis result system into an SMath plot system. That system holds the
' diagram, a stepped fill under it, a closing outline and value labels at the ends and turning
' points. ParseMatrixData selects the element by index, reads its x, y pairs, builds the fill with
' Interpolator.LnInterpolate and chooses label points with IsVertex. IsVertex classifies the
' segments on either side of a point with PseudoSlope. MomentLabel, ShearLabel and DeflxnLabel
' each return one five-value row (x, y, text, size, color), matching the 5 columns declared for
' the label matrix.
Imports SMath.Manager
Imports SMath.Math.Numeric
Imports SMath.Math

Module PostAnalysisPlots
    ''' <summary>
    ''' Font size given to every value label.
    ''' </summary>
    Public Const TxLabelHt As Double = 8.65
    ''' <summary>
    ''' Deflection values are divided by this before they are printed. Example: 25000 is labelled
    ''' 0.25in.
    ''' </summary>
    Public Const DflxnMutiplier As Double = 100000
    ''' <summary>
    ''' Number of strips the fill is cut into, each Cutoff / FillDensity wide.
    ''' </summary>
    Public Const FillDensity As Integer = 125

    ''' <summary>
    ''' Returns sys( diagram, fill, closing outline, labels, 4, 1 ). If the input is not a system,
    ''' it returns the text Invalid Analysis Data instead.
    ''' </summary>
    Public Function ParseMatrixData(ByVal AnalysisData() As Term, ByVal DataIndex As Integer, ByRef context As Store) As String
        ParseMatrixData = ""
        Dim ParsedData As String = ModifySeparator(Computation.NumericCalculation(AnalysisData, context).obj.ToString)

        Dim DataSep As String = DataSeparator()
        If Not IsTSystem(AnalysisData, context) Then GoTo Oops
        Dim row As Integer = SRow(AnalysisData, context)
        Dim col As Integer = SCol(AnalysisData, context)
        ' Trailing characters to drop: the row and column digits, plus 3 for two separators and
        ' the closing parenthesis. Example: a 5 x 1 system ends in ,5,1) and gives 1 + 1 + 3 = 5.
        Dim length As Integer = row.ToString.Length + col.ToString.Length + 3
        ' Every element after the first is a separator followed by mat. Rewriting that pair as
        ' !mat and splitting on ! separates the elements.
        Dim Analysis As String = Mid(ParsedData, 1, ParsedData.Length - length).
                Replace("sys(", "").
                Replace(DataSep & "mat", "!mat").
                Split(New Char() {New Char() {"!"}(0)})(DataIndex) '0=pos, 2=shear, 3= moment, 4=deflection

        ToDoubleFormat(Analysis, context)

        ' The values come first, then the row and column counts. Points are x, y pairs, so x
        ' values sit at even indices and y values at odd ones. UBound - 3 is therefore the last x,
        ' which becomes Cutoff.
        Dim FullArray() As String = Analysis.Replace("mat(", "").Replace(")", "").Split(New Char() {DataSep(0)})
        Dim Cutoff As Double = Convert.ToDouble(FullArray(UBound(FullArray) - 3), System.Globalization.CultureInfo.InvariantCulture)
        Dim Plims As Double = Cutoff / FillDensity
        Dim Pinc As Double = 0
        Dim Plist As String = ""
        ' Each pass adds three points: down to the baseline at Pinc, along it to the next step,
        ' and up to the interpolated value there. Pinc is clamped so that the last strip ends
        ' exactly at Cutoff. Example: Cutoff 20 gives strips 0.16 wide, about 125 of them.
        While Pinc < Cutoff
            Dim Pt1 = Pinc.ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & "0.000"
            Dim Pt2 = Math.Min(Pinc + Plims, Cutoff).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & "0.000"
            Dim Pt3 = Math.Min(Pinc + Plims, Cutoff).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(Interpolator.LnInterpolate(context, Analysis, Math.Min(Pinc + Plims, Cutoff), 0, 3), 3).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Dim Phrase As String = Pt1 & DataSep & Pt2 & DataSep & Pt3
            If Plist = "" Then
                Plist = Phrase
            Else
                Plist = Plist & DataSep & Phrase
            End If
            Pinc = Pinc + Plims
            Pinc = Math.Min(Pinc, Cutoff)
        End While
        ' These two points close the fill at Cutoff. p3 is half the number of values, because each
        ' point adds two.
        Dim Pt4 = Cutoff.ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & "0.000"
        Dim Pt5 = Cutoff.ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(Interpolator.LnInterpolate(context, Analysis, Cutoff, 0, 3), 3).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Phrase2 As String = Pt4 & DataSep & Pt5
        Plist = Plist & DataSep & Phrase2
        Dim p3 As Integer = CInt((Plist.Split(New Char() {New Char() {DataSep}(0)})).Length / 2)
        Plist = "mat(" & Plist & DataSep & CStr(p3) & DataSep & "2)"
        Dim VertLoc1 As String = ""
        Dim VertLoc2 As String = ""
        Dim Label1 As String = ""
        Dim LastVal As Double
        ' Index of the last y value.
        Dim Span As Integer = FullArray.GetUpperBound(0) - 2
        Dim i, p As Integer
        Select Case DataIndex
            Case 2 'Shear
                p = 0
                For i = 1 To Span Step 2
                    Label1 = ""
                    ' The first two points and the last point are labelled when nonzero. An
                    ' interior point is labelled only at a turning point whose value, rounded to 2
                    ' decimals, differs from the last labelled value. Example: a flat run (2, 5)
                    ' to (4, 5) between two vertical steps is labelled once, not twice.
                    If i = 1 Or i = 3 Or i = Span Then
                        If Convert.ToDouble(FullArray(i), System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                            Label1 = ShearLabel(EDouble(FullArray(i - 1), context),
                                                EDouble(FullArray(i), context))
                            LastVal = Math.Round(EDouble(FullArray(i), context), 2)
                        End If
                    ElseIf IsVertex(FullArray, i) Then
                        Dim NewVal As Double = Math.Round(EDouble(FullArray(i), context), 2)
                        If NewVal <> 0 Then
                            If LastVal <> NewVal Then
                                Label1 = ShearLabel(EDouble(FullArray(i - 1), context),
                                                    EDouble(FullArray(i), context))
                                LastVal = NewVal
                            End If
                        End If
                    End If
                    If Label1 <> "" Then
                        p += 1
                        If VertLoc1 = "" Then
                            VertLoc1 = Label1
                        Else
                            VertLoc1 = VertLoc1 & DataSep & Label1
                        End If
                    End If
                Next
                VertLoc1 = "mat(" & VertLoc1 & DataSep & p.ToString & DataSep & "5)"
            Case 3 'Moment
                p = 0
                For i = 1 To Span Step 2
                    Label1 = ""
                    ' Ends and interior turning points are labelled only when nonzero. Unlike
                    ' shear, repeated values are not filtered.
                    If i = 1 Or i = Span Then
                        If Convert.ToDouble(FullArray(i), System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                            Label1 = MomentLabel(EDouble(FullArray(i - 1), context),
                                                 EDouble(FullArray(i), context))
                        End If
                    ElseIf Convert.ToDouble(FullArray(i), System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                        If IsVertex(FullArray, i) Then
                            Label1 = MomentLabel(EDouble(FullArray(i - 1), context),
                                                                      EDouble(FullArray(i), context))
                        End If
                    End If
                    If Label1 <> "" Then
                        p += 1
                        If VertLoc1 = "" Then
                            VertLoc1 = Label1
                        Else
                            VertLoc1 = VertLoc1 & DataSep & Label1
                        End If
                    End If
                Next
                VertLoc1 = "mat(" & VertLoc1 & DataSep & p.ToString & DataSep & "5)"
            Case 4 'Deflection
                p = 0
                ' This loop steps over x indices, so the y value is at i + 1 and the last x is at
                ' Span - 1.
                For i = 0 To Span Step 2
                    Label1 = ""
                    If i = 0 Or i = Span - 1 Then
                        If Convert.ToDouble(FullArray(i + 1), System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                            Label1 = DeflxnLabel(EDouble(FullArray(i), context),
                                                 EDouble(FullArray(i + 1), context))
                        End If
                    ElseIf Convert.ToDouble(FullArray(i + 1), System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                        ' IsVertex expects a y index, hence i + 1.
                        If IsVertex(FullArray, i + 1) Then
                            Label1 = DeflxnLabel(EDouble(FullArray(i), context),
                                                                      EDouble(FullArray(i + 1), context))
                        End If
                    End If
                    If Label1 <> "" Then
                        p += 1
                        If VertLoc1 = "" Then
                            VertLoc1 = Label1
                        Else
                            VertLoc1 = VertLoc1 & DataSep & Label1
                        End If
                    End If
                Next
                VertLoc1 = "mat(" & VertLoc1 & DataSep & p.ToString & DataSep & "5)"
        End Select

        ' Closing outline of 4 points: from the first point down to the baseline, along to Cutoff,
        ' then up to the last point.
        Dim Pt6 = FullArray(0) & DataSep & FullArray(1)
        Dim Pt7 = FullArray(0) & DataSep & "0"
        Dim Pt8 = Cutoff.ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & "0"
        Dim Pt9 = FullArray(Span - 1) & DataSep & FullArray(Span)
        Dim Phrase3 As String = Pt6 & DataSep & Pt7 & DataSep & Pt8 & DataSep & Pt9
        Phrase3 = "mat(" & Phrase3 & DataSep & CStr(4) & DataSep & "2)"
        ParseMatrixData = "sys(" & Analysis & DataSep & Plist & DataSep & Phrase3 & DataSep & VertLoc1 & DataSep &
                          CStr(4) & DataSep & "1)"
        Exit Function
Oops:
        ParseMatrixData = "Invalid Analysis Data"
    End Function
    ''' <summary>
    ''' The value, rounded to 3 decimals with k-ft, goes over a second line with the x position from
    ''' DecToImp, minus its double quotes. The label is anchored at the diagram point.
    ''' </summary>
    Public Function MomentLabel(ByVal xLoc As Double, ByVal yLoc As Double) As String
        Dim DataSep As String = DataSeparator()
        Dim Label As String = Math.Round(yLoc, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & "k-ft" &
                              vbLf &
                              "[x=" &
                              (Replace(DecToImp(xLoc, 16, 0, 0), Chr(34), "").EmulateUnicode) &
                              "]"
        Dim Size As Double = TxLabelHt
        Dim Color As String = "black"
        Dim Pt1 = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & yLoc.ToString(System.Globalization.CultureInfo.InvariantCulture)
        MomentLabel = Pt1 & DataSep & Label.SmathString & DataSep & Size.ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Color.SmathString
    End Function
    ''' <summary>
    ''' The value is printed unrounded, with a k suffix and no position line.
    ''' </summary>
    Public Function ShearLabel(ByVal xLoc As Double, ByVal yLoc As Double) As String
        Dim DataSep As String = DataSeparator()
        Dim Label As String = yLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) & "k"
        Dim Size As Double = TxLabelHt
        Dim Color As String = "black"
        Dim Pt1 = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & yLoc.ToString(System.Globalization.CultureInfo.InvariantCulture)
        ShearLabel = Pt1 & DataSep & Label.SmathString & DataSep & Size.ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Color.SmathString
    End Function
    ''' <summary>
    ''' Divides by DflxnMutiplier and rounds to 4 decimals before adding in and the x position line.
    ''' </summary>
    Public Function DeflxnLabel(ByVal xLoc As Double, ByVal yLoc As Double) As String
        Dim DataSep As String = DataSeparator()
        Dim Label As String = Math.Round(yLoc / DflxnMutiplier, 4).ToString(System.Globalization.CultureInfo.InvariantCulture) & "in" & vbLf & "[x=" &
                              (Replace(DecToImp(xLoc, 16, 0, 0), Chr(34), "").EmulateUnicode) & "]"
        Dim Size As Double = TxLabelHt
        Dim Color As String = "black"
        Dim Pt1 = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & yLoc.ToString(System.Globalization.CultureInfo.InvariantCulture)
        DeflxnLabel = Pt1 & DataSep & Label.SmathString & DataSep & Size.ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Color.SmathString
    End Function
    ''' <summary>
    ''' Index points at a y value. The segment before runs from the previous point to this one, or
    ''' from the point before that if the previous y is equal. The segment after runs forward in the
    ''' same way. xp and xc are read from y positions and yp and yc from x positions, and they reach
    ''' PseudoSlope in (x, y) order. Example: (4, 10), (6, 12), (8, 9) give +1 then -1, so the
    ''' middle point is a vertex.
    ''' </summary>
    Function IsVertex(ByVal Data() As String, ByVal Index As Integer) As Boolean
        ' A failed read, such as an index past either end, is skipped, and the variable keeps its
        ' earlier value, or 0 if it was never set.
        On Error Resume Next
        Dim xp As Double = Convert.ToDouble(Data(Index - 2), System.Globalization.CultureInfo.InvariantCulture)
        Dim yp As Double = Convert.ToDouble(Data(Index - 3), System.Globalization.CultureInfo.InvariantCulture)
        Dim xc As Double = Convert.ToDouble(Data(Index), System.Globalization.CultureInfo.InvariantCulture)
        Dim yc As Double = Convert.ToDouble(Data(Index - 1), System.Globalization.CultureInfo.InvariantCulture)
        If xp = xc Then
            xp = Convert.ToDouble(Data(Index - 4), System.Globalization.CultureInfo.InvariantCulture)
            yp = Convert.ToDouble(Data(Index - 5), System.Globalization.CultureInfo.InvariantCulture)
        End If
        Dim s1 As Integer = PseudoSlope(yp, xp, yc, xc)
        xp = Convert.ToDouble(Data(Index), System.Globalization.CultureInfo.InvariantCulture)
        yp = Convert.ToDouble(Data(Index - 1), System.Globalization.CultureInfo.InvariantCulture)
        xc = Convert.ToDouble(Data(Index + 2), System.Globalization.CultureInfo.InvariantCulture)
        yc = Convert.ToDouble(Data(Index + 1), System.Globalization.CultureInfo.InvariantCulture)
        If xc = xp Then
            xc = Convert.ToDouble(Data(Index + 4), System.Globalization.CultureInfo.InvariantCulture)
            yc = Convert.ToDouble(Data(Index + 3), System.Globalization.CultureInfo.InvariantCulture)
        End If
        Dim s2 As Integer = PseudoSlope(yp, xp, yc, xc)
        Return s1 <> s2
    End Function

    ''' <summary>
    ''' Returns 2 when both x values are equal, that is a vertical step. Otherwise it returns -1, 0
    ''' or 1 from the direction of the y change. Example: (3, 5) to (3, -2) gives 2, and (1, 5) to
    ''' (2, 3) gives -1.
    ''' </summary>
    Function PseudoSlope(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Integer
        If x1 = x2 Then
            PseudoSlope = 2
        Else
            PseudoSlope = Math.Sign(y2 - y1)
        End If
    End Function
End Module
