' Builds an SMath plot description of a beam's distributed loads. PlotQLoad first evaluates the
' user's 3-row load matrix through GetQLoadData, which turns each column into an intensity, start
' and end x, and a sign. For each load it then builds an outline with GetQOutline and a row of
' arrows with GetQArrow, packs them into one n-by-2 point matrix, and adds a text label from
' GetQLabel. The per-load matrices, one label matrix and a fixed property matrix are joined into a
' single sys(...) column. Coordinates are written in the invariant culture and joined with
' DataSeparator, and a parse failure returns ValidData False with a message and no drawing.
Imports SMath.Manager
Imports SMath.Math

Friend Module PlotQLoadModule
    ''' <summary>
    ''' PlotScale gives maxQ, the drawn height of the largest load, which also sets the arrowhead
    ''' size and arrow spacing. Every load is drawn from the baseline y = 0 held in OrigX, on the
    ''' positive y side for positive Q and the negative side for negative Q.
    ''' </summary>
    Public Function PlotQLoad(ByVal LoadData() As Term, ByVal LoadPrefix() As Term, ByVal PlotScale() As Term, ByRef context As SMath.Math.Store) As PlotQLoadResult
        Dim maxQ As Double
        maxQ = Computation.NumericCalculation(PlotScale, context).obj.ToDouble
        Dim Prefix As String : Prefix = UnSmathString(Computation.NumericCalculation(LoadPrefix, context).obj.ToString)
        Prefix = Prefix.Replace(",", "").Replace(".", "").Replace(";", "")
        Dim OrigX As Double : OrigX = 0
        Dim QLD As QLoadData : QLD = GetQLoadData(LoadData, context)
        If QLD.ValidData = False Then
            Return New PlotQLoadResult With {.Result = "", .ValidData = False, .ErrMsg = QLD.ErrMsg}
        End If
        Dim OutlineMat As String : OutlineMat = ""
        Dim LabelMat As String : LabelMat = ""
        Dim LoadSettings As String : LoadSettings = ""
        Dim DataSep As String : DataSep = DataSeparator()
        Dim QmaxTemp As Double : QmaxTemp = 0
        ' QmaxTemp ends as the largest absolute intensity, and every load's height below is scaled
        ' against it.
        For i As Integer = 0 To UBound(QLD.QX)
            QmaxTemp = Math.Max(QmaxTemp, Math.Abs(QLD.QX(i).Q))
        Next
        For i As Integer = 0 To UBound(QLD.QX)
            ' The largest |Q| draws at maxQ and smaller ones proportionally, but never below
            ' 0.4*maxQ so they stay visible. With maxQ 1 and loads 2 and 0.5, the lengths are 1
            ' and 0.4 (0.25 raised). When every load is zero they all draw at 0.4*maxQ.
            Dim qLen As Double = Math.Max(maxQ * If(QmaxTemp = 0, 0, Math.Abs(QLD.QX(i).Q) / QmaxTemp), 0.4 * maxQ)
            ' The outline uses the load's own height qLen, while maxQ passes through as the head
            ' scale, so ticks and arrowheads are the same size on every load.
            OutlineMat = GetQOutline(QLD.QX(i).Xstr, QLD.QX(i).Xend, OrigX, qLen, maxQ, QLD.QX(i).Sign)
            Dim NoAr As Integer, Dx As Double, AMat As String : AMat = ""
            ' Arrows are spaced about a third of maxQ apart, rounded down, and the NoAr+1 arrows
            ' include both ends. A 10-unit span with maxQ 1 gives 30 spacings and 31 arrows; a
            ' shorter span than one spacing still gets its two end arrows.
            NoAr = Math.Max(1, CInt(Int((QLD.QX(i).Xend - QLD.QX(i).Xstr) / (0.333 * maxQ))))
            Dx = (QLD.QX(i).Xend - QLD.QX(i).Xstr) / NoAr
            For j As Integer = 0 To NoAr
                If AMat = "" Then
                    AMat = GetQArrow(QLD.QX(i).Xstr + Dx * j, OrigX, qLen, maxQ, QLD.QX(i).Sign)
                Else
                    AMat = AMat + DataSep + GetQArrow(QLD.QX(i).Xstr + Dx * j, OrigX, qLen, maxQ, QLD.QX(i).Sign)
                End If
            Next
            ' Each load becomes its own point matrix with 2 columns: the outline's 9 points, then
            ' 7 points per arrow. The row count is therefore (NoAr + 1) * 7 + 9, so 31 arrows give
            ' 226 rows.
            AMat = "mat(" + OutlineMat + DataSep + AMat + DataSep + ((NoAr + 1) * 7 + 9).ToString + DataSep + "2)"
            If LoadSettings = "" Then
                LoadSettings = AMat
            Else
                LoadSettings = LoadSettings + DataSep + AMat
            End If
            If LabelMat = "" Then
                ' The label sits at mid-span at the load's drawn height and is numbered from 1, so
                ' with prefix q the labels read q1, q2 and so on.
                LabelMat = GetQLabel((QLD.QX(i).Xend + QLD.QX(i).Xstr) / 2, qLen, qLen, i + 1, Prefix, QLD.QX(i).Sign)
            Else
                LabelMat = LabelMat + DataSep + GetQLabel((QLD.QX(i).Xend + QLD.QX(i).Xstr) / 2, qLen, qLen, i + 1, Prefix, QLD.QX(i).Sign)
            End If
        Next
        ' Each label contributes 5 items, so all labels form one matrix with a row per load and 5
        ' columns.
        LabelMat = "mat(" + LabelMat + DataSep + (UBound(QLD.QX) + 1).ToString + DataSep + "5)"
        Dim PropMat As String : PropMat = "mat(3" + DataSep + "3" + DataSep + "3" + DataSep + "3" + DataSep + "2" + DataSep + "2)"
        ' The string starts with mat(, so the split yields one more piece than there are matrices
        ' (one per load plus the label matrix), and that extra one counts PropMat. With 2 loads
        ' the split gives 4 pieces, and the sys string ends with 4 and 1, a column of 4 entries.
        Dim NoOfVec As Integer : NoOfVec = (LoadSettings + LabelMat).Split(New String() {"mat("}, StringSplitOptions.None).Length
        Return New PlotQLoadResult With {.Result = "sys(" + LoadSettings + DataSep + LabelMat + DataSep + PropMat + DataSep + (NoOfVec - 1 + 1).ToString + DataSep + "1)", .ErrMsg = "", .ValidData = True}
    End Function
    ''' <summary>
    ''' Returns the SMath outline components of a distributed load
    ''' </summary>
    ''' <param name="xStart">X location</param>
    ''' <param name="xEnd">X location</param>
    ''' <param name="yLoc">Y location</param>
    ''' <param name="Scale">Scale</param>
    ''' <param name="ArrScale">Scale (Vector Head)</param>
    ''' <param name="Sign">Sign(Direction)</param>
    ''' <returns>String</returns>
    Public Function GetQOutline(ByVal xStart As Double, ByVal xEnd As Double, ByVal yLoc As Double, ByVal Scale As Double, ByVal ArrScale As Double, Optional ByVal Sign As Integer = 1) As String
        Dim DataSep As String = DataSeparator()
        ' Traces a closed nine-point path. It starts on the baseline, makes a short inward tick at
        ' a fifth of ArrScale, rises to height Scale, crosses to xEnd, and comes down the end with
        ' a matching tick. It then returns to the baseline and back to the start. Sign flips every
        ' y offset. With xStart 0, xEnd 10, Scale 1, ArrScale 1 and Sign 1, the top runs from (0,
        ' 1) to (10, 1) and the end tick sits at (9.9333, 0.2).
        Dim Tail As String = xStart.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + (yLoc * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim PointA As String = (xStart + ArrScale / 15).ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + ArrScale / 5 * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim PointB As String = xStart.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + ArrScale / 5 * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim PointC As String = xStart.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + Scale * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim PointD As String = xEnd.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + Scale * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim PointE As String = xEnd.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + ArrScale / 5 * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim PointF As String = (xEnd - ArrScale / 15).ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + ArrScale / 5 * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Head As String = xEnd.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + (yLoc * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Return Tail + DataSep + PointA + DataSep + PointB + DataSep + PointC + DataSep + PointD + DataSep + PointE + DataSep + PointF + DataSep + Head + DataSep + Tail
    End Function
    ''' <summary>
    ''' Unlike GetQArrow, wraps its five points in its own mat(..., 5, 2) and sizes the head from
    ''' Scale rather than from a separate head scale.
    ''' </summary>
    Public Function OldGetQArrow(ByVal xLoc As Double, ByVal yLoc As Double, ByVal Scale As Double, Optional ByVal Sign As Integer = 1) As String
        Dim DataSep As String = DataSeparator()
        Dim pointA As String : pointA = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + Scale * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pointB As String : pointB = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + (yLoc * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pointC As String : pointC = (xLoc - Scale / 10).ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + Scale * Sign / 5).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pointD As String : pointD = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + yLoc.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pointE As String : pointE = (xLoc + Scale / 10).ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + Scale * Sign / 5).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Return "mat(" + pointA + DataSep + pointB + DataSep + pointC + DataSep + pointD + DataSep + pointE + DataSep + "5" + DataSep + "2)"
    End Function
    ''' <summary>
    ''' Returns the the SMath Vector arrow components
    ''' </summary>
    ''' <param name="xLoc">X location</param>
    ''' <param name="yLoc">Y location</param>
    ''' <param name="Scale">Scale (Vector Length)</param>
    ''' <param name="ArrScale">Scale (Vector Head)</param>
    ''' <param name="Sign">Sign (Direction)</param>
    ''' <returns>String</returns>
    Public Function GetQArrow(ByVal xLoc As Double, ByVal yLoc As Double, ByVal Scale As Double, ByVal ArrScale As Double, Optional ByVal Sign As Integer = 1) As String
        ' Seven points drawn as one stroke: tip on the baseline, left barb, shaft at barb height,
        ' tail at height Scale, back down the shaft, right barb, then the tip again, so the arrow
        ' points at the baseline. The head stays ArrScale/15 wide and ArrScale/5 tall whatever the
        ' shaft length, which is why the shortest loads, drawn at 0.4 of maxQ, keep full-size
        ' heads. The seven points match the 7 per arrow in PlotQLoad's row count.
        Dim DataSep As String = DataSeparator()
        Dim pointA As String : pointA = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + (yLoc * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pointB As String : pointB = (xLoc - ArrScale / 15).ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + ArrScale * Sign / 5).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pointC As String : pointC = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + Scale * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pointD As String : pointD = (xLoc + ArrScale / 15).ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + ArrScale * Sign / 5).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pointE As String : pointE = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + ((yLoc * Sign) + ArrScale * Sign / 5).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Return pointA + DataSep + pointB + DataSep + pointE + DataSep + pointC + DataSep + pointE + DataSep + pointD + DataSep + pointA
    End Function
    ''' <summary>
    ''' Returns five items: x, y times Sign, the SMathString form of Prefix followed by Index, size
    ''' 10, and the SMathString form of the colour. These match the 5 columns of PlotQLoad's label
    ''' matrix.
    ''' </summary>
    Public Function GetQLabel(ByVal xLoc As Double, ByVal yLoc As Double, ByVal Scale As Double, ByVal Index As Integer, ByVal Prefix As String, Optional ByVal Sign As Integer = 1) As String
        Dim DataSep As String : DataSep = DataSeparator()
        Dim Val As String : Val = Prefix & Index
        Dim Size As Integer = 10
        Dim color As String = "blue"
        Dim Loc As String : Loc = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture) + DataSep + (yLoc * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Return Loc + DataSep + SMathString(Val) + DataSep + Size.ToString + DataSep + SMathString(color)
    End Function
    ''' <summary>
    ''' Splits the evaluated 3-row matrix into tokens and reads column i from tokens i, i + c and i
    ''' + 2c, so the elements are taken as running row by row. With 4 loads, column 1 uses tokens 1,
    ''' 5 and 9. ExtractKipPerFt converts the intensity and ExtractFt converts both positions.
    ''' </summary>
    Public Function GetQLoadData(ByVal LoadMatrix() As Term, ByRef context As SMath.Math.Store) As QLoadData
        Dim i As Integer = 0
        Dim Dx, Sx, Ex As String : Dim r As Integer, c As Integer
        Dx = "" : Sx = "" : Ex = ""
        Dim Load As QLoadLocation : Dim Numb As Integer
        Dim Keep As String, Token() As String
        r = MRow(LoadMatrix, context) : c = MCol(LoadMatrix, context)
        Dim Points(c - 1) As QLoadLocation
        ' The handler is set only after MRow, MCol and the array allocation, so a failure in those
        ' reaches the caller instead of becoming a message.
        On Error GoTo err1
        If r <> 3 Then
            Return New QLoadData With {.QX = Points, .ErrMsg = QLoadMatrixFormat(), .ValidData = False}
        End If
        Dim Data As String = ModifySeparator(Computation.NumericCalculation(LoadMatrix, context).obj.ToString)
        Dim DataSep As String : DataSep = DataSeparator()
        ' Drops the mat( prefix and the final closing parenthesis. The trailing row and column
        ' counts stay in Token but lie beyond index 3c - 1, so they are never read.
        Keep = Data.Replace("mat(", "") : Keep = Mid(Keep, 1, Len(Keep) - 1) : Token = Keep.Split(DataSep)
        Numb = 0
        For i = 0 To c - 1
            Load.Q = ExtractKipPerFt(TermsConverter.ToTerms(Token(i + 0 * c)), context, Dx)
            Load.Xstr = ExtractFt(TermsConverter.ToTerms(Token(i + 1 * c)), context, Sx)
            Load.Xend = ExtractFt(TermsConverter.ToTerms(Token(i + 2 * c)), context, Ex)
            ' Math.Sign gives -1, 0 or 1. A zero load gets Sign 0, so every y it is drawn with is
            ' multiplied by 0.
            Load.Sign = Math.Sign(Load.Q)
            Points(Numb) = Load
            Numb += 1
            ' Dx, Sx and Ex hold messages set by the extract calls, and a non-empty one ends parsing
            ' with that message.
            If Dx <> "" Or Sx <> "" Or Ex <> "" Then
                ' When Dx and Sx are both set, both are reported. Otherwise only the first set
                ' message in the order Dx, Sx, Ex is shown, so an Ex alongside Dx or Sx does not
                ' appear.
                If Dx <> "" And Sx <> "" Then
                    Return New QLoadData With {.QX = Points, .ErrMsg = " │" + Dx + "! │" + Sx + "!", .ValidData = False}
                ElseIf Dx <> "" Then
                    Return New QLoadData With {.QX = Points, .ErrMsg = " │" + Dx + "!", .ValidData = False}
                Else
                    Return New QLoadData With {.QX = Points, .ErrMsg = " │" + If(Sx <> "", Sx, Ex) + "!", .ValidData = False}
                End If
            End If
        Next
        Return New QLoadData With {.QX = Points, .ErrMsg = "", .ValidData = True}
