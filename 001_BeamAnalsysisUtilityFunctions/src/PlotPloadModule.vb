' Turns a two-row matrix of concentrated loads and their positions into text plot data. PlotPLoad
' reads the scale and the label prefix, then has GetPLoadData parse and check the matrix. It draws
' one arrow per load with GetPArrow and one label row per load with GetPLabel. The result is
' sys(arrows; labels; fixed matrix; count; 1), or an empty Result carrying the parse message. Each
' load's sign decides which side of the beam line its arrow and label sit on.
Option Strict Off
Option Explicit On
Imports SMath.Manager
Imports SMath.Math.Numeric
Imports SMath.Math
Imports SMath.Math.Computation

Module PlotPloadModule

    Public Structure PlotPLoadResult
        Dim Result As String
        Dim ValidData As Boolean
        Dim ErrMsg As String
    End Structure

    ''' <summary>
    ''' One parsed column: the load P, its position X and Math.Sign(P), which is -1, 0 or 1.
    ''' </summary>
    Public Structure PLoadLocation
        Dim P As Double
        Dim X As Double
        Dim Sign As Integer
    End Structure

    ''' <summary>
    ''' Parse result; PX may be only partly filled when ValidData is False.
    ''' </summary>
    Public Structure PLoadData
        Dim PX() As PLoadLocation
        Dim ErrMsg As String
        Dim ValidData As Boolean
    End Structure


    Public Function PlotPLoad(ByVal LoadData() As Term, _
                                   ByVal LoadPrefix() As Term, _
                                   ByVal PlotScale() As Term, _
                                   ByRef context As Store) As PlotPLoadResult

        Dim PPlotResult As PlotPLoadResult

        '-------------------------------------Plot Scale-------------------------------------

        ' Assign Weight Scale Value
        Dim Scale As Double = NumericCalculation(PlotScale, context).obj.ToDouble

        ' Assign Prefix Value
        Dim Prefix As String = UnSmathString(NumericCalculation(LoadPrefix, context).obj.ToString)

        ' Removes separator characters so the prefix cannot break the label row into extra items.
        Prefix = Prefix.Replace(",", "").Replace(".", "").Replace(";", "")

        '-------------------------------------Load Data-------------------------------------

        Dim index As Integer
        ' The beam line is y = 0; arrow tips rest on it.
        Dim yLoc As Double = 0
        ' Assign Load Data Values
        Dim pxLocation = GetPLoadData(LoadData, context)

        If Not pxLocation.ValidData Then

            PPlotResult.Result = ""
            PPlotResult.ValidData = False
            PPlotResult.ErrMsg = pxLocation.ErrMsg
            Return PPlotResult

        End If


        Dim PArrow As String = ""
        Dim PLabel As String = ""
        Dim PLoadDim As String = ""
        Dim PLoadLoc As String = ""
        Dim Sp As String = DataSeparator()    'Returns system list separator - (;) or (,)

        ' Arrows become separate mat(...) entries, while labels become bare five-item rows for a
        ' single matrix.
        For index = 0 To UBound(pxLocation.PX)

            If PArrow = "" Then
                PArrow = GetPArrow(pxLocation.PX(index).X, yLoc, Scale, pxLocation.PX(index).Sign)
            Else
                PArrow = PArrow & Sp & GetPArrow(pxLocation.PX(index).X, yLoc, Scale, pxLocation.PX(index).Sign)
            End If

            If PLabel = "" Then
                PLabel = GetPLabel(pxLocation.PX(index).X, yLoc, Scale, index + 1, Prefix, pxLocation.PX(index).Sign)
            Else
                PLabel = PLabel & Sp & GetPLabel(pxLocation.PX(index).X, yLoc, Scale, index + 1, Prefix, pxLocation.PX(index).Sign)
            End If

            If PLoadLoc = "" Then
                PLoadLoc = pxLocation.PX(index).X.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                PLoadLoc = PLoadLoc & Sp & pxLocation.PX(index).X.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

        Next

        '---------------- Create Dimensioning -------------

        PLabel = "mat(" & PLabel & Sp & (UBound(pxLocation.PX) + 1).ToString & Sp & "5)"

        ' Fixed 2×2 matrix of ones in the mat(items; rows; cols) layout, placed as the sys entry
        ' after the labels.
        PLoadDim = "mat(1" & Sp & _
            "1" & Sp & "1" & Sp & "1" & _
                        Sp & "2" & Sp & "2)"
        ' Splitting on "mat(" gives occurrences + 1 pieces; n arrows plus the label matrix make i
        ' = n + 2, matching the sys entry count with PLoadDim included. Three loads give i = 5.
        Dim i As Integer = (PArrow & PLabel).Split(New String() {"mat("}, StringSplitOptions.None).Length

        ' Return inputs and results:
        PPlotResult.Result = "sys(" & PArrow & Sp & _
                 PLabel & Sp & PLoadDim & Sp & (i - 1 + 1).ToString & Sp & "1" & ")"
        PPlotResult.ErrMsg = ""
        PPlotResult.ValidData = True

        Return PPlotResult

    End Function


    ' Create Concentrated Load Arrow Prefix
    Public Function GetPArrow(ByVal xLoc As Double, _
                               ByVal yLoc As Double, _
                               ByVal Scale As Double, _
                               Optional ByVal Sign As Integer = 1) As String

        ' The tail sits at y + Scale and the tip at y, both multiplied by Sign, so a positive load
        ' points down onto the line and a negative one points up from below. The head is Scale/5
        ' tall and Scale/10 wide. For x 4, y 0, Scale 1, Sign 1 the points are tail (4, 1), tip
        ' (4, 0) and head corners (3.95, 0.2) and (4.05, 0.2).
        Dim sp As String = DataSeparator()  'Returns System Lists Separator

        Dim pt1 As String = (xLoc).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & ((yLoc * Sign) + _
                        (Scale * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pt2 As String = (xLoc).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & ((yLoc * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture)

        Dim pt3 As String = ((xLoc - (Scale / 20)) * 1).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & _
                 (((yLoc * Sign) + (Scale * Sign / 5)) * 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pt4 As String = (xLoc).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & ((((yLoc * Sign) + (Scale * Sign / 5)) * 1)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim pt5 As String = ((xLoc + (Scale / 20)) * 1).ToString(System.Globalization.CultureInfo.InvariantCulture) & sp & (((yLoc * Sign) + (Scale * Sign / 5)) * 1).ToString(System.Globalization.CultureInfo.InvariantCulture)

        ' The order draws the shaft from the tail down to the head base, then the closed head
        ' triangle pt4-pt3-pt2-pt5-pt4, giving 6 rows of x, y. With Sign 0 and yLoc 0 every y
        ' value is 0.
        Return "mat(" & pt1 & sp & pt4 & sp & pt3 & sp & _
                pt2 & sp & pt5 & sp & pt4 & sp & "6" & sp & _
                "2)"
    End Function

    ' Create Concentrated Load Label Prefix
    Public Function GetPLabel(ByVal xLoc As Double, _
                               ByVal yLoc As Double, _
                               ByVal Scale As Double, _
                               ByVal Index As Integer, _
                               ByVal Prefix As String, _
                                Optional ByVal Sign As Integer = 1) As String

        ' Places the label at the arrow's tail, (y + Scale)·Sign, so it follows the load's side.
        ' It returns five bare items: x, y, text, size 10 and color.
        Dim sp As String = DataSeparator()  'Returns System Lists Separator
        Dim TextX As String = Prefix & Index

        Dim LDimen As Integer = 10
        Dim LColor As String = "blue"
        Dim xL As String = xLoc.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim yL As String = ((yLoc * Sign) + (Scale * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim PtArrow As String
        '
        PtArrow = xL & sp & yL
        Return PtArrow & sp & SMathString(TextX) & sp & LDimen.ToString & sp & _
                    SMathString(LColor)

    End Function

    '----------------------- Retrieve Concentrated Load Data ----------------
    Public Function GetPLoadData(ByVal arg() As Term, _
                                 ByRef context As Store) As PLoadData
        '
        Dim i As Integer
        Dim j As Integer
        Dim P As Double
        Dim X As Double
        Dim Pmsg As String = ""
        Dim Rmsg As String = ""
        '
        '
        Dim rows As Integer = MRow(arg, context)
        ' Counts are read and PX is sized before On Error is set, so failures in these steps go to
        ' the caller.
        Dim cols As Integer = MCol(arg, context)
        Dim PX(cols - 1) As PLoadLocation

        On Error GoTo ErrorHandler
        '
        If rows <> 2 Then
            '
            GetPLoadData.PX = PX
            ' A row count other than 2 returns the layout help text as the message.
            GetPLoadData.ErrMsg = PLoadMatrixFormat()
            GetPLoadData.ValidData = False
            Exit Function
            '
        End If

        'Get data
        Dim LoadData As String = ModifySeparator(NumericCalculation(arg, context).obj.ToString)

        '   Get system list separator
        Dim Sep As String = DataSeparator()

        ' Remove the Mat( and ) characters
        LoadData = LoadData.Replace("mat(", "")
        ' Removes the closing parenthesis left after "mat(" is stripped.
        LoadData = Mid$(LoadData, 1, Len(LoadData) - 1)

        'Split load data and compute every entry
        Dim matSPL() = LoadData.Split(Sep(0))
        ' Items are split on the first character of the separator and read row by row: loads at
        ' index i, distances at index i + cols. For 2 columns the pairs are items 0 and 2, then
        ' items 1 and 3; any later items are ignored.
        j = 0
        For i = 0 To cols - 1

            ' Entry P-Load (1st rows: kip-GU)
            P = ExtractKip(TermsConverter.ToTerms(matSPL(i + 0 * cols)), context, Pmsg)

            ' Entry X-Distance (2nd rows: ft, m)
            X = ExtractFt(TermsConverter.ToTerms(matSPL(i + 1 * cols)), context, Rmsg)
            '
            With PX(j)
                .X = X
                .P = P
                ' A zero load gets Sign 0, which flattens its arrow and label onto y = 0.
                .Sign = Math.Sign(P)

            End With
            ' j always equals i. Each entry is stored before its messages are checked, so the
            ' first failing column stops the loop and stays in PX.
            j = j + 1
            '
            If Pmsg <> "" Or Rmsg <> "" Then
                '
                GetPLoadData.PX = PX
                '
                If Pmsg <> "" And Rmsg <> "" Then
                    GetPLoadData.ErrMsg = " │" & Pmsg & "! │" & Rmsg & "!"
                ElseIf Pmsg <> "" Then
                    GetPLoadData.ErrMsg = " │" & Pmsg & "!"
                Else
                    GetPLoadData.ErrMsg = " │" & Rmsg & "!"
                End If
                '
                GetPLoadData.ValidData = False
                '
                Exit Function
                '
            End If
        Next
        '
        GetPLoadData.PX = PX
        GetPLoadData.ErrMsg = ""
        GetPLoadData.ValidData = True
        '
        Exit Function
        '
ErrorHandler:
        '
        If Err.Number = 5 Then
            ' Error 5 is reported as non-numeric input, and any other error passes its description
            ' on, with PX as filled so far.
            GetPLoadData.PX = PX
            GetPLoadData.ErrMsg = " │Load Data Matrix:  Invalid Non-NUMERIC input detected!"
            GetPLoadData.ValidData = False
        Else
            ' Any other error reports its own text.
            GetPLoadData.PX = PX
            GetPLoadData.ErrMsg = " │Load Data Matrix:  " & Err.Description
            GetPLoadData.ValidData = False
        End If

        '
    End Function

    ' Validate input for Concentrated Load
    Public Function PLoadMatrixFormat() As String

        ' Load type:    Point Load
        ' Units:        Load: kip-GU, kN; Distance: ft, m
        '
        Dim row(3) As String
        ' Assembles the help text for a matrix that lacks exactly two rows: two heading lines,
        ' then the four drawn rows joined by line feeds.
        Dim Msg As String = ""

        row(0) = " ┌                          ┐"
        row(1) = " │ P1 P2 P3 P4 P5 P6 ... Pn │"
        row(2) = " │ x1 x2 x3 x4 x5 x6 ... xn │"
        row(3) = " └                          ┘"

        For i = 0 To UBound(row)
            If Msg = "" Then
                Msg = row(i)
            Else
                Msg = Msg & ControlChars.Lf & row(i)
            End If
        Next

        PLoadMatrixFormat = " P-Load matrix shall consist of 2 rows" & ControlChars.Lf & _
            " and shall be arranged as shown: " & ControlChars.Lf & _
                Msg


    End Function

End Module
