' Holds one span's length, position and stiffness terms, and a straight line between the
' deflections of its two end piers. AssignDisplacements reads the global Piers entries ID and ID +
' 1, and Deflection evaluates that line at x measured from the left end.
Imports SMath.Manager
Imports SMath.Math.Symbolic

Public Class clsSpan

    Public L As Double
    Public L1 As Double
    Public L2 As Double
    Public EI As Double
    Public ID As Integer
    Public EI_L As Double
    Public EI_L2 As Double
    Public EI_L3 As Double
    Public IsExtSpan As Boolean
    Public CantileverEnd As Boolean
    Public Slope As Double
    Public LDefl, RDefl As Double
    Public Sub Initialize(ByVal SpanNo As Integer, ByVal Length As Double, ByVal xStart As Double, ByVal Stiff As Double, ByVal SpanCnt As Integer, ByVal LEnd As Integer, ByVal REnd As Integer)
        ID = SpanNo
        L = Length
        L1 = xStart
        L2 = L1 + L
        EI = Stiff
        If L > 0 Then
            EI_L = EI / L
            EI_L2 = EI / L ^ 2
            EI_L3 = EI / L ^ 3
        Else
            EI_L = 0
            EI_L2 = 0
            EI_L3 = 0
        End If
        ' When SpanCnt is 1, both tests run and the right-end test decides.
        If ID = 1 Then CantileverEnd = LEnd = FreeEND
        If ID = SpanCnt Then CantileverEnd = REnd = FreeEND
    End Sub

    ''' <summary>
    ''' Returns at once for a cantilever end, leaving the earlier values. Under Foundation, a
    ''' nonzero Settlement replaces a pier's deflection. For example, left 0 and right -0.02 over L
    ''' = 4 give Slope -0.005.
    ''' </summary>
    Public Sub AssignDisplacements()
        If CantileverEnd Then Return
        Me.LDefl = Piers(Me.ID).Defl
        Me.RDefl = Piers(Me.ID + 1).Defl
        If AnalysisOption = AnalysisOptions.Foundation Then
            If Piers(Me.ID).Settlement Then Me.LDefl = Piers(Me.ID).Settlement
            If Piers(Me.ID + 1).Settlement Then Me.RDefl = Piers(Me.ID + 1).Settlement
        End If
        Me.Slope = (Me.RDefl - Me.LDefl) / Me.L
    End Sub

    Public Function Deflection(ByVal x As Double) As Double

        Return Me.LDefl + Me.Slope * x
    End Function
End Class
