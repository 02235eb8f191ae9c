' Turns a four-row load matrix into an SMath plot system that draws each load segment as an
' outlined band filled with arrows and tagged with two labels. PlotTLoad has GetTLoadData read and
' check the matrix. For each column it then gets a closed outline from GetTOutline, a row of
' arrows from GetTArrow and end labels from GetTLabel. It counts the points so that each composed
' mat( ) carries its row and column totals. Coordinates are written with the invariant culture, so
' decimals always use a period. Failures come back as ValidData False with an ErrMsg rather than
' as a thrown error.
Imports SMath.Manager
Imports SMath.Math.Numeric
Imports SMath.Math

Module PlotTLoadModule

    ''' <summary>
    ''' Result is sys( n segment matrices, one label matrix, one fixed 2 x 2 matrix, n + 2, 1 ).
    ''' Each band sits on a baseline at yLoc 0, above it for a positive intensity and below it for a
    ''' negative one. Its drawn height depends on PlotScale, not on the intensity's size.
    ''' </summary>
    Public Function PlotTLoad(ByVal LoadData() As Term, ByVal LoadPrefix() As Term, ByVal PlotScale() As Term, ByRef context As Store) As PlotTLoadResult
        Dim Scale As Double = Computation.NumericCalculation(PlotScale, context).obj.ToDouble
        Dim LoadName As String = UnSmathString(Computation.NumericCalculation(LoadPrefix, context).obj.ToString)
        ' Stripped so that the label prefix cannot carry any of these characters into the composed
        ' expression text.
        LoadName = LoadName.Replace(",", "").Replace(".", "").Replace(";", "")
        Dim yLoc As Double = 0
        Dim QXDatum As TLoadData = GetTLoadData(LoadData, context)
        ' On invalid data, Result is empty and the message from GetTLoadData is passed on
        ' unchanged.
        If QXDatum.ValidData = False Then
            PlotTLoad.Result = ""
            PlotTLoad.ValidData = False
            PlotTLoad.ErrMsg = QXDatum.ErrMsg
            Exit Function
        End If

        Dim Phrase As String = ""
        Dim tOutlinePhrase As String = ""
        Dim tOutlineSetPhrase As String = ""
        Dim tLabelPhrase As String = ""
        Dim tArrowPhrase As String = ""
        Dim LRE As Integer
        Dim DataSep As String = DataSeparator()
        For i As Integer = 0 To UBound(QXDatum.QX)
            ' LRE compares the intensities' sizes: 0 when the start is greater, 2 when the end is
            ' greater, 1 when they are equal. It only picks which end is drawn 1.5 times taller in
            ' the outline and the arrow taper, so the drawn heights never follow the actual ratio
            ' of the two values.
            If Math.Abs(QXDatum.QX(i).Qstr) > Math.Abs(QXDatum.QX(i).Qend) Then
                LRE = 0
            ElseIf Math.Abs(QXDatum.QX(i).Qstr) < Math.Abs(QXDatum.QX(i).Qend) Then
                LRE = 2
            Else
                LRE = 1
            End If
            ' Nine points: eight around the band plus a repeat of the first to close it, counted
            ' further down as 5 + 4.
            tOutlinePhrase = GetTOutline(QXDatum.QX(i).Xstr, QXDatum.QX(i).Xend,
                                             yLoc, Scale,
                                             QXDatum.QX(i).sSign, QXDatum.QX(i).eSign, LRE)
            Dim tOutlineSeriesPhrase As String = ""
            Dim Interval As Double = (QXDatum.QX(i).Xend - QXDatum.QX(i).Xstr)
            ' Arrows are spaced about a third of Scale apart. Marks is the number of gaps, so
            ' Marks + 1 arrows are drawn, including both ends. Example: Interval 10 with Scale 1
            ' gives Int(30.03) = 30 gaps of 0.333 and 31 arrows; a shorter interval still gets one gap.
            Dim Marks As Integer = Math.Max(1, CInt(Int(Interval / (0.333 * Scale))))
            ' IntervalX is the real spacing, which differs from 0.333 * Scale because Marks is
            ' truncated. A zero or reversed interval gives Marks 1.
            Dim IntervalX = Interval / Marks
            For j As Integer = 0 To Marks
                ' Shaft height tapers to match the outline: LRE 0 goes from 1.5 * Scale at j = 0
                ' down to Scale at j = Marks, LRE 2 is the reverse and LRE 1 stays at Scale. Head
                ' size stays tied to Scale through the last argument, and every arrow takes the
                ' start sign. Example: with Marks 30 and j 15, both tapered cases give 1.25 *
                ' Scale.
                Select Case LRE
                    Case 0
                        tArrowPhrase = GetTArrow(QXDatum.QX(i).Xstr + IntervalX * j, yLoc,
                                                 Scale * (1 + 0.5 * (Interval - IntervalX * j) / Interval),
                                                 QXDatum.QX(i).sSign, Scale)
                    Case 1
                        tArrowPhrase = GetTArrow(QXDatum.QX(i).Xstr + IntervalX * j, yLoc, Scale,
                                                 QXDatum.QX(i).sSign, Scale)
                    Case 2
                        tArrowPhrase = GetTArrow(QXDatum.QX(i).Xstr + IntervalX * j, yLoc,
                                                 Scale * (1 + (IntervalX * j) / Interval * 0.5),
                                                 QXDatum.QX(i).sSign, Scale)
                End Select
                If tOutlineSeriesPhrase = "" Then
                    tOutlineSeriesPhrase = tArrowPhrase
                Else
                    tOutlineSeriesPhrase = tOutlineSeriesPhrase & DataSep & tArrowPhrase
                End If
            Next
            ' Arrow points carry no mat( ) wrapper, so they become further rows of the segment
            ' matrix: 9 outline points plus 7 per arrow. Example: Marks 30 gives 31 * 7 + 9 = 226
            ' rows. Changing the point count in GetTOutline or GetTArrow means changing this
            ' formula.
            tOutlineSeriesPhrase = "mat(" & tOutlinePhrase & DataSep & tOutlineSeriesPhrase & DataSep & ((Marks + 1) * 7 + 5 + 4).ToString & DataSep & "2)"
            If tOutlineSetPhrase = "" Then
                tOutlineSetPhrase = tOutlineSeriesPhrase
            Else
                tOutlineSetPhrase = tOutlineSetPhrase & DataSep & tOutlineSeriesPhrase
            End If
            ' Scale is passed as the label height, and the segment number is 1-based. Example:
            ' prefix W on the second column gives Wa2 and Wb2.
            tArrowPhrase = GetTLabel(QXDatum.QX(i).Xstr, QXDatum.QX(i).Xend, Scale, Scale, i + 1, LoadName,
                                     QXDatum.QX(i).sSign, QXDatum.QX(i).eSign)
            If tLabelPhrase = "" Then
                tLabelPhrase = tArrowPhrase
            Else
                tLabelPhrase = tLabelPhrase & DataSep & tArrowPhrase
            End If
        Next
        ' Each GetTLabel call adds two rows of five values, so the matrix has twice as many rows
        ' as there are segments, and 5 columns.
        tLabelPhrase = "mat(" & tLabelPhrase & DataSep & ((UBound(QXDatum.QX) + 1) * 2).ToString & DataSep & "5)"
        Phrase = "mat(4" & DataSep & "4" & DataSep & "4" & DataSep & "4" & DataSep & "2" & DataSep & "2)"
        ' Splitting on "mat(" gives one more piece than there are matrices. Counting Phrase, that
        ' equals the number of system elements. Example: 3 segments give 4 matrices, 5 pieces and
        ' a 5 x 1 system.
        Dim aL As Integer = (tOutlineSetPhrase & tLabelPhrase).Split(New String() {"mat("}, StringSplitOptions.None).Length

        PlotTLoad.Result = "sys(" & tOutlineSetPhrase & DataSep & tLabelPhrase & DataSep & Phrase & DataSep & (aL - 1 + 1).ToString & DataSep & "1)"
        PlotTLoad.ErrMsg = ""
        PlotTLoad.ValidData = True
    End Function
    ''' <summary>
    ''' Nine points trace the band. The path rises from Pt1 through a small barb (Pt2, Pt3) at Scale
    ''' / 5, climbs the start edge to Pt4, crosses to Pt5, comes down the end edge through a
    ''' matching barb and returns to Pt1. sSign mirrors the start side and eSign the end side, so a
    ''' sign of 0 flattens that side to y = 0.
    ''' </summary>
    Public Function GetTOutline(ByVal xStart As Double, ByVal xEnd As Double, ByVal yLoc As Double, ByVal Scale As Double,
                                Optional ByVal sSign As Integer = 1, Optional ByVal eSign As Integer = 1,
                                Optional ByVal LRE As Integer = 1) _
                                As String
        Dim aA As String = DataSeparator()
        Dim Kw1, Kw2 As Double
        ' Start and end heights as multiples of Scale, with 1.5 on the larger end. Example: LRE 0
        ' with Scale 2 and both signs 1 puts Pt4 at height 3 and Pt5 at height 2. Any other LRE
        ' leaves both at 0, which drops the top edge onto the baseline.
        Select Case LRE
            Case 0
                Kw1 = 1.5
                Kw2 = 1
            Case 1
                Kw1 = 1
                Kw2 = 1
            Case 2
                Kw1 = 1
                Kw2 = 1.5
        End Select
        Dim Pt1 = xStart.ToString(Globalization.CultureInfo.InvariantCulture) & aA & (yLoc * sSign).ToString(
                System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt2 = (xStart + Scale / 15).ToString(Globalization.CultureInfo.InvariantCulture) & aA & (yLoc * sSign + Scale / 5 * sSign).ToString(
                System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt3 = xStart.ToString(Globalization.CultureInfo.InvariantCulture) & aA & (yLoc * sSign + Scale / 5 * sSign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt4 = xStart.ToString(Globalization.CultureInfo.InvariantCulture) & aA & (yLoc * sSign + Scale * sSign * Kw1).ToString(
                System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt5 = xEnd.ToString(Globalization.CultureInfo.InvariantCulture) & aA & (yLoc * eSign + Scale * eSign * Kw2).ToString(
                System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt6 = xEnd.ToString(Globalization.CultureInfo.InvariantCulture) & aA & (yLoc * eSign + Scale / 5 * eSign).ToString(
                System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt7 = (xEnd - Scale / 15).ToString(Globalization.CultureInfo.InvariantCulture) & aA & (yLoc * eSign + Scale / 5 * eSign).ToString(
                System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt8 = xEnd.ToString(Globalization.CultureInfo.InvariantCulture) & aA & (yLoc * eSign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        GetTOutline = Pt1 & aA & Pt2 & aA & Pt3 & aA & Pt4 & aA & Pt5 & aA & Pt6 & aA & Pt7 & aA & Pt8 & aA & Pt1
    End Function
    ''' <summary>
    ''' Builds one arrow as its own 5 x 2 matrix. It runs from the shaft top at height Scale to the
    ''' tip, to a head corner Scale / 10 to one side, back to the tip and on to the other corner.
    ''' Values are rounded to 3 decimals.
    ''' </summary>
    Public Function OldGetTArrow(ByVal xLoc As Double, ByVal yLoc As Double, ByVal Scale As Double,
                                 Optional ByVal Sign As Integer = 1) _
                                 As String
        Dim DataSep As String = DataSeparator()
        Dim Pt1 = Math.Round(xLoc, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * Sign + Scale * Sign, 3).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt2 = Math.Round(xLoc, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * Sign, 3).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt3 = Math.Round(xLoc - Scale / 10, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * Sign + Scale * Sign / 5, 3).
                ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt4 = Math.Round(xLoc, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc, 3).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt5 = Math.Round(xLoc + Scale / 10, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * Sign + Scale * Sign / 5, 3).
                ToString(System.Globalization.CultureInfo.InvariantCulture)
        OldGetTArrow = "mat(" & Pt1 & DataSep & Pt2 & DataSep & Pt3 & DataSep & Pt4 & DataSep & Pt5 & DataSep & "5" & DataSep & "2)"
    End Function

    ''' <summary>
    ''' Returns seven bare x, y pairs: tip, left barb, head centre, shaft top, head centre, right
    ''' barb, tip. Only the shaft follows Scale. The barbs sit AbsScale / 15 to each side at height
    ''' AbsScale / 5, so tapered arrows keep equal heads. Example: xLoc 2, yLoc 0, Scale 1.5,
    ''' AbsScale 1 and Sign -1 give barbs at (1.933, -0.2) and (2.067, -0.2) and a shaft top at (2,
    ''' -1.5).
    ''' </summary>
    Public Function GetTArrow(ByVal xLoc As Double, ByVal yLoc As Double, ByVal Scale As Double,
                                 Optional ByVal Sign As Integer = 1, Optional ByVal AbsScale As Double = 1) _
                                 As String
        Dim DataSep As String = DataSeparator()
        Dim Pt1 = Math.Round(xLoc, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * Sign, 3).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt2 = Math.Round(xLoc - AbsScale / 15, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * Sign + AbsScale * Sign / 5, 3).
                ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt3 = Math.Round(xLoc, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * Sign + Scale * Sign, 3).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt4 = Math.Round(xLoc + AbsScale / 15, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * Sign + AbsScale * Sign / 5, 3).
                ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt5 = Math.Round(xLoc, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * Sign + AbsScale * Sign / 5, 3).
                ToString(System.Globalization.CultureInfo.InvariantCulture)
        Return (Pt1 & DataSep & Pt2 & DataSep & Pt5 & DataSep & Pt3 & DataSep & Pt5 & DataSep & Pt4 & DataSep & Pt1)
    End Function

    ''' <summary>
    ''' Two rows of x, y, text, size and color: Prefix a Index at the start x and Prefix b Index at
    ''' the end x. Both use height yLoc * sSign, blue, size 10.
    ''' </summary>
    Public Function GetTLabel(ByVal xSLoc As Double, ByVal xELoc As Double, ByVal yLoc As Double, ByVal Scale As Double,
                             ByVal Index As Integer, ByVal Prefix As String,
                             Optional ByVal sSign As Integer = 1, Optional ByVal eSign As Integer = 1) As String
        Dim DataSep As String = DataSeparator()
        Dim Label1 As String = Prefix & "a" & Index
        Dim Label2 As String = Prefix & "b" & Index
        Dim FontSize As Integer = 10
        Dim Color As String = "blue"
        Dim Pt1 = Math.Round(xSLoc, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * sSign, 3).ToString(
                System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt2 = Math.Round(xELoc, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & DataSep & Math.Round(yLoc * sSign, 3).ToString(
                System.Globalization.CultureInfo.InvariantCulture)
        GetTLabel = Pt1 & DataSep & SMathString(Label1) & DataSep & FontSize & DataSep & SMathString(Color) & DataSep &
                    Pt2 & DataSep & SMathString(Label2) & DataSep & FontSize & DataSep & SMathString(Color)
    End Function

    ''' <summary>
    ''' Row 1 of the matrix is the start intensity, row 2 the end intensity, row 3 the start
    ''' location and row 4 the end location. They are read through ExtractKipPerFt and ExtractFt. QX
    ''' has Ncol entries even when a later column fails, so callers must check ValidData first.
    ''' </summary>
    Public Function GetTLoadData(ByVal LoadMatrix() As Term, ByRef context As Store) As TLoadData
        Dim Merror, QError As String
        Merror = ""
        QError = ""
        Dim tError As String = ""
        Dim Qnum As Integer = MRow(LoadMatrix, context)
        Dim Ncol As Integer = MCol(LoadMatrix, context)
        ' With Ncol 0 this is an empty array, and the loop below does not run.
        Dim QXLoc(Ncol - 1) As TLoadLocation
        On Error GoTo Oops
        If Qnum <> 4 Then
            GetTLoadData.QX = QXLoc
            GetTLoadData.ErrMsg = TLoadMatrixFormat()
            GetTLoadData.ValidData = False
            Exit Function
        End If
        Dim LoadString As String = ModifySeparator(Computation.NumericCalculation(LoadMatrix, context).obj.ToString)
        Dim DataSep As String = DataSeparator()
        ' The text is mat(values, rows, cols), and the values are read in row order. So row r,
        ' column i sits at index i + r * Ncol, and the trailing counts are never read. Example:
        ' with 2 columns, column 1 reads indices 1, 3, 5 and 7.
        Dim RepMatrix As String = LoadString.Replace("mat(", "")
        RepMatrix = Mid(RepMatrix, 1, Len(RepMatrix) - 1)
        ' Only the first character of the separator is used to split.
        Dim DataArray() As String = RepMatrix.Split(New Char() {DataSep(0)})
        Dim j As Integer = 0
        For i As Integer = 0 To Ncol - 1
            Dim qXstr As Double = ExtractKipPerFt(SMath.Manager.TermsConverter.ToTerms(DataArray(i + 0 * Ncol)), context,
                                                  Merror)
            Dim qXend As Double = ExtractKipPerFt(SMath.Manager.TermsConverter.ToTerms(DataArray(i + 1 * Ncol)), context,
                                                  Merror)
            Dim xSL As Double = ExtractFt(SMath.Manager.TermsConverter.ToTerms(DataArray(i + 2 * Ncol)), context, QError)
            Dim xEL As Double = ExtractFt(SMath.Manager.TermsConverter.ToTerms(DataArray(i + 3 * Ncol)), context, tError)
            With QXLoc(j)
                .Xstr = xSL
                .Xend = xEL
                .Qstr = qXstr
                .Qend = qXend
                ' Each sign is -1, 0 or 1 and picks the side of the baseline on which that end is
                ' drawn.
                .sSign = Math.Sign(qXstr)
                .eSign = Math.Sign(qXend)
            End With
            j += 1
            ' Checked after the column is stored, so QX keeps the failing column. If both the
            ' intensity and the start-location errors are set, both are reported. Otherwise the
            ' intensity error comes first, then the start location, then the end location.
            If Merror <> "" Or QError <> "" Or tError <> "" Then
                GetTLoadData.QX = QXLoc
                If Merror <> "" And QError <> "" Then
                    GetTLoadData.ErrMsg = " │" & Merror & "! │" & QError & "!"
                ElseIf Merror <> "" Then
                    GetTLoadData.ErrMsg = " │" & Merror & "!"
                Else
                    GetTLoadData.ErrMsg = " │" & If(QError <> "", QError, tError) & "!"
                End If
                GetTLoadData.ValidData = False
                Exit Function
            End If
        Next i
        GetTLoadData.QX = QXLoc
        GetTLoadData.ErrMsg = ""
        GetTLoadData.ValidData = True
        Exit Function