err1:
        ' Error 5 means a token could not be read as a number. Other errors report their own text.
        If Err.Number = 5 Then
            Return New QLoadData With {.QX = Points, .ErrMsg = " │Load Data Matrix:  Invalid Non-NUMERIC input detected!", .ValidData = False}
        Else
            Return New QLoadData With {.QX = Points, .ErrMsg = " │Load Data Matrix:  " + Err.Description, .ValidData = False}
        End If
    End Function
    ''' <summary>
    ''' Builds the error text used when the load matrix does not have 3 rows: two lines of
    ''' instruction and a five-line picture of the expected layout, joined with line feeds.
    ''' </summary>
    Public Function QLoadMatrixFormat() As String
        Dim Temp(4) As String, Result As String = ""
        Temp(0) = " ┌                                 ┐"
        Temp(1) = " │ Q1  Q2  Q3  Q4  Q5  Q6  ... Qn  │"
        Temp(2) = " │ xS1 xS2 xS3 xS4 xS5 xS6 ... xSn │"
        Temp(3) = " │ xE1 xE2 xE3 xE4 xE5 xE6 ... xEn │"
        Temp(4) = " └                                 ┘"
        For i As Integer = 0 To UBound(Temp)
            If Result = "" Then
                Result = Temp(i)
            Else
                Result = Result + vbLf + Temp(i)
            End If
        Next
        Return " Q-Load matrix shall consist of 3 rows" + vbLf + " and shall be arranged as shown: " + vbLf + Result
    End Function
    ''' <summary>
    ''' Result holds the sys(...) plot string only when ValidData is True. Otherwise it is empty and
    ''' ErrMsg carries the reason.
    ''' </summary>
    Public Structure PlotQLoadResult
        Public Result As String
        Public ValidData As Boolean
        Public ErrMsg As String
    End Structure
    ''' <summary>
    ''' On failure, QX still holds the loads read before the error, and the remaining slots keep
    ''' default values.
    ''' </summary>
    Public Structure QLoadData
        Public QX() As QLoadLocation
        Public ErrMsg As String
        Public ValidData As Boolean
    End Structure
    ''' <summary>
    ''' One distributed load: intensity Q, a span from Xstr to Xend, and Q's sign, which flips the
    ''' side it is drawn on.
    ''' </summary>
    Public Structure QLoadLocation
        Public Q As Double
        Public Xstr As Double
        Public Xend As Double
        Public Sign As Integer
    End Structure
End Module
