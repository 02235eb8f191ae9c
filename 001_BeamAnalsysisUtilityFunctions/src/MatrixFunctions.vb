' Dense matrix arithmetic on zero-based Double arrays: determinant, inverse, vector-by-matrix
' product and matrix-by-matrix product. Det and MInverse work on clones, and the products only
' read their inputs and write new arrays. MInverse calls Det first and refuses any matrix whose
' determinant is exactly zero. Failures are reported through Err.Raise with fixed numbers: 5009
' for mismatched product sizes, 5011 and 5014 for non-square input, and 5012 for a zero
' determinant. Det, MMult and MMult2D report 5022 for any other error, such as an unassigned
' array.
Imports SMath.Manager
Imports SMath.Math
Friend Module MatrixFunctions
    ''' <summary>
    ''' Reduces a clone to upper-triangular form by Gaussian elimination and multiplies the pivots,
    ''' flipping the sign for each column swap. For rows (0, 1) and (2, 3), the zero pivot swaps
    ''' columns 0 and 1, giving rows (1, 0) and (3, 2) with d = -1. Pivot 1 keeps d at -1,
    ''' elimination leaves 2 in the corner, and d becomes -2, which equals 0*3 - 1*2.
    ''' </summary>
    Public Function Det(ByVal Mat(,) As Double) As Double
        On Error GoTo Hell
        Dim Ubm, Ubn, i, j, ii As Integer
        Dim m(,) As Double
        Dim d As Double
        Dim Temp, Temp2 As Double
        Ubm = Mat.GetUpperBound(0)
        Ubn = Mat.GetUpperBound(1)
        If Ubm = Ubn Then
            i = Ubm
            d = 1
            m = Mat.Clone
            For n As Integer = 0 To i
                ' A zero pivot is replaced by the first non-zero entry to its right in row n. If
                ' even the last column is zero, row n is zero from column n on, so the triangular
                ' product is 0.
                If m(n, n) = 0 Then
                    ii = n
                    Do While ii < i And m(n, ii) = 0
                        ii += 1
                    Loop
                    If m(n, ii) = 0 Then
                        Det = 0
                        Exit Function
                    End If
                    ' Only rows n and below are swapped because rows above are finished and never
                    ' read again. Swapping two columns negates the determinant, hence the sign
                    ' flip.
                    For rr As Integer = n To i
                        Temp = m(rr, ii)
                        m(rr, ii) = m(rr, n)
                        m(rr, n) = Temp
                    Next
                    d = -d
                End If
                Temp2 = m(n, n)
                d = d * Temp2
                If n < i Then
                    j = n + 1
                    ' Columns start at n + 1, so m(rr, n) keeps its value while the whole row is
                    ' updated and gives the same multiplier for each s. That column is not read
                    ' again afterwards.
                    For rr As Integer = j To i
                        For s As Integer = j To i
                            m(rr, s) = m(rr, s) - m(rr, n) * (m(n, s) / Temp2)
                        Next
                    Next
                End If
            Next n
            Det = d
        Else
            Err.Raise(5011, , "Matrix should be a square matrix !")
        End If
        Exit Function
' A 5011 raised above lands here and is raised again for the caller. Anything else, such as an
' array that was never allocated, is reported as 5022.
Hell:
        If Err.Number = 5011 Then
            Err.Raise(5011, , "Matrix should be a square matrix !")
        Else
            Err.Raise(5022, , "In order to do this operation values must be assigned to the matrix !!")
        End If
    End Function
    ''' <summary>
    ''' Gauss-Jordan elimination done with column operations. Every step is applied both to a
    ''' working copy a and to an identity matrix mar, so once a becomes the identity, mar holds the
    ''' inverse. For a diagonal matrix with entries 2 and 4, scaling the columns by 1/2 and 1/4
    ''' leaves mar with 0.5 and 0.25.
    ''' </summary>
    Public Function MInverse(ByVal Mat(,) As Double) As Double(,)
        On Error GoTo Hell
        Dim Ubm As Integer = Mat.GetUpperBound(0)
        Dim Ubn As Integer = Mat.GetUpperBound(1)
        Dim b As Double
        Dim p As Double
        Dim a(,), mar(,) As Double
        Dim n, j, k, iRow, iColumn As Integer
        If Ubm = Ubn Then
            ' The test is for exactly zero, so a nearly singular matrix still goes on to
            ' elimination.
            If Det(Mat) <> 0 Then
                n = Ubm
                a = Mat.Clone
                ReDim mar(n, n)
                For i As Integer = 0 To n
                    For j = 0 To n
                        mar(j, i) = 0
                    Next j
                    mar(i, i) = 1
                Next i
                For iRow = 0 To n
                    ' A pivot smaller than 1e-10 in magnitude is replaced by adding the first
                    ' later column whose entry in this row exceeds 1e-10. The addition is made to
                    ' both matrices, which keeps the relation between them intact.
                    If Math.Abs(a(iRow, iRow)) < 1.0E-10 Then
                        For k = iRow + 1 To n  ' find a non-zero entry below iRow
                            If k = iRow Then
                                Continue For
                            ElseIf Math.Abs(a(iRow, k)) > 1.0E-10 Then
                                ' found non-zero
                                For iColumn = 0 To n
                                    a(iColumn, iRow) = a(iColumn, iRow) + a(iColumn, k)
                                    mar(iColumn, iRow) = mar(iColumn, iRow) + mar(iColumn, k)
                                Next iColumn
                                Exit For
                            End If
                        Next k
                    End If
                    ' Scales column iRow in both matrices so the diagonal entry becomes 1.
                    b = 1 / a(iRow, iRow)
                    For k = 0 To n
                        a(k, iRow) = b * a(k, iRow)
                        mar(k, iRow) = b * mar(k, iRow)
                    Next k
                    ' Subtracts multiples of column iRow from every other column so that row iRow
                    ' becomes zero off the diagonal.
                    For k = 0 To n
                        If k <> iRow Then
                            p = a(iRow, k)
                            For j = 0 To n
                                a(j, k) = a(j, k) - p * a(j, iRow)
                                mar(j, k) = mar(j, k) - p * mar(j, iRow)
                            Next j
                        End If
                    Next k
                Next iRow
                MInverse = mar.Clone
            Else
                Err.Raise(5012, , "Determinent equals zero, inverse can't be found !")
            End If
        Else
            Err.Raise(5014, , "Matrix should be a square matrix !")
        End If
        Exit Function
