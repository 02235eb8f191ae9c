' Builds the SMath plot description for a beam's supports. PlotSupport evaluates the scale, beam
' thickness, label prefix and span from the worksheet, then reads the two-row support matrix
' through GetSupportData. It then draws each support with GetSupport, a reaction label with
' GetRLabel and a length label for each segment with GetDimLabel. Each piece is a string of point
' or text rows in the "mat(values, rows, cols)" form, joined with DataSeparator(), and the pieces
' are wrapped together in one "sys(...)" whose element count comes from counting "mat("
' occurrences. All coordinates are written with the invariant culture, so decimal points stay "."
' whatever the user's locale.
Imports System.Globalization
Imports SMath.Manager
Imports SMath.Math

Module PlotSupportModule
    ''' <summary>
    ''' Result holds the whole "sys(...)" string only when ValidData is True; on failure Result is
    ''' empty and ErrMsg carries the text from GetSupportData.
    ''' </summary>
    Public Structure PlotSupportResult
        Public Result As String
        Public ValidData As Boolean
        Public ErrMsg As String
    End Structure
    ''' <summary>
    ''' yLoc starts at the beam thickness, and GetSupportData gives every support a Sign of -1, so
    ''' supports and reaction labels are drawn from y = -Thick downward. The function returns early
    ''' with ValidData False, before any drawing, when the support matrix cannot be read.
    ''' </summary>
    Public Function PlotSupport(ByVal SupportData() As Term, ByVal BeamSpan() As Term, ByVal SupportPrefix() As Term, ByVal BeamThickness() As Term, ByVal PlotScale() As Term, ByRef context As Store) As PlotSupportResult
        ' convert Scale object into double
        Dim Scale As Double = Computation.NumericCalculation(PlotScale, context).obj.ToDouble
        Dim Thick As Double = Computation.NumericCalculation(BeamThickness, context).obj.ToDouble
        Dim Prefix As String = UnSmathString(Computation.NumericCalculation(SupportPrefix, context).obj.ToString)
        Dim dummy As String = ""
        ' Span is only used by GetSupport, to tell a fixed support at the right end from one at
        ' the left end or in between.
        Dim Span As Double = ExtractFt(BeamSpan, context, dummy)
        Dim Index As Integer
        Dim yLoc As Double = Thick
        Dim SD As SupportData = GetSupportData(SupportData, context)
        ' convert Input matrix into SupportData
        Dim Res As PlotSupportResult
        If SD.ValidData = False Then
            Res.Result = ""
            Res.ValidData = False
            Res.ErrMsg = SD.ErrMsg
            Return Res
        End If

        ' define output matrix
        Dim Sup As String = "" ' represent Support Matrix
        Dim xSup As String = "" ' represent x value of Support Matrix
        Dim dLab As String = "" ' represent Dimension Label Matrix
        Dim Empty As String = ""
        Dim dsp As String = DataSeparator()
        ' ------------------------------------------------------------------- 
        ' Obtain Support Matrix
        For Index = 0 To UBound(SD.SX)
            ' Testing for an empty string rather than Index = 0 keeps a leading separator out even
            ' when an earlier support produced no drawing, since GetSupport returns "" for types
            ' it does not draw.
            If Sup = "" Then
                Sup = GetSupport(Span, SD.SX(Index).X, yLoc, Scale, SD.SX(Index).ST, SD.SX(Index).Sign)
            Else
                Sup &= dsp & GetSupport(Span, SD.SX(Index).X, yLoc, Scale, SD.SX(Index).ST, SD.SX(Index).Sign)
            End If
            ' also Obtain xSup Matrix
            If xSup = "" Then
                ' Support numbers passed as Index + 1 make the reaction labels count from 1 rather
                ' than 0.
                xSup = GetRLabel(SD.SX(Index).X, yLoc, Scale, Index + 1, Prefix, SD.SX(Index).Sign)
            Else
                xSup &= dsp & GetRLabel(SD.SX(Index).X, yLoc, Scale, Index + 1, Prefix, SD.SX(Index).Sign)
            End If
        Next
        ' All reaction labels form one matrix with a row per support and five columns (x, y, text,
        ' size, colour); e.g. three supports give "mat(..., 3, 5)". The + binds before &, so the
        ' row count is computed numerically before it is appended.
        xSup = "mat(" & xSup & dsp & UBound(SD.SX) + 1 & dsp & "5)"
        ' ------------------------------------------------------------------- 
        ' Dimension Data 
        ' + a Matric
        Dim AxBeamSpan() As Double = New Double(-1) {}
        Dim CoatOption As Integer
        ' SplitToNodeLocList fills AxBeamSpan with node positions along the beam and sets
        ' CoatOption, and both drive the length labels below.
        ralmefen_ZentarelDataParser.SplitToNodeLocList(SupportData, BeamSpan, context, AxBeamSpan, CoatOption)

        Dim j As Integer

        Dim lLen As Double
        Dim lCx As Double
        ' One label per pair of neighbouring nodes, centred between them; with nodes 0, 10, 25
        ' this yields labels at x = 5 with length 10 and at x = 17.5 with length 15.
        For j = 1 To UBound(AxBeamSpan)
            lLen = AxBeamSpan(j) - AxBeamSpan(j - 1)
            lCx = (AxBeamSpan(j) + AxBeamSpan(j - 1)) / 2
            ' When CoatOption is 2 the index is 0, which makes GetDimLabel print a plain "L="
            ' without a number; otherwise the labels run L1, L2 and so on.
            Index = If(CoatOption = 2, 0, j)
            If dLab = "" Then
                ' Sign -1 places the length label at y = -Thick, the same height as the apex of
                ' each pin or roller support.
                dLab = GetDimLabel(lCx, yLoc, Scale, lLen, -1, Index)
            Else
                dLab &= dsp & GetDimLabel(lCx, yLoc, Scale, lLen, -1, Index)
            End If
        Next
        ' The row count written here is CoatOption - 1, not the number of labels the loop
        ' produced, so the matrix is only well formed when those two agree.
        dLab = "mat(" & dLab & dsp & CoatOption - 1 & dsp & "5)"
        ' + Empty Data
        Empty = "mat(0" & dsp & "0" & dsp & "0" & dsp & "0" & dsp & "2" & dsp & "2)"
        Dim Target As String = Sup & xSup & dLab

        ' Splitting on "mat(" gives one more piece than there are matrices; e.g. two drawn
        ' supports plus the label and length matrices give four "mat(" and a length of 5. Counting
        ' the text rather than the supports also covers the fixed-support error case in
        ' GetSupport, which emits two matrices for one support.
        Dim ColumnSize As Integer = Target.Split(New String() {"mat("}, StringSplitOptions.None).Length
        '  ------------------------------------------------------------------
        ' Preparation for Display  put together all the sup pieces together
        Res.Result = "sys(" & Sup & dsp & xSup & dsp & dLab & dsp & Empty & dsp & ColumnSize - 1 + 1 & dsp & "1)"
        Res.ErrMsg = ""
        Res.ValidData = True

        Return Res

    End Function

    '(2) Support
    Public Function GetSupport(ByVal Span As Double, ByVal xLoc As Double, ByVal yLoc As Double, ByVal Scale As Double, ByVal xSType As SupportType, Optional ByVal Sign As Integer = 1) As String
        ' define variables to be use
        Dim Alpha As Double = Scale
        Dim Sup As String = ""
        Dim SupDwg As String = ""
        Dim ErrContent As String = ""
        Dim SupTypeOption As SupportType = xSType
        Dim dsp As String = DataSeparator()
        Select Case SupTypeOption
            ' Roller, pin and hinge share one drawing: a triangle whose apex touches the beam,
            ' with a row of short hatch strokes along its base. PIN and PINNED are the same enum
            ' value, so PINNED also lands here.
            Case SupportType.PIN, SupportType.HINGE, SupportType.ROLLER
                Dim XOffset As Double
                Dim YOffset As Double

                XOffset = Alpha / 2
                YOffset = Alpha / 2


                Dim YEnd = yLoc * Sign
                ' With Sign -1, thickness 1 and Scale 2, the apex sits at y = -1 and the base at y
                ' = -3. The base runs from x - 2 to x + 2 because the two offsets together equal
                ' Scale.
                Dim YMin = (yLoc + Scale) * Sign


                Dim arrowlen As Double = Scale / 4 * Sign
                Dim arroww As Double = Scale / 4

                ' Difine Overall Border for 3 times

                Dim SupBdyL1 As String = (xLoc - XOffset - YOffset).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                Dim SupBdyL2 As String = (xLoc - YOffset).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                Dim BdyVert As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & YEnd.ToString(CultureInfo.InvariantCulture)
                Dim SupBdyR1 As String = (xLoc + YOffset).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                Dim SupBdyR2 As String = (xLoc + XOffset + YOffset).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                Dim SupBdyHoriz As String = SupBdyL2
                ' Define Arrow End One
                Dim l1 As String = (xLoc - 4 * arroww).ToString(CultureInfo.InvariantCulture) & dsp & (YMin + arrowlen).ToString(CultureInfo.InvariantCulture)
                Dim l11 As String = (xLoc - 3 * arroww).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                ' Define Arrow End Two
                Dim l2 As String = (xLoc - 3 * arroww).ToString(CultureInfo.InvariantCulture) & dsp & (YMin + arrowlen).ToString(CultureInfo.InvariantCulture)
                Dim l21 As String = (xLoc - 2 * arroww).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                ' Define Arrow End Three
                Dim l3 As String = (xLoc - 2 * arroww).ToString(CultureInfo.InvariantCulture) & dsp & (YMin + arrowlen).ToString(CultureInfo.InvariantCulture)
                Dim l31 As String = (xLoc - arroww).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                Dim l4 As String = (xLoc - arroww).ToString(CultureInfo.InvariantCulture) & dsp & (YMin + arrowlen).ToString(CultureInfo.InvariantCulture)
                Dim l41 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                Dim cEnd = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (YMin + arrowlen).ToString(CultureInfo.InvariantCulture)
                Dim cMid = (xLoc + arroww).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                Dim r0 As String = (xLoc + arroww).ToString(CultureInfo.InvariantCulture) & dsp & (YMin + arrowlen).ToString(CultureInfo.InvariantCulture)
                Dim r11 As String = (xLoc + 2 * arroww).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                Dim r1 As String = (xLoc + 2 * arroww).ToString(CultureInfo.InvariantCulture) & dsp & (YMin + arrowlen).ToString(CultureInfo.InvariantCulture)
                Dim r21 As String = (xLoc + 3 * arroww).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)
                Dim r2 As String = (xLoc + 3 * arroww).ToString(CultureInfo.InvariantCulture) & dsp & (YMin + arrowlen).ToString(CultureInfo.InvariantCulture)
                Dim r3 As String = (xLoc + 4 * arroww).ToString(CultureInfo.InvariantCulture) & dsp & YMin.ToString(CultureInfo.InvariantCulture)

                SupDwg = l11 & dsp & l1 & dsp & l11 & dsp & l21 & dsp & l2 & dsp & l21 & dsp & l31 & dsp & l3 _
                                    & dsp & l31 & dsp & l41 & dsp & l4 & dsp & l41 & dsp & cMid & dsp & cEnd _
                                    & dsp & cMid & dsp & r11 & dsp & r0 & dsp & r11 & dsp & r21 & dsp & r1 _
                                    & dsp & r21 & dsp & r3 & dsp & r2
                ' 29 rows = 6 border points + 23 hatch points; adding or removing a point means
                ' changing this count.
                Sup = "mat(" & SupBdyL1 & dsp & SupBdyL2 & dsp & BdyVert & dsp & SupBdyR1 & dsp & SupBdyR2 _
                  & dsp & SupBdyHoriz & dsp & SupDwg & dsp & "29" & dsp & "2)"
            Case SupportType.FIXED
                'Fixed Support
                Dim yMin As Double = 4 / 4 * Scale
                ' Scord is one eighth of the wall height 2*Scale + yLoc, so eight steps of Scord
                ' from yMin end exactly at -(yLoc + Scale); e.g. Scale 2 and yLoc 1 give Scord
                ' 0.625 and a last stroke at y = -3.
                Dim Scord As Double = (2 * yMin + yLoc) / 8 'SupportCoord

                ' Difine Overall Border Top First
                Dim BdyHoriz As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & ((yLoc + Scale) * -1).ToString(CultureInfo.InvariantCulture)
                Dim BdyVert As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & Scale.ToString(CultureInfo.InvariantCulture)

                ' Define Overall Top Support, 8 times for each support
                If xLoc = 0 Then
                    Dim SupL1 As String = (xLoc - Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupBdy As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL2 As String = (xLoc - Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 2 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL3 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 2 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL4 As String = (xLoc - Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 3 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL5 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 3 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL6 As String = (xLoc - Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 4 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL7 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 4 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL8 As String = (xLoc - Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 5 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL9 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 5 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL10 As String = (xLoc - Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 6 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL11 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 6 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL12 As String = (xLoc - Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 7 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL13 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 7 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL14 As String = (xLoc - Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 8 * Scord).ToString(CultureInfo.InvariantCulture)

                    SupDwg = SupL1 & dsp & BdyVert & dsp & SupBdy & dsp & SupL2 & dsp & SupBdy & dsp _
                        & SupL3 & dsp & SupL4 & dsp & SupL3 & dsp & SupL5 & dsp & SupL6 & dsp & SupL5 & dsp & SupL7 _
                        & dsp & SupL8 & dsp & SupL7 & dsp & SupL9 & dsp & SupL10 & dsp & SupL9 & dsp & SupL11 _
                        & dsp & SupL12 & dsp & SupL11 & dsp & SupL13 & dsp & SupL14

                    ' 24 rows = BdyHoriz and BdyVert plus the 22 points in SupDwg.
                    Sup = "mat(" & BdyHoriz & dsp & BdyVert & dsp & SupDwg & dsp & "24" & dsp & "2)"
                ElseIf xLoc = Span Then
                    Dim SupBdy As String = (xLoc + Scord).ToString(CultureInfo.InvariantCulture) & dsp & yMin.ToString(CultureInfo.InvariantCulture)

                    Dim SupL2 As String = (xLoc + Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL3 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL4 As String = (xLoc + Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 2 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL5 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 2 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL6 As String = (xLoc + Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 3 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL7 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 3 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL8 As String = (xLoc + Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 4 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL9 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 4 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL10 As String = (xLoc + Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 5 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL11 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 5 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL12 As String = (xLoc + Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 6 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL13 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 6 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL14 As String = (xLoc + Scord).ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 7 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL15 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 7 * Scord).ToString(CultureInfo.InvariantCulture)
                    Dim SupL16 As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yMin - 8 * Scord).ToString(CultureInfo.InvariantCulture)

                    SupDwg = SupL3 & dsp & SupBdy & dsp & SupL3 & dsp & SupL5 & dsp & SupL2 & dsp & SupL5 _
                        & dsp & SupL7 & dsp & SupL4 & dsp & SupL7 & dsp & SupL9 & dsp & SupL6 & dsp & SupL9 _
                        & dsp & SupL11 & dsp & SupL8 & dsp & SupL11 & dsp & SupL13 & dsp & SupL10 & dsp & SupL13 _
                        & dsp & SupL15 & dsp & SupL12 & dsp & SupL15 & dsp & SupL16 & dsp & SupL14

                    ' 25 rows = the 2 wall points plus the 23 points in SupDwg.
                    Sup = "mat(" & BdyHoriz & dsp & BdyVert & dsp & SupDwg & dsp & "25" & dsp & "2)"
                Else
                    ' A fixed support inside the span is drawn as a blue "x" on the beam with a
                    ' red message below it, using the same five-column text row layout as the
                    ' labels.
                    Dim BsePoint As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & (yLoc / 2 * -1).ToString(CultureInfo.InvariantCulture)
                    Dim DwgPoint As String = xLoc.ToString(CultureInfo.InvariantCulture) & dsp & ((yLoc + Scale / 4) * -1).ToString(CultureInfo.InvariantCulture)

                    Dim Msg1 As String = BsePoint & dsp & SMathString("x") & dsp & 20.ToString & dsp & SMathString("blue")
                    Dim Msg2 As String = DwgPoint & dsp & SMathString(ChrW(171) & "--" & "Invalid Support") _
                    & dsp & 10.ToString & dsp & SMathString("red")

                    ErrContent = "mat(" & Msg1 & dsp & Msg2 & dsp & "2" & dsp & "5)"
                    ' This branch returns two matrices joined by the separator, a 2-point wall and
                    ' the 2-row text matrix, which is why PlotSupport counts "mat(" occurrences
                    ' instead of supports.
                    Sup = "mat(" & BdyHoriz & dsp & BdyVert & dsp & "2" & dsp & "2)" & dsp & ErrContent

                End If
        End Select
        Return Sup

    End Function
    '(3) DimensionLabel
    Public Function GetDimLabel(ByVal xLoc As Double, ByVal yLoc As Double, ByVal Scale As Double, ByVal xLn As Double, Optional ByVal Sign As Integer = 1, Optional ByVal Index As Integer = 0) As String
        Dim dsp As String = DataSeparator()
        Dim Idx As String
        If Index = 0 Then
            Idx = ""
        Else
            Idx = Index.ToString
        End If
        ' The length goes through ImperialFunctions.DecToImp with 16 as its second argument. Its
        ' double-quote characters are then removed and EmulateUnicode is applied before the result
        ' is wrapped in brackets.
        Dim Show As String = "(" & "L" & Idx & "=" & ImperialFunctions.EmulateUnicode(Replace(ImperialFunctions.DecToImp(xLn, 16, 0, 0), Chr(34), "")) & ")"
        'determine text size
        Dim TSize As Single = 8.5
        'determine color
        Dim CodeColor As String = "blue"
        'determine location
        Dim yLen As Double = yLoc * Sign

        'Finally, output String
        Return xLoc.ToString(CultureInfo.InvariantCulture) & dsp & yLen.ToString(CultureInfo.InvariantCulture) & dsp _
            & SMathString(Show) & dsp & TSize.ToString(CultureInfo.InvariantCulture) & dsp & SMathString(CodeColor)
    End Function
    '(4) PlotRLabel
    Public Function GetRLabel(ByVal xLoc As Double, ByVal yLoc As Double, ByVal Scale As Double, ByVal Index As Integer, ByVal Prefix As String, Optional ByVal Sign As Integer = 1) As String
        Dim dsp As String = DataSeparator()
        Dim Show As String = Prefix & Index
        Dim TSize As Integer = 10
        Dim CodeColor As String = "blue"

        ' The label sits a quarter of Scale beyond the support base at (yLoc + Scale) * Sign; e.g.
        ' yLoc 1, Scale 2 and Sign -1 put the base at -3 and the label at -3.5.
        Dim yLen As Double = yLoc * Sign + Scale * 1.25 * Sign

        Return xLoc.ToString(CultureInfo.InvariantCulture) & dsp & yLen.ToString(CultureInfo.InvariantCulture) & dsp _
            & SMathString(Show) & dsp & TSize.ToString & dsp & SMathString(CodeColor)
    End Function

    ''' <summary>
    ''' Result of reading the support matrix. When ValidData is False, SX may be only partly filled,
    ''' holding the columns read before the failure.
    ''' </summary>
    Public Structure SupportData
        Public SX() As SupportLocation
        Public ErrMsg As String
        Public ValidData As Boolean
    End Structure
    ''' <summary>
    ''' One support: its type, its distance from the start as ExtractFt returns it, and the
    ''' multiplier applied to its y coordinates.
    ''' </summary>
    Public Structure SupportLocation
        Public ST As SupportType
        Public X As Double
        Public Sign As Integer
    End Structure
    ''' <summary>
    ''' PIN and PINNED share value 1, so either name matches the other in Select Case. ROLLER is 10,
    ''' and value 0 has no name; ExtractSupportType returns 0 for unknown text.
    ''' </summary>
    Public Enum SupportType
        ROLLER = 10
        PIN = 1
        PINNED = 1
        HINGE = 2
        FIXED = 3
        FreeEND = 4
    End Enum
    ''' <summary>
    ''' Reads a 2-row matrix whose first row holds type names and whose second row holds distances,
    ''' one support per column. It stops at the first column whose type or distance cannot be read
    ''' and combines both messages when both fail.
    ''' </summary>
    Public Function GetSupportData(ByVal arg As Term(), ByRef context As Store) As SupportData
        ' ----------------------------------------------------------------------------
        ' purpose: convert input Data into Support Location Array
        ' Method : Dimension the Local Array according to input argument size
        '          Pick out info of Support-type
        '          Rmove irrelevant data, extract distance from base point and save to Local Array
        '          remove Support-type/Location then orgnaized to Local Array
        '   Modification: requires MCol()
        ' Date:    2007/7/24
        Dim k As Integer
        Dim Index As Integer '2008.7.27
        Dim msg As String = ""
        Dim msgId As String = ""
        ' The matrix size is read first so that AxNewArray gets one slot per column.
        Dim Row As Integer = MRow(arg, context)
        Dim Col As Integer = MCol(arg, context)
        Dim AxNewArray(Col - 1) As SupportLocation

        Dim DataSep As String
        Dim Data As String

        ' Any runtime error in the parsing below, such as an index past the end of DataB, jumps to
        ' err001 and is returned as an invalid result rather than thrown.
        On Error GoTo err001

        If Row = 2 Then
            Data = ModifySeparator(Computation.NumericCalculation(arg, context).obj.ToString)
            DataSep = DataSeparator()

            ' Removing "mat(" and the final character leaves the values followed by the row and
            ' column counts. The loop takes the first Col values as types and the next Col values
            ' as distances, so DataB(k) and DataB(k + Col) are the two rows of column k.
            Dim DataA As String = Data.Replace("mat(", "")
            DataA = Mid(DataA, 1, Len(DataA) - 1)
            ' Only the first character of the separator is used for splitting.
            Dim DataB() As String = DataA.Split(DataSep(0))


            Index = 0
            For k = 0 To Col - 1
                Dim n As Integer = ExtractSupportType(TermsConverter.ToTerms(DataB(k)), context, msg)
                Dim Loc As Double = ExtractFt(TermsConverter.ToTerms(DataB(k + Col)), context, msgId)
                With AxNewArray(Index)
                    .X = Loc
                    .ST = CType(n, SupportType)
                    ' Math.Sign(-1) is always -1, so every support is drawn below the beam line.
                    .Sign = Math.Sign(-1)
                End With

                Index += 1
                ' msg and msgId are filled by reference by the two extract calls. Either one being
                ' non-empty ends the loop, and the returned SX holds the columns read so far,
                ' including the failing one.
                If msg <> "" Or msgId <> "" Then
                    GetSupportData.SX = AxNewArray
                    If msg <> "" And msgId <> "" Then
                        GetSupportData.ErrMsg = " │" & msg & "! │" & msgId & "!"
                    ElseIf msg <> "" Then
                        GetSupportData.ErrMsg = " │" & msg & "!"
                    Else
                        GetSupportData.ErrMsg = " │" & msgId & "!"
                    End If
                    GetSupportData.ValidData = False
                    Exit Function
                End If

            Next

            GetSupportData.SX = AxNewArray
            GetSupportData.ErrMsg = ""
            GetSupportData.ValidData = True

        Else
            GetSupportData.SX = AxNewArray
            ' A matrix with other than two rows gets the layout help text as its message.
            GetSupportData.ErrMsg = SupportMatrixFormat()
            GetSupportData.ValidData = False

        End If


        Exit Function

