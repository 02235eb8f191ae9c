Module zentarelGauss
    'Gaussian Elimination Sub
    Public Sub BW_ModGaussElim(ByRef gStiff(,) As Double, ByRef Defl() As Double, ByVal Force() As Double, ByVal n As Integer)
        Dim i As Integer = 1, j As Integer = 1, p As Integer
        Dim Temp As Double
        Dim k As Integer

        'Save forces in the last column of the global stiffness matrix
        For i = 1 To n
            ' Arrays are indexed from 1. gStiff needs a column n + 1 for the right-hand side, and
            ' the solution later replaces that column.
            gStiff(i, n + 1) = Force(i)
        Next i

        'Reduce the global stiffness matrix by applying pivoting
        'Exchange rows to put the largest element at the top row except the last element
        For j = 1 To n - 1
            ' This flag is not cleared here. Once it is set, the jump skips back substitution and
            ' leaves Defl unwritten.
            If ZentarelCalcs.AnalysisError Then GoTo ExitSub
            p = j
            ' Partial pivoting picks the row with the largest absolute value in column j, from row
            ' j down, to limit rounding growth.
            Temp = Math.Abs(gStiff(j, j))
            For i = j + 1 To n
                'Check for is there is larger element at that column
                If Math.Abs(gStiff(i, j)) > Temp Then
                    Temp = Math.Abs(gStiff(i, j))
                    p = i
                End If
            Next i

            'if the first element is the largest one do nothing
            If p = j Then
                GoTo ExchangRows
            Else
                'Exchange rows here
                For k = j To n + 1
                    Temp = gStiff(j, k)
                    gStiff(j, k) = gStiff(p, k)
                    gStiff(p, k) = Temp
                Next k
            End If
ExchangRows:
            ExRows(gStiff, j, n)
        Next j
        ' A zero last pivot is singular too. After any such error back substitution is skipped.
        If Not ZentarelCalcs.AnalysisError And gStiff(n, n) = 0 Then ErrorFunc()
        If ZentarelCalcs.AnalysisError Then GoTo ExitSub
        BackSub(gStiff, n)

        'Save displacements found in the global vector
        For i = 1 To n
            Defl(i) = gStiff(i, n + 1)
        Next i
ExitSub:
        Return
    End Sub

    Sub ExRows(ByRef gStiff(,) As Double, ByVal k As Integer, ByVal n As Integer)
        Dim RowOperator As Double
        Dim i, j As Integer
        For i = k + 1 To n
            ' After pivoting, a zero pivot means the whole column below it is zero, so the matrix
            ' is singular.
            If gStiff(k, k) = 0 Then
                ErrorFunc()
                Exit Sub
            End If

            'Find the ratio of Akn to Akk
            RowOperator = (gStiff(i, k) / gStiff(k, k))

            'Implement row operations to reduce elements below the pivot to zero
            For j = k + 1 To n + 1
                gStiff(i, j) = gStiff(i, j) - (RowOperator * gStiff(k, j))
            Next j
        Next i
    End Sub

    'Backsubstitution start
    Sub BackSub(ByRef gStiff(,) As Double, ByVal n As Integer)
        Dim i, k As Integer
        Dim sum As Double
        'Backsubstitution start
        gStiff(n, (n + 1)) = gStiff(n, (n + 1)) / gStiff(n, n)

        For k = n - 1 To 1 Step -1
            sum = 0
            For i = k + 1 To n
                sum = sum + (gStiff(k, i) * gStiff(i, n + 1))
            Next i
            gStiff(k, n + 1) = (gStiff(k, (n + 1)) - sum) / gStiff(k, k)
        Next k
    End Sub

    Sub ErrorFunc()
        MsgBox("Structure is unstable - Aborting analysis", MsgBoxStyle.Critical, "modGauss Elimination Error")
        ZentarelCalcs.AnalysisError = True
    End Sub

End Module