Oops:
        ' Error 5 is the VB runtime invalid-argument code. Any other error reports its own text.
        If Err.Number = 5 Then
            GetTLoadData.QX = QXLoc
            GetTLoadData.ErrMsg = " │Load Data Matrix:  Invalid Non-NUMERIC input detected!"
            GetTLoadData.ValidData = False
        Else
            GetTLoadData.QX = QXLoc
            GetTLoadData.ErrMsg = " │Load Data Matrix:  " & Err.Description
            GetTLoadData.ValidData = False
        End If
    End Function

    ''' <summary>
    ''' Help text returned when the matrix lacks 4 rows. The first two rows of the diagram are the
    ''' start and end intensities, and all lines are joined with line feeds.
    ''' </summary>
    Public Function TLoadMatrixFormat() As String
        Dim Lines(5) As String
        Dim Result As String = ""
        Lines(0) = " ┌                                 ┐"
        Lines(1) = " │ Q1  Q2  Q3  Q4  Q5  Q6  ... Qn  │"
        Lines(2) = " │ Q1  Q2  Q3  Q4  Q5  Q6  ... Qn  │"
        Lines(3) = " │ xS1 xS2 xS3 xS4 xS5 xS6 ... xSn │"
        Lines(4) = " │ xE1 xE2 xE3 xE4 xE5 xE6 ... xEn │"
        Lines(5) = " └                                 ┘"
        For i As Integer = 0 To UBound(Lines)
            If Result = "" Then
                Result = Lines(i)
            Else
                Result = Result & vbLf & Lines(i)
            End If
        Next
        TLoadMatrixFormat = " T-Load matrix shall consist of 4 rows" & vbLf & " and shall be arranged as shown: " &
                            vbLf & Result
    End Function
    ''' <summary>
    ''' Result is empty whenever ValidData is False.
    ''' </summary>
    Structure PlotTLoadResult
        Dim Result As String
        Dim ValidData As Boolean
        Dim ErrMsg As String
    End Structure
    ''' <summary>
    ''' ErrMsg is empty only when ValidData is True.
    ''' </summary>
    Structure TLoadData
        Dim QX() As TLoadLocation
        Dim ErrMsg As String
        Dim ValidData As Boolean
    End Structure
    ''' <summary>
    ''' Qstr and Qend come from ExtractKipPerFt and Xstr and Xend from ExtractFt. sSign and eSign
    ''' hold the signs of Qstr and Qend.
    ''' </summary>
    Structure TLoadLocation
        Dim Qstr As Double
        Dim Qend As Double
        Dim Xstr As Double
        Dim Xend As Double
        Dim sSign As Integer
        Dim eSign As Integer
    End Structure

End Module