' Reached through On Error GoTo; SX still returns whatever columns were stored before the error.
err001:
        ' Error 5 gets its own message. Any other runtime error reports its own text.
        If Err.Number = 5 Then
            GetSupportData.SX = AxNewArray
            GetSupportData.ErrMsg = " │Support Data Matrix:  Invalid input detected!"
            GetSupportData.ValidData = False
        Else
            GetSupportData.SX = AxNewArray
            GetSupportData.ErrMsg = " │Support Data Matrix:  " & Err.Description
            GetSupportData.ValidData = False
        End If

    End Function
    ''' <summary>
    ''' Matches the trimmed, upper-cased text, so " pin " and "Pinned" both give PIN. Anything else
    ''' sets msg and returns 0, which GetSupportData treats as a failure.
    ''' </summary>
    Public Function ExtractSupportType(ByVal InputTerm() As Term, ByRef context As Store, ByRef msg As String) As SupportType
        Dim AxOption() As String = New String(3) {}
        AxOption(0) = "1.)  Roller" & "          =  for Roller Support"
        AxOption(1) = "2.)  Pin or Pinned" & "   =  for Pin Support"
        AxOption(2) = "3.)  Fixed" & "           =  for Fixed End of Beam"

        Dim st As String = UnSmathString(Computation.NumericCalculation(InputTerm, context).obj.ToString)
        Select Case st.Trim.ToUpper
            Case "ROLLER"
                Return SupportType.ROLLER
            Case "PINNED", "PIN"
                Return SupportType.PIN
            Case "FIXED", "FIX"
                Return SupportType.FIXED
            Case "HELP"
                ' HELP shows the choices in a message box but is still reported as an invalid
                ' type, so nothing is drawn until a real type is entered.
                Dim ms As String = "Please Choose from the following Support Types:" & ChrW(10) & ChrW(10) _
                & AxOption(0) & ChrW(10) & AxOption(1) & ChrW(10) & AxOption(2) & ChrW(10) & AxOption(3)
                MsgBox(ms, MsgBoxStyle.Information, "Warning:")
                msg = "Invalid Suppport Type"
                Return CType(0, SupportType)
            Case Else
                msg = "Invalid Suppport Type"
                Return CType(0, SupportType)
        End Select

    End Function
    ''' <summary>
    ''' Builds the help text shown when the support matrix does not have two rows: a sentence
    ''' followed by a bracketed four-line sketch of the expected layout, joined with line feeds.
    ''' </summary>
    Public Function SupportMatrixFormat() As String
        Dim line(3) As String
        Dim Content As String = ""
        line(0) = " ┌                                        ┐"
        line(1) = " │ Typ1 Typ2 Typ3 Typ4 Typ5 Typ6 ... Typn │"
        line(2) = " │ x1   x2   x3   x4   x5   x6   ... xn   │"
        line(3) = " └                                        ┘"
        Dim Index As Integer
        For Index = 0 To UBound(line)
            ' The empty-string test keeps a line feed from coming before the first line.
            If Content = "" Then
                Content = line(Index)
            Else
                Content = Content & ChrW(10) & line(Index)
            End If
        Next
        Return " Support Location matrix shall consist of 2 rows" & ChrW(10) & " and shall be arranged as shown: " & ChrW(10) & Content
    End Function
End Module
