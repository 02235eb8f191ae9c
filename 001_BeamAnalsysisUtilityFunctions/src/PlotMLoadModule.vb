' Turns a two-row matrix of moment loads and their positions into text plot data. PlotMLoad reads
' the scale and the label prefix, then has GetMLoadData parse and check the matrix. It draws one
' arrow matrix per moment with GetMArrow and gathers one label row per moment from GetMLabel.
' Everything is packed as sys(arrows; labels; fixed matrix; count; 1), or, on bad input, as an
' empty Result carrying GetMLoadData's message. Each moment's sign, stored in MLoadLocation.Sign,
' mirrors its arrow.
Option Strict On
Option Explicit On
Imports SMath.Manager
Imports SMath.Math.Numeric
Imports SMath.Math
Imports SMath.Math.Computation

Module PlotMLoadModule

    Public Structure PlotMLoadResult
        Dim Result As String
        Dim ValidData As Boolean
        Dim ErrMsg As String
    End Structure

    ''' <summary>
    ''' One parsed column: the moment M, its position X and Math.Sign(M), which is -1, 0 or 1.
    ''' </summary>
    Public Structure MLoadLocation
        Dim M As Double
        Dim X As Double
        Dim Sign As Integer
    End Structure

    ''' <summary>
    ''' Parse result; MX may be only partly filled when ValidData is False.
    ''' </summary>
    Public Structure MLoadData
        Dim MX() As MLoadLocation
        Dim ErrMsg As String
        Dim ValidData As Boolean
    End Structure


    Public Function PlotMLoad(ByVal LoadData() As Term, _
                                   ByVal LoadPrefix() As Term, _
                                   ByVal PlotScale() As Term, _
                                   ByRef context As Store) As PlotMLoadResult
        Dim MPlotResult As PlotMLoadResult

        '-------------------------------------Plot Scale-------------------------------------

        ' Assign Weight Scale Value
        Dim Scale As Double = NumericCalculation(PlotScale, context).obj.ToDouble

        ' Assign Prefix Value
        Dim Prefix As String = UnSmathString(NumericCalculation(LoadPrefix, context).obj.ToString)

        ' Strips separator characters so the prefix cannot split its label into extra list items
        ' once it is spliced into separator-joined text.
        Prefix = Prefix.Replace(",", "").Replace(".", "").Replace(";", "")

        '-------------------------------------Load Data-------------------------------------

        Dim index As Integer
        ' Arrows and labels are placed around the beam line at y = 0.
        Dim yLoc As Double = 0
        ' Assign Load Data Values
        Dim mxLocation = GetMLoadData(LoadData, context)

        If Not mxLocation.ValidData Then

            MPlotResult.Result = ""
            MPlotResult.ValidData = False
            MPlotResult.ErrMsg = mxLocation.ErrMsg
            Return MPlotResult

        End If

        Dim MArrow As String = ""
        Dim MLabel As String = ""
        Dim MLoadDim As String = ""

        Dim Sp As String = DataSeparator()    'Returns system list separator - (;) or (,)

        ' Arrows are joined as a list of separate mat(...) entries, while labels are joined as
        ' bare five-item rows that will form a single matrix.
        For index = 0 To UBound(mxLocation.MX)

            If MArrow = "" Then
                MArrow = GetMArrow(mxLocation.MX(index).X, yLoc, Scale, mxLocation.MX(index).Sign)
            Else
                MArrow = MArrow & Sp & GetMArrow(mxLocation.MX(index).X, yLoc, Scale, mxLocation.MX(index).Sign)
            End If

            If MLabel = "" Then
                MLabel = GetMLabel(mxLocation.MX(index).X, yLoc, Scale, index + 1, Prefix, mxLocation.MX(index).Sign)
            Else
                MLabel = MLabel & Sp & GetMLabel(mxLocation.MX(index).X, yLoc, Scale, index + 1, Prefix, mxLocation.MX(index).Sign)
            End If

        Next

        ' Each label row holds five items (x, y, text, size, color), so n moments make an n×5
        ' matrix; two moments end in ...;2;5).
        MLabel = "mat(" & MLabel & Sp & (UBound(mxLocation.MX) + 1).ToString & Sp & "5)"

        ' Fixed 2×2 matrix of twos in the mat(items; rows; cols) layout; it becomes the sys entry
        ' after the labels.
        MLoadDim = "mat(2" & Sp & _
            "2" & Sp & "2" & Sp & "2" & _
                        Sp & "2" & Sp & "2)"
        ' Counts the sys entries. Splitting on "mat(" yields one more piece than there are
        ' occurrences, and MArrow plus MLabel hold n + 1 occurrences, so i = n + 2, which also
        ' covers MLoadDim. Two moments give i = 4 and sys(A1;A2;L;D;4;1).
        Dim i As Integer = (MArrow & MLabel).Split(New String() {"mat("}, StringSplitOptions.None).Length


        '
        ' Return inputs and results:
        '
        MPlotResult.Result = "sys(" & MArrow & Sp & _
            MLabel & Sp & MLoadDim & Sp & (i - 1 + 1).ToString & Sp & "1" & ")"
        MPlotResult.ErrMsg = ""
        MPlotResult.ValidData = True

        Return MPlotResult

    End Function

    '----------------------------------- Get M-Load Arrow ----------------------------

    Public Function XGetMArrow(ByVal xLoc As Double, _
                               ByVal yLoc As Double, _
                               ByVal Scale As Double, _
                               Optional ByVal Sign As Integer = 1) As String

        ' Returns two symbol entries at the same point, an "x" then an "o", each with a size and a
        ' color, with the y value mirrored by Sign.
        Dim sp As String = DataSeparator()  'Returns System Lists Separator
        Dim MLS As String = "x"             'Moment O-Load Symbol
        Dim MLS2 As String = "o"            'Moment O-Load Border Symbol
        ' Int truncates the scale before the multiply: Scale 2.7 gives size 24, and any scale
        ' below 1 gives 0.
        Dim LDimen As Integer = 12 * CInt(Int(Scale))
        Dim LColor As String = "blue"
        Dim xL As String = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture)

        Dim yL As String = (yLoc * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim PtArrow As String
        '
        PtArrow = xL & sp & yL
        Return PtArrow & sp & SMathString(MLS) & sp & LDimen.ToString & sp & _
                SMathString(LColor) & sp & PtArrow & sp & SMathString(MLS2) & _
                sp & LDimen.ToString & sp & SMathString(LColor)

    End Function


    ' Create Moment Load Arrow Prefix
    Public Function GetMArrow(ByVal xLoc As Double, _
                               ByVal yLoc As Double, _
                               ByVal Scale As Double, _
                               Optional ByVal Sign As Integer = 1) As String

        ' Draws a vertical stem from y + Scale down to y - Scale with a horizontal arm at each
        ' end. Each arm ends in a closed triangular head. With Sign 1 the top arm reaches left and
        ' the bottom arm right; Sign -1 mirrors both. For x 5, y 0, Scale 1, Sign 1, the top arm
        ' ends at (4.5, 1) with tip (4.25, 1) and head base points (4.5, 1.25) and (4.5, 0.75).
        Dim sp As String = DataSeparator()  'Returns System Lists Separator

        Dim Pt1 As String = (xLoc).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                            (yLoc + Scale).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt2 As String = (xLoc).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                            ((yLoc - Scale)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt3 As String = ((xLoc - Scale / 2 * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                                ((yLoc + Scale)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt4 As String = ((xLoc + Scale / 2 * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                                ((yLoc - Scale)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt5 As String = ((xLoc - (Scale / 2 + (Scale / 4)) * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                                ((yLoc + Scale)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt6 As String = ((xLoc + (Scale / 2 + (Scale / 4)) * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                                ((yLoc - Scale)).ToString(System.Globalization.CultureInfo.InvariantCulture)

        Dim Pt7 As String = ((xLoc - (Scale / 2) * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                                ((yLoc + Scale + Scale / 4)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt8 As String = ((xLoc + (Scale / 2) * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                                ((yLoc - Scale - Scale / 4)).ToString(System.Globalization.CultureInfo.InvariantCulture)

        Dim Pt9 As String = ((xLoc - (Scale / 2) * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                                ((yLoc + Scale - Scale / 4)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim Pt10 As String = ((xLoc + (Scale / 2) * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                                ((yLoc - Scale + Scale / 4)).ToString(System.Globalization.CultureInfo.InvariantCulture)

        ' The point order traces one continuous line: top head Pt3-Pt9-Pt5-Pt7-Pt3, then the arm
        ' to Pt1, the stem to Pt2, the arm to Pt4, and the bottom head Pt4-Pt8-Pt6-Pt10-Pt4,
        ' giving 12 rows. With Sign 0 both arms and heads collapse onto the stem.
        Return "mat(" & Pt3 & sp & Pt9 & sp & Pt5 & sp & _
                         Pt7 & sp & Pt3 & sp & Pt1 & sp & _
                         Pt2 & sp & Pt4 & sp & Pt8 & sp & _
                         Pt6 & sp & Pt10 & sp & Pt4 & sp & "12" & sp & "2)"


    End Function

    ' Create Moment Load Label Prefix
    Public Function GetMLabel(ByVal xLoc As Double, _
                               ByVal yLoc As Double, _
                               ByVal Scale As Double, _
                               ByVal Index As Integer, _
                               ByVal Prefix As String, _
                               Optional ByVal Sign As Integer = 1) As String

        ' Returns five bare items with no mat( wrapper, which PlotMLoad adds around all labels at
        ' once. The text is the prefix plus the 1-based index, so prefix "M" and index 2 give
        ' "M2". With yLoc 0 the label sits at y = 0 whatever the sign.
        Dim sp As String = DataSeparator()  'Returns System Lists Separator
        Dim TextX As String = Prefix & Index
        Dim LDimen As Integer = 10
        Dim LColor As String = "blue"
        Dim xL As String = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim yL As String = (yLoc * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim PtArrow As String
        PtArrow = xL & sp & yL

        Return PtArrow & sp & SMathString(TextX) & sp & LDimen.ToString & sp & _
                    SMathString(LColor)

    End Function


    '----------------------- Retrieve Moment Load Data ----------------
    Public Function GetMLoadData(ByVal arg() As Term, _
                                 ByRef context As Store) As MLoadData
        '
        Dim i As Integer
        Dim j As Integer
        Dim M As Double
        Dim X As Double
        Dim Omsg As String = ""
        Dim Rmsg As String = ""
        '
        '
        Dim rows As Integer = MRow(arg, context)
        ' The counts are read and MPX is sized, one entry per column, before On Error is set, so
        ' failures in these steps reach the caller instead of the handler.
        Dim cols As Integer = MCol(arg, context)
        Dim MPX(cols - 1) As MLoadLocation

        On Error GoTo ErrorHandler
        '
        If rows <> 2 Then
            '
            GetMLoadData.MX = MPX
            ' A wrong row count returns the layout help text as the message, with MX left at its
            ' default entries.
            GetMLoadData.ErrMsg = MLoadMatrixFormat()
            GetMLoadData.ValidData = False
            Exit Function
            '
        End If

        'Get data
        Dim LoadData As String = ModifySeparator(NumericCalculation(arg, context).obj.ToString)

        '   Get system list separator
        Dim Sep As String = DataSeparator()

        ' Remove the Mat( and ) characters
        LoadData = LoadData.Replace("mat(", "")
        ' Drops the last character, the closing parenthesis of mat(...).
        LoadData = Mid$(LoadData, 1, Len(LoadData) - 1)

        'Split load data and compute every entry
        Dim matSPL() = LoadData.Split(Sep(0))
        ' Items are split on the separator's first character and read row by row. The first cols
        ' items are moments and the next cols items are distances, so with 3 columns item i pairs
        ' with item i + 3. Items past index 2·cols - 1 are never read.
        j = 0
        For i = 0 To cols - 1

            ' Entry O-Load (1st rows: Lb-in)
            M = ExtractKipFt(TermsConverter.ToTerms(matSPL(i + 0 * cols)), context, Omsg)

            ' Entry X-Distance (2nd rows: in, ft, m)
            X = ExtractFt(TermsConverter.ToTerms(matSPL(i + 1 * cols)), context, Rmsg)

            '
            With MPX(j)
                .X = X
                .M = M
                ' A zero moment gets Sign 0, which collapses its arrow in GetMArrow.
                .Sign = Math.Sign(M)

            End With
            ' j always equals i. Each entry is stored before its messages are checked, so the
            ' first failing column ends the loop with that entry already in MX, and both messages
            ' are joined when both values fail.
            j = j + 1
            '
            If Omsg <> "" Or Rmsg <> "" Then
                '
                GetMLoadData.MX = MPX
                '
                If Omsg <> "" And Rmsg <> "" Then
                    GetMLoadData.ErrMsg = " │" & Omsg & "! │" & Rmsg & "!"
                ElseIf Omsg <> "" Then
                    GetMLoadData.ErrMsg = " │" & Omsg & "!"
                Else
                    GetMLoadData.ErrMsg = " │" & Rmsg & "!"
                End If
                '
                GetMLoadData.ValidData = False
                '
                Exit Function
                '
            End If
        Next
        '
        GetMLoadData.MX = MPX
        GetMLoadData.ErrMsg = ""
        GetMLoadData.ValidData = True
        '
        Exit Function
        '
ErrorHandler:
        '
        If Err.Number = 5 Then
            ' Error 5 is reported as non-numeric input, and any other runtime error passes on its
            ' own description. In both cases MX is returned as filled so far.
            GetMLoadData.MX = MPX
            GetMLoadData.ErrMsg = " │Load Data Matrix:  Invalid Non-NUMERIC input detected!"
            GetMLoadData.ValidData = False
        Else
            ' Any other error reports its own text.
            GetMLoadData.MX = MPX
            GetMLoadData.ErrMsg = " │Load Data Matrix:  " & Err.Description
            GetMLoadData.ValidData = False
        End If

        '
    End Function

    ' Validate input for M-Load
    Public Function MLoadMatrixFormat() As String

        '
        ' Load type:    Moment Load
        ' Units:        Moment: lb-in, kip-in, n-m; X-Distance: in, ft, m
        '
        Dim row(3) As String
        ' Builds the help text returned when the load matrix does not have two rows: two heading
        ' lines, then the four drawn rows joined by line feeds.
        Dim Msg As String = ""

        row(0) = " ┌                          ┐"
        row(1) = " │ M1 M2 M3 M4 M5 M6 ... Mn │"
        row(2) = " │ x1 x2 x3 x4 x5 x6 ... xn │"
        row(3) = " └                          ┘"

        For i = 0 To UBound(row)
            If Msg = "" Then
                Msg = row(i)
            Else
                Msg = Msg & ControlChars.Lf & row(i)
            End If
        Next

        MLoadMatrixFormat = " M-Load matrix shall consist of 2 rows" & ControlChars.Lf & _
            " and shall be arranged as shown: " & ControlChars.Lf & _
                Msg


    End Function


End Module
