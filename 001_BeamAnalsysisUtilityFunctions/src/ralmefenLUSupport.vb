''' <summary>
''' Merges and sorts 0-based Double arrays of coordinates: Combine_arr appends one array to another,
''' Clean_Arr drops near-duplicate values, and both use Sort_Arr for ascending order.
''' </summary>
Module ralmefenLUSupport
    'works with 0-based arrays
    Sub Sort_Arr(ByRef InOutData() As Double)
        'Prostoy puzyr'k, it may be ineffective 
        On Error Resume Next
        Dim i As Long, j As Long, TT
        TT = 0
        ' Exchange sort: each outer pass swaps smaller later values into slot i, so afterwards
        ' InOutData(i) holds the smallest remaining value.
        For i = LBound(InOutData) To UBound(InOutData)
            For j = i + 1 To UBound(InOutData)
                If InOutData(i) > InOutData(j) Then
                    TT = InOutData(i)
                    InOutData(i) = InOutData(j)
                    InOutData(j) = TT
                End If
            Next
        Next i
    End Sub

    'works with 0-based arrays
    'creates and returns combined and sorted array c
    Sub Combine_arr(ByVal a() As Double, ByVal b() As Double, ByRef c() As Double)
        Dim i As Integer, i0 As Integer, j0 As Integer
        i0 = UBound(a)
        j0 = UBound(b)
        c = a
        ' ReDim Preserve builds a new array, so a is left unchanged; a with UBound 2 and b with
        ' UBound 1 give c with UBound 4, with b landing in c(3) and c(4).
        ReDim Preserve c(i0 + 1 + j0)
        For i = 0 To j0
            c(i0 + 1 + i) = b(i)
        Next i
        Call Sort_Arr(c)
    End Sub

    'works with 0-based arrays
    Sub Clean_Arr(ByRef Arr() As Double)
        'removes close points from the list of relative coordinates.

        Sort_Arr(Arr)
        Dim i As Long
        ' Of each pair closer than 0.0000005, the smaller value becomes the marker 100000000, and
        ' the next sort moves every marker to the end; {0, 0.0000001, 2} ends as {0.0000001, 2}.
        For i = LBound(Arr) To UBound(Arr) - 1
            If Math.Abs(Arr(i) - Arr(i + 1)) < 0.0000005 Then Arr(i) = 100000000
        Next i

        Sort_Arr(Arr)

        ' The array is cut just before the first marker, so any input value above 99999999 is
        ' dropped too.
        For i = LBound(Arr) To UBound(Arr)
            If Arr(i) > 99999999 Then
                ReDim Preserve Arr(i - 1)
                Exit Sub
            End If
        Next i
    End Sub

    Sub XXXSort_Arr(ByVal Arr() As Double)
        'Quick insertion sort

        Dim i As Long, j As Long, Value As Double
        For i = 2 To UBound(Arr)
            Value = Arr(i)
            j = i - 1
            Do While j > 0 And Arr(j) > Value
                Arr(j + 1) = Arr(j)
                j = j - 1
                If j = 0 Then Exit Do
            Loop
            Arr(j + 1) = Value
        Next i
    End Sub

    Sub xxxCombine_arr(ByVal a() As Double, ByVal b() As Double, ByRef c() As Double)
        ReDim c(UBound(a) + UBound(b) - LBound(a) - LBound(b) + 2)
        Dim i As Integer, j As Integer


        For i = LBound(a) To UBound(a)
            c(i) = a(LBound(a) + i - 1)
        Next i
        For j = LBound(b) To UBound(b)
            c(i) = b(j)
            i = i + 1
        Next j
        Clean_Arr(c)
    End Sub
End Module
