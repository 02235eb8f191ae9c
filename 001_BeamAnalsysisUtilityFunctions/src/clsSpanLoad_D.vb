' Computes fixed-end reactions and end moments for one load on one span, then gives shear, moment,
' deflection and slope at x measured from the left end. Initialize must run first, because it
' reads L and EI from the global Spans and fills RL, RR, ML and MR, which every other method
' builds on. Shear0 and Moment0 add the load's own effect to RL and ML. Displ0 and Rotation0
' mostly integrate that moment over EI, while imposed rotations and displacements use cubic shapes
' in Wa.
Imports SMath.Manager
Imports SMath.Math.Symbolic

Public Class clsSpanLoad_D

    Public SpanNo As Integer
    Public Typ As Integer
    Public Wa As Double
    Public Wb As Double
    Public La As Double
    Public Lb As Double
    Public Lp As Double
    Public p As Double
    Public L As Double
    Public Area_M As Double
    Public L_M As Double
    Public RL As Double
    Public RR As Double
    Public ML As Double
    Public MR As Double
    Public wRate As Double
    Public Slope As Double

    ''' <summary>
    ''' For a point load with Wa = 10 at La = 5 on a span with L = 10: RL = -10*25*20/1000 = -5, RR
    ''' = -10+5 = -5, and ML = MR = 10*5*25/100 = 12.5. Only POINT and Linear set p.
    ''' </summary>
    Public Sub Initialize(ByVal SpanNum As Integer, ByVal LoadType As Integer, ByVal Wa1 As Double, ByVal Wb1 As Double, ByVal La1 As Double, ByVal Lb1 As Double)
        SpanNo = SpanNum
        L = Spans(SpanNo).L
        Dim EI As Double = Spans(SpanNo).EI
        Typ = LoadType
        Wa = Wa1
        Wb = Wb1
        La = La1
        Lb = Lb1


        Select Case Typ
            Case POINT
                p = Wa
                RL = -Wa * (L - La) ^ 2 * (L + 2 * La) / L ^ 3
                RR = -Wa - RL
                ML = Wa * La * (L - La) ^ 2 / L ^ 2
                MR = Wa * La ^ 2 * (L - La) / L ^ 2
            Case MOMENT
                RL = 6 * Wa * La * (L - La) / L ^ 3
                RR = -RL
                ML = Wa * (L ^ 2 - 4 * L * La + 3 * La ^ 2) / L ^ 2
                MR = -Wa * (3 * La ^ 2 - 2 * L * La) / L ^ 2
            Case Linear
                ' An empty or reversed range returns before p, RL, RR, ML and MR are set, so on a
                ' fresh instance they stay 0.
                If Lb <= La Then wRate = 0 : Exit Sub
                wRate = (Wb - Wa) / (Lb - La)
                ' Lp is the trapezoid centroid, La + (Lb-La)*(Wa+2Wb)/(3(Wa+Wb)), and a uniform
                ' load puts it at the midpoint.
                Lp = La + (Lb - La) * (1 + Wb / (Wa + Wb)) / 3
                p = (Wa + Wb) * (Lb - La) / 2
                ' For a uniform w = 2 over a whole span with L = 6 (wRate = 0), this gives RL =
                ' -6, RR = -12+6 = -6, and ML = 2*36/12 = 6. MR then also comes to 6.
                RL = -(Wa * (L - La) ^ 3 * (L + La) - Wb * (L - Lb) ^ 3 * (L + Lb)) / 2 / L ^ 3 - wRate / 20 / L ^ 3 * ((L - La) ^ 4 * (3 * L + 2 * La) - (L - Lb) ^ 4 * (3 * L + 2 * Lb))
                RR = -p - RL
                ML = (Wa * (L - La) ^ 3 * (L + 3 * La) - Wb * (L - Lb) ^ 3 * (L + 3 * Lb)) / 12 / L ^ 2 + wRate / 60 / L ^ 2 * ((L - La) ^ 4 * (2 * L + 3 * La) - (L - Lb) ^ 4 * (2 * L + 3 * Lb))
                ' MR is the moment at x = L built from RL, ML and the load, with the part past Lb
                ' subtracted.
                MR = RL * L + ML + Wa * (L - La) ^ 2 / 2 + wRate * (L - La) ^ 3 / 6 - Wb * (L - Lb) ^ 2 / 2 - wRate * (L - Lb) ^ 3 / 6
            Case Rotation
                RL = Wa * 6 * EI / L ^ 2
                RR = -RL
                ' La = 0 selects the left end, giving ML = -4*EI*Wa/L and MR = 2*EI*Wa/L; any
                ' other La swaps the factors 2 and 1.
                ML = -Wa * 2 * EI / L * IIf(La = 0, 2, 1)
                MR = Wa * 2 * EI / L * IIf(La = 0, 1, 2)
            Case DISPLACEMENT
                RL = Wa * 12 * EI / L ^ 3 * IIf(La = 0, 1, -1)
                RR = -RL
                ML = -Wa * 6 * EI / L ^ 2 * IIf(La = 0, 1, -1)
                MR = -ML

        End Select

    End Sub

    ''' <summary>
    ''' MOMENT, Rotation and DISPLACEMENT add no transverse force, so their shear stays RL along the
    ''' whole span.
    ''' </summary>
    Public Function Shear0(ByVal x As Double) As Double
        Dim x1, S As Double
        Select Case Me.Typ
            Case POINT
                x1 = x - Me.La
                If x1 < 0 Then
                    S = Me.RL
                ElseIf x1 > 0 Then
                    S = Me.RL + Me.p
                ElseIf x1 = 0 Then
                    ' Exactly at the load, a load at x = 0 counts as passed and one at L does not.
                    ' A load inside the span counts only under the Beam option.
                    Select Case Me.La
                        Case 0
                            S = Me.RL + Me.Wa
                        Case Me.L
                            S = Me.RL
                        Case Else
                            S = Me.RL + IIf(AnalysisOption = AnalysisOptions.Beam, Me.Wa, 0)
                    End Select
                End If
            Case Linear

                Select Case x
                    Case Is <= Me.La
                        S = RL
                    Case Is >= Me.Lb
                        S = Me.RL + Me.p
                    Case Else
                        ' The added term is the trapezoid area up to x. With Wa = 2, wRate = 1 and
                        ' x-La = 2, it is (2+1)*2 = 6.
                        S = Me.RL + (Me.Wa + Me.wRate * (x - Me.La) / 2) * (x - Me.La)
                End Select
            Case MOMENT, Rotation, DISPLACEMENT
                S = Me.RL
        End Select
        Shear0 = S
    End Function


    Public Function Moment0(ByVal x As Double) As Double
        Dim M As Double
        Select Case Me.Typ
            Case Linear
                Select Case x
                    Case Is <= Me.La
                        M = Me.ML + Me.RL * x
                    Case Is >= Me.Lb
                        ' Beyond Lb the load acts as its resultant p at the centroid Lp. p*Lp is
                        ' written as p*La + (Lb-La)^2*(Wa+2Wb)/6, which holds when p is 0 too; an
                        ' empty load (Lb <= La) adds nothing.
                        M = Me.ML + Me.RL * x + Me.p * (x - Me.La) - If(Me.Lb > Me.La, (Me.Lb - Me.La) ^ 2 * (Me.Wa + 2 * Me.Wb) / 6, 0)
                    Case Else
                        M = Me.ML + Me.RL * x + Me.Wa * (x - Me.La) ^ 2 / 2 + Me.wRate * (x - Me.La) ^ 3 / 6
                End Select
            Case POINT
                M = Me.ML + Me.RL * x + IIf(x <= Me.La, 0, Me.Wa * (x - Me.La))
            Case MOMENT
                ' With La = 0 the function returns 0 for every x. Otherwise the moment drops by Wa
                ' once x passes La.
                If Me.La = 0 Then
                    M = 0
                Else
                    M = Me.ML + Me.RL * x + IIf(x <= Me.La, 0, -Me.Wa)
                End If
            Case Rotation, DISPLACEMENT
                M = Me.ML + Me.RL * x
        End Select
        Moment0 = M
    End Function

    ''' <summary>
    ''' Most cases integrate the moment twice over the span's EI, starting from zero slope and zero
    ''' deflection at x = 0. Linear loads past Lb instead work from the right end, using MR and RR
    ''' with L - x.
    ''' </summary>
    Public Function Displ0(ByVal x As Double) As Double
        Dim D As Double
        Select Case Me.Typ
            Case POINT
                D = (0.5 * Me.ML * x ^ 2 + Me.RL * (x ^ 3) / 6 + Me.Wa * IIf(x <= Me.La, 0, (x - Me.La) ^ 3) / 6) / Spans(Me.SpanNo).EI
            Case MOMENT
                D = (Me.ML * x ^ 2 / 2 + Me.RL * x ^ 3 / 6 - 0.5 * Me.Wa * (IIf(x <= Me.La, 0, x - Me.La)) ^ 2) / Spans(Me.SpanNo).EI
            Case Linear
                Select Case x
                    Case Is <= Me.La
                        D = (Me.ML * x ^ 2 / 2 + Me.RL * x ^ 3 / 6) / Spans(Me.SpanNo).EI
                    Case Is >= Me.Lb
                        D = (Me.MR * (Me.L - x) ^ 2 / 2 + Me.RR * (Me.L - x) ^ 3 / 6) / Spans(Me.SpanNo).EI
                    Case Else
                        D = (Me.ML * x ^ 2 / 2 + Me.RL * x ^ 3 / 6 + Me.Wa * (x - Me.La) ^ 4 / 24 + Me.wRate * (x - Me.La) ^ 5 / 120) / Spans(Me.SpanNo).EI
                End Select
            ' These shapes are scaled by Wa with no EI. For DISPLACEMENT with La = 0, the points x
            ' = 0, L/2 and L give Wa, Wa/2 and 0.
            Case Rotation
                If Me.La = 0 Then
                    D = Me.Wa * (x - 2 * x ^ 2 / Me.L + x ^ 3 / Me.L ^ 2)
                Else
                    D = Me.Wa * (-x ^ 2 / Me.L + x ^ 3 / Me.L ^ 2)
                End If
            Case DISPLACEMENT
                If Me.La = 0 Then
                    D = Me.Wa * (1 - 3 * (x / Me.L) ^ 2 + 2 * (x / Me.L) ^ 3)
                Else
                    D = Me.Wa * (3 * (x / Me.L) ^ 2 - 2 * (x / Me.L) ^ 3)
                End If
        End Select
        Displ0 = D
    End Function

    Public Function Rotation0(ByVal x As Double) As Double
        ' Returns the slope of the deflected beam centerline
        Dim Rot As Double
        Select Case Me.Typ
            Case POINT
                Rot = (Me.ML * x + 0.5 * Me.RL * x ^ 2 + 0.5 * Me.Wa * (IIf(x <= Me.La, 0, ((x - Me.La) ^ 2)))) / Spans(Me.SpanNo).EI
            Case MOMENT
                Rot = (Me.ML * x + 0.5 * Me.RL * x ^ 2 - Me.Wa * IIf(x <= Me.La, 0, x - Me.La)) / Spans(Me.SpanNo).EI
            Case Linear
                Select Case x
                    Case Is <= Me.La
                        Rot = (Me.ML * x + 0.5 * Me.RL * x ^ 2) / Spans(Me.SpanNo).EI
                    Case Is >= Me.Lb
                        ' This is the x-derivative of the right-end form in Displ0, which is why
                        ' the (L - x) terms carry minus signs.
                        Rot = (-Me.MR * (Me.L - x) - 0.5 * Me.RR * (Me.L - x) ^ 2) / Spans(Me.SpanNo).EI
                    Case Else
                        Rot = (Me.ML * x + 0.5 * Me.RL * x ^ 2 + Me.Wa * ((x - Me.La) ^ 3) / 6 + Me.wRate * ((x - Me.La) ^ 4) / 24) / Spans(Me.SpanNo).EI
                End Select
            Case Rotation
                If Me.La = 0 Then
                    Rot = Me.Wa * (1 - 4 * x / Me.L + 3 * x ^ 2 / Me.L ^ 2)
                Else
                    Rot = Me.Wa * (-2 * x / Me.L + 3 * x ^ 2 / Me.L ^ 2)
                End If
            Case DISPLACEMENT
                If Me.La = 0 Then
                    Rot = Me.Wa * (-6 * x / Me.L ^ 2 + 6 * x ^ 2 / Me.L ^ 3)
                Else
                    Rot = Me.Wa * (6 * x / Me.L ^ 2 - 6 * x ^ 2 / Me.L ^ 3)
                End If
        End Select
        Rotation0 = Rot
    End Function

    Private Sub Sort_Arr(ByRef InOutData() As Double)
        On Error Resume Next  ' in case the array passed is empty or Nothing 

        Dim I As Long
        Dim J As Long
        Dim TempData As Object
        Dim IFirst As Long
        Dim ILast As Long

        ' Get the array bounds.
        IFirst = LBound(InOutData)
        ILast = UBound(InOutData)

        ' We just do a simple bubble sort.
        For I = IFirst To ILast
            For J = I + 1 To ILast
                If InOutData(I) > InOutData(J) Then
                    TempData = InOutData(I)
                    InOutData(I) = InOutData(J)
                    InOutData(J) = TempData
                End If
            Next J
        Next I

    End Sub


    Private Sub xxSort_Arr(ByVal Arr() As Double)
        Dim i As Integer, J As Integer
        Dim NewValue As Double
        Dim UpperLim As Integer

        ' Get upper limit of array.
        UpperLim = UBound(Arr)

        ' Set value of second variable to value of next number.
        For i = 2 To UpperLim
            NewValue = Arr(i)

            ' Set index for inner loop.
            J = i - 1

            ' Enter the following loop if index is greater than 0 and 
            ' Arr (J) is greater than the value of the second variable.
            Do While J > 0 And Arr(J) > NewValue

                ' Set next array element to value of current element.
                Arr(J + 1) = Arr(J)

                ' Decrement index by 1.
                J = J - 1

                ' Prevent index from becoming less than zero.
                If J = 0 Then Exit Do
            Loop
            ' Set array element Arr(J) equal to value 
            ' of second variable in the algorithm.
            Arr(J + 1) = NewValue
        Next

    End Sub


End Class
