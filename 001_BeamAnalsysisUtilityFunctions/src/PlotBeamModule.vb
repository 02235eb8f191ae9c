' Builds the text plot data for a bare beam. PlotBeam checks the span and the plot scale, then
' returns either an empty Result with a message or sys(outline; zero matrix; 2; 1). The outline
' from GetBeamOutline is a closed rectangle as tall as the plot scale. PlotBeam passes Sign -1, so
' the rectangle lies below y = 0. Every list uses DataSeparator's separator and every number is
' written in invariant culture, so the text does not depend on the locale's decimal mark.
Option Strict Off
Option Explicit On
Imports SMath.Manager
Imports SMath.Math.Numeric
Imports SMath.Math
Imports SMath.Math.Symbolic
Imports SMath.Math.Computation

Module PlotBeamModule

    Public Structure PlotBeamResult
        Dim Result As String
        Dim ValidData As Boolean
        Dim ErrMsg As String
    End Structure


    ''' <summary>
    ''' The span is checked before the scale, and each failed check returns at once, so only the
    ''' first bad input is reported.
    ''' </summary>
    Public Function PlotBeam(ByVal BeamSpan() As Term, _
                             ByVal PlotScale() As Term, _
                             ByRef context As Store) As PlotBeamResult

        Dim SplineInfo As String = ""
        Dim TrussInfo As String = ""
        Dim Sep As String = DataSeparator()    'Returns system list separator - (;) or (,)

        '------------------ Lenght Value --------------------
        If Not IsSpanValid(BeamSpan, context) Then

            PlotBeam.Result = ""
            PlotBeam.ValidData = False
            PlotBeam.ErrMsg = "Invalid Beam Span Input!"
            Exit Function

        End If


        '------------------ Plot Scale ---------------------
        If Not IsSpanValid(PlotScale, context) Then

            PlotBeam.Result = ""
            PlotBeam.ValidData = False
            PlotBeam.ErrMsg = "Invalid Plot Scale Input!"
            Exit Function

        End If

        '------------------- Computation --------------------

        Dim xLabel As String = ""
        Dim Length As Double = ExtractFt(BeamSpan, context, xLabel)
        Dim Scale As Double

        Scale = NumericCalculation(PlotScale, context).obj.ToDouble

        TrussInfo = GetBeamOutline(Length, 0, Scale, -1)

        ' Four zeros followed by row and column counts of 2, the same mat(items; rows; cols)
        ' layout GetBeamOutline uses.
        SplineInfo = "mat(0" & _
                Sep & "0" & Sep & "0" & Sep & "0" & Sep & "2" & Sep & "2)"

        'Return inputs and results:
        PlotBeam.Result = "sys(" & TrussInfo & Sep & _
                SplineInfo & Sep & 2 & Sep & "1)"
        PlotBeam.ValidData = True
        PlotBeam.ErrMsg = ""
        Exit Function

    End Function


    ''' <summary>
    ''' Returns five x, y rows, the first corner repeated last to close the rectangle. With Length
    ''' 10, yLoc 0, Scale 0.5 and Sign -1, the x values run 0, 0, 10, 10, 0 and the y values run
    ''' -0.5, 0, 0, -0.5, -0.5. Sign only mirrors the y values.
    ''' </summary>
    Public Function GetBeamOutline(ByVal xLength As Double, _
                                   ByVal yLoc As Double, _
                                   ByVal Scale As Double, _
                                   Optional ByVal Sign As Integer = 1) As String

        Dim Sp As String = DataSeparator()      'Returns System Lists Separator
        Dim lowY = (yLoc * Sign).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim upY = (((yLoc * Sign) + (Scale * Sign)).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Dim xL = xLength.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim SignTxt = Sign.ToString()
        Dim p1 As String = "0" & Sp & (upY)
        Dim p2 As String = "0" & Sp & (lowY)
        Dim p3 As String = (xL) & Sp & (lowY)
        Dim p4 As String = (xL) & Sp & (upY)
        Dim p5 As String = p1

        Return "mat(" & p1 & Sp & p2 & Sp & p3 & Sp & p4 & Sp & p5 & Sp & "5" & Sp & "2)"

    End Function


End Module