Hell:
        ' Every error is raised again for the caller.
        If Err.Number = 5012 Then
            Err.Raise(5012, , "Determinent equals zero, inverse can't be found !")
        ElseIf Err.Number = 5014 Then
            Err.Raise(5014, , "Matrix should be a square matrix !")
        Else
            Err.Raise(Err.Number, , Err.Description)
        End If
    End Function
    ''' <summary>
    ''' Multiplies a row vector by a matrix: entry i of the result is the sum over k of Mat1(k) *
    ''' Mat2(k, i). The vector's length must equal Mat2's row count. For example, (1, 2) times rows
    ''' (3, 4) and (5, 6) gives (1*3 + 2*5, 1*4 + 2*6) = (13, 16).
    ''' </summary>
    Public Function MMult(ByVal Mat1() As Double, ByVal Mat2(,) As Double) As Double()
        On Error GoTo Hell
        Dim summ As Double = 0
        Dim ncol1 As Integer = UBound(Mat1)
        Dim nrow2 As Integer = Mat2.GetUpperBound(0)
        Dim ncol2 As Integer = Mat2.GetUpperBound(1)
        Dim ResultMat() As Double
        If ncol1 = nrow2 Then
            ReDim ResultMat(ncol2)
            For i As Integer = 0 To ncol2
                For k As Integer = 0 To ncol1
                    summ += Mat1(k) * Mat2(k, i)
                Next
                ResultMat(i) = summ
                ' The accumulator is reset after each column so one sum does not carry into the
                ' next.
                summ = 0
            Next
            Return ResultMat
        Else
            Err.Raise(5009, , "Dimensions of the two matrices not suitable for multiplication !")
        End If
        Exit Function
' A 5009 is raised again unchanged. Any other error, such as an unallocated argument, becomes
' 5022.
Hell:
        If Err.Number = 5009 Then
            Err.Raise(5009, , "Dimensions of the two matrices not suitable for multiplication !")
        Else
            Err.Raise(5022, , "One or both of the matrices are null, this operation cannot be done !!")
        End If
    End Function
    ''' <summary>
    ''' Standard product whose result has Mat1's rows and Mat2's columns. Mat1's column count must
    ''' equal Mat2's row count, or 5009 is raised, and errors are handled as in MMult.
    ''' </summary>
    Public Function MMult2D(ByVal Mat1(,) As Double, ByVal Mat2(,) As Double) As Double(,)
        On Error GoTo Hell
        Dim summ As Double = 0
        Dim nrow1 As Integer = Mat1.GetUpperBound(0)
        Dim ncol1 As Integer = Mat1.GetUpperBound(1)
        Dim nrow2 As Integer = Mat2.GetUpperBound(0)
        Dim ncol2 As Integer = Mat2.GetUpperBound(1)
        Dim ResultMat(,) As Double
        If ncol1 = nrow2 Then
            ReDim ResultMat(nrow1, ncol2)
            For i As Integer = 0 To nrow1
                For j As Integer = 0 To ncol2
                    For k As Integer = 0 To ncol1
                        summ += Mat1(i, k) * Mat2(k, j)
                    Next k
                    ResultMat(i, j) = summ
                    summ = 0
                Next j
            Next i
            Return ResultMat
        Else
            Err.Raise(5009, , "Dimensions of the two matrices not suitable for multiplication !")
        End If
        Exit Function
Hell:
        If Err.Number = 5009 Then
            Err.Raise(5009, , "Dimensions of the two matrices not suitable for multiplication !")
        Else
            Err.Raise(5022, , "One or both of the matrices are null, this operation cannot be done !!")
        End If
    End Function
End Module
