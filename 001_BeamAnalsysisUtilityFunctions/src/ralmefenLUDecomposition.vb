''' <summary>
''' All routines here use 1-based indexing; element 0 of every array is left unused.
''' </summary>
Module ralmefenLUDecomposition

    Private Const TINY As Double = 1.0E-20

    'Given a matrix a(n x n), this routine replaces it by the LU decomposition of a row-wise
    'permutation of itself.
    'The method is given in Numerical Recipes
    Public Sub LuDcmp(ByVal a As Double(,), ByVal n As Integer, ByVal Indx() As Integer, ByVal d As Double)

        'Input:  a(1 to n, 1 to n;
        'Output: a(1 to  n x n) - returns the LU decomposition of its input matrix
        'indx    - A records row permutations,
        'd       = +1 if there is an even number of row interchanges, -1 for odd
        Dim i As Integer, imax As Integer, j As Integer, k As Integer
        Dim big As Double, dummy As Double, Sum As Double, temp As Double, vv() As Double

        ' n is re-read from the matrix, so a must be dimensioned with rows and columns 1 to n.
        n = UBound(a, 1) 'the same
        ReDim vv(n)
        d = 1
        'Loop over rows to get the implicit scaling info
        For i = 1 To n
            big = 0
            For j = 1 To n
                temp = Math.Abs(a(i, j))
                If temp > big Then big = temp
            Next j
            If big = 0 Then
                MsgBox("Singular matrix in routine LuDcmp")
                ' The error stops the solve, so no back substitution runs on a half-built decomposition.
                Err.Raise(5012, "LuDcmp", "Singular matrix in routine LuDcmp")
            End If
            ' Implicit scaling: each pivot candidate is judged relative to its row's largest
            ' entry. A row whose largest magnitude is 250 gets scale 0.004.
            vv(i) = 1 / big 'save the scaling
        Next i
        'Loop over columns (Crout's method, equation (2.3.12))
        For j = 1 To n
            For i = 1 To j - 1
                Sum = a(i, j)
                For k = 1 To i - 1
                    Sum = Sum - a(i, k) * a(k, j)
                Next k
                a(i, j) = Sum
            Next i
            big = 0 ' beginnig the search for the largest pivot
            For i = j To n
                Sum = a(i, j)
                For k = 1 To j - 1
                    Sum = Sum - a(i, k) * a(k, j)
                Next k
                a(i, j) = Sum
                dummy = vv(i) * Math.Abs(Sum)
                'is the figure of merit for the pivot better than the best so far?
                If dummy >= big Then
                    big = dummy
                    imax = i
                End If
            Next i
            'Do we need to interchange rows?
            'Yes, do so...
            If j <> imax Then
                For k = 1 To n
                    dummy = a(imax, k)
                    a(imax, k) = a(j, k)
                    a(j, k) = dummy
                Next k
                d = -d 'change parity of d
                ' The scale factor moves with the row now at imax. Row j's old factor is not
                ' needed again.
                vv(imax) = vv(j)
            End If
            ' Indx(j) records which row was swapped into position j. LuBksb replays these swaps in
            ' order, so it must get the Indx from the same decomposition.
            Indx(j) = imax
            'If the pivot element is zero the matrix is singular (at least to the precision of the algorithm)
            'For some purposes you can replace zero by something tiny then.
            If j <> n Then
                ' Dividing by the pivot turns the entries below it into the L factor. L's unit
                ' diagonal is implicit and never stored.
                dummy = 1 / a(j, j)
                For i = j + 1 To n
                    a(i, j) = a(i, j) * dummy
                Next i
            End If
        Next j
    End Sub

    'Solves the set of n linear equations A*X = b. Here a(1 to n,1 to n) comes in not
    'as A but as its LU decomposition determined by the routine LuDcmp.
    Public Sub LuBksb(ByVal a As Double(,), ByVal n As Integer, ByVal Indx() As Integer, ByVal b() As Double)
        Dim ii As Integer, i As Integer, j As Integer, ip As Integer
        Dim Sum As Double
        ii = 0
        'Forward substitution
        For i = 1 To n
            ip = Indx(i)
            Sum = b(ip)
            ' The permutation is undone as the loop goes: b(ip) is read before b(i) is copied over
            ' it.
            b(ip) = b(i)
            ' ii marks the first nonzero right-hand side entry, so leading zero entries skip the
            ' inner sum.
            If ii <> 0 Then
                For j = ii To i - 1
                    Sum = Sum - a(i, j) * b(j)
                Next j
            ElseIf Sum <> 0 Then
                ii = i 'non zero element was found
            End If
            b(i) = Sum
        Next i
        'Backward substitution
        For i = n To 1 Step -1
            Sum = b(i)
            For j = i + 1 To n
                Sum = Sum - a(i, j) * b(j)
            Next j
            'Store the result in place of corresponding x
            b(i) = Sum / a(i, i)
        Next i
        Exit Sub
    End Sub


    Sub Mprove(ByVal a(,) As Double, ByVal aLud(,) As Double, ByVal n As Integer, ByVal Indx() As Integer, _
               ByVal b() As Double, ByVal x() As Double)
        Dim j, i As Integer, Sum As Double, r() As Double
        '  Iterative improvement of the solution to  a. x = b.
        '  Required are a(n,n), the original matrix, and alud(n,n), the LU  decomposition of
        '  matrix a as returned by LuDcmp. Also input are the RHS  vector b(n) and
        '  the solution vector x(n) as an initial guess. The solution vector x(n) is refined
        '  on output, and the right-hand side b(n) is unchanged.
        '  Method of iteration:  r(i) = Sum(over j) a(i,j)*x(j) - b(i)      . The
        '  corrections are obtained from  LuBksb(aLud, n, Indx, r)   . Then
        '  x(i) = x(i) - r(i)   .

        ReDim r(n)

        For i = 1 To n 'Calculate right-hand side, accounting for precision loss.
            ' The residual A*x - b is built from the original matrix a, not the LU factors.
            ' Accumulating from -b keeps the small difference in one sum.
            Sum = -b(i)
            For j = 1 To n
                Sum = Sum + a(i, j) * x(j)
            Next j
            r(i) = Sum
        Next i
        LuBksb(aLud, n, Indx, r) ' Solve for the error term.
        For i = 1 To n
            ' This is a single refinement pass. Calling Mprove again refines further.
            x(i) = x(i) - r(i) ' ...and subtract it
        Next i

    End Sub
    Sub Copy2dArray(ByVal a(,) As Double, ByRef a1(,) As Double)
        Dim i As Integer, j As Integer
        Dim nMax As Integer, nMin As Integer
        Dim Delta1 As Integer, Delta2 As Integer
        Dim NMax1 As Integer, NMax2 As Integer
        ' Delta maps the source's lower bound to target index 1. For a 0-based source Delta is -1,
        ' so a1(1) = a(0).
        Delta1 = LBound(a, 1) - 1
        Delta2 = LBound(a, 2) - 1
        NMax1 = UBound(a, 1) - LBound(a, 1) + 1
        NMax2 = UBound(a, 2) - LBound(a, 2) + 1
        ' The target's upper bound equals the element count, and index 0 stays unused.
        ReDim a1(NMax1, NMax2)

        For i = 1 To NMax1
            For j = 1 To NMax2
                a1(i, j) = a(i + Delta1, j + Delta2)
            Next
        Next
    End Sub
    Sub Copy1dArray(ByVal a() As Double, ByRef a1() As Double)
        'dims- UBound(a)
        Dim i As Integer
        Dim Delta1 As Integer, NMax1 As Integer
        Delta1 = LBound(a, 1) - 1
        NMax1 = UBound(a, 1) - LBound(a, 1) + 1
        ReDim a1(NMax1)
        For i = 1 To NMax1
            a1(i) = a(i + Delta1)
        Next
    End Sub
    Sub Copy1dArrayInt(ByVal a() As Integer, ByRef a1() As Integer)
        'dims- UBound(a)
        Dim i As Integer
        Dim Delta1 As Integer, NMax1 As Integer
        Delta1 = LBound(a, 1) - 1
        NMax1 = UBound(a, 1) - LBound(a, 1) + 1
        ReDim a1(NMax1)
        For i = 1 To NMax1
            a1(i) = a(i + Delta1)
        Next
    End Sub
    Sub SolveEquationsLU(ByVal a(,) As Double, ByVal b() As Double)
        Dim i As Integer, j As Integer
        Dim Indx() As Integer, a11() As Integer
        Dim d As Double
        Dim a0(,) As Double, b0() As Double, a_lud(,) As Double
        Dim n As Integer

        ReDim a11(-1) 'does not matter

        ReDim a0(-1, -1), a_lud(-1, -1)
        ReDim b0(-1)

        ' LuDcmp overwrites its matrix, so it works on copies. The untouched a is needed by
        ' Mprove, and b0 keeps the original right-hand side.
        ' a and b are already 1-based, so plain copies keep their indices and n is the unknown count.
        a0 = a.Clone()
        b0 = b.Clone()
        n = UBound(b0)
        If UBound(a0, 1) <> UBound(a0, 2) Or (UBound(a0, 1) <> n) Then
            MsgBox("Not square matrix is found, cannot continue")
            Exit Sub
        End If


        ReDim Indx(n)


        Call LuDcmp(a0, n, Indx, d)

        a_lud = a0.Clone()

        a11 = Indx

        ' b is solved in place, then refined in place by Mprove.
        Call LuBksb(a0, n, a11, b)

        Call Mprove(a, a_lud, n, a11, b0, b)
    End Sub

End Module
