' Reads a value off a piecewise-linear table that is passed as an SMath matrix string. Each row
' holds an x and its value, so after parsing, the flat token array has x at even indices and the
' value at the next odd index. LnInterpolate and LnInterpolateShear both strip the mat( wrapper
' and drop the trailing row and column counts. They then ask FindMatch for a row whose x equals
' the target to nPrec decimals, and otherwise scan consecutive x pairs for one that brackets the
' target. RealEqual supplies every equality test and uses CString to build its rounding format,
' and the bracketing test only works when x ascends.
Imports SMath.Manager
Imports SMath.Math
Friend Module Interpolator
    ''' <summary>
    ''' Compares only every second entry from StartIndex, so StartIndex must be even for x values to
    ''' be the ones tested. Each token is evaluated in the SMath context, and the first index that
    ''' RealEqual matches to MatchVal is returned. When nothing matches, including when StartIndex
    ''' is past the end, the result is MatchFound False with MatchIndex -1.
    ''' </summary>
    Public Function FindMatch(ByRef context As SMath.Math.Store, ByVal DataRange() As String, ByVal MatchVal As Double,
                              Optional ByVal StartIndex As Integer = 0, Optional nPrec As Integer = 3) As MatchData
        Dim Matched As Boolean = False
        Dim MatchI As Integer = -1
        For i As Integer = StartIndex To DataRange.GetUpperBound(0) Step 2
            If RealEqual(EDouble(DataRange(i), context), MatchVal, nPrec) = True Then
                Matched = True
                MatchI = i
                Exit For
            End If
        Next
        Return New MatchData With {.MatchFound = Matched, .MatchIndex = MatchI}
    End Function
    Public Function LnInterpolate(ByRef context As SMath.Math.Store, ByVal MatrixData As String, ByVal MatchVal As Double,
                                  Optional ByVal StartIndex As Integer = 0, Optional nPrec As Integer = 3) As Double
        Dim MatchI, FC As Integer
        Dim FA, FB, FD, FunctionA, FunctionB As Double
        FC = 2
        Dim DataSep As String = DataSeparator()
        ToDoubleFormat(MatrixData, context)
        ' Removes the mat( prefix and every closing parenthesis, then splits the rest on the
        ' separator.
        Dim DataRange() As String = MatrixData.Replace("mat(", "").Replace(")", "").Split(DataSep)
        ' A serialized matrix ends with its row and column counts, as in the mat(..., rows, cols)
        ' strings PlotQLoad builds, so those two tokens are cut off before the data is scanned.
        ReDim Preserve DataRange(UBound(DataRange) - 2)
        Dim Upper As Integer = DataRange.GetUpperBound(0) 'Get the uper bound
        ' Upper2 is the index of the last x. It clamps the lookahead so FB never reads past the
        ' table.
        Dim Upper2 As Integer = Upper - 1
        Dim Match As MatchData = FindMatch(context, DataRange, MatchVal, StartIndex, nPrec)
        If Match.MatchFound = True Then
            FD = EDouble(DataRange(Match.MatchIndex + 1), context)
        Else
            Dim XStart As Double = EDouble(DataRange(0), context)
            Dim XEnd As Double = EDouble(DataRange(Upper - 1), context)
            ' Targets below the first x or above the last x give 0 instead of being extrapolated.
            If MatchVal < XStart Then
                FD = 0
            ElseIf MatchVal > XEnd Then
                FD = 0
            Else
                For i As Integer = StartIndex To Upper Step FC
                    FA = EDouble(DataRange(i), context)
                    ' On the last row the clamp makes MatchI equal i, so FA equals FB and nothing
                    ' can bracket there.
                    MatchI = System.Math.Min(Upper2, i + FC)
                    FB = EDouble(DataRange(MatchI), context)
                    If RealEqual(MatchVal, FA, nPrec) = True Then
                        FD = EDouble(DataRange(i + 1), context)
                        Exit For
                    ElseIf MatchVal > FA And MatchVal < FB Then
                        FunctionA = EDouble(DataRange(i + 1), context)
                        FunctionB = EDouble(DataRange(MatchI + 1), context)
                        ' Linear interpolation measured back from the upper point. With rows (0,
                        ' 0) and (2, 10) and MatchVal 0.5, FA is 0 and FB is 2, so FD = 10 - (1.5
                        ' / 2) * 10 = 2.5. A target that is never bracketed leaves FD at its
                        ' default 0.
                        FD = FunctionB - ((FB - MatchVal) / (FB - FA)) * (FunctionB - FunctionA)
                        Exit For
                    End If
                Next
            End If
        End If
        Return FD
    End Function
    ''' <summary>
    ''' Parses the table like LnInterpolate but skips the range check. On an exact match it returns
    ''' whichever of the matched row's value and the next row's value has the larger magnitude. So
    ''' when the next row repeats the same x, as at a step, the bigger side wins. Values 5 and -8
    ''' return -8, and equal magnitudes return the next row's value.
    ''' </summary>
    Public Function LnInterpolateShear(ByRef context As SMath.Math.Store, ByVal MatrixData As String, ByVal MatchVal As Double,
                                       Optional ByVal StartIndex As Integer = 0, Optional nPrec As Integer = 3) As Double
        Dim MatchI, FC As Integer
        Dim FA, FB, FD, FunctionA, FunctionB, DM1, DM2 As Double
        FC = 2
        Dim DataSep As String = DataSeparator()
        Dim DataRange() As String = MatrixData.Replace("mat(", "").Replace(")", "").Split(DataSep)
        ReDim Preserve DataRange(UBound(DataRange) - 2)
        Dim Upper As Integer = DataRange.GetUpperBound(0) 'Get the uper bound
        Dim Upper2 As Integer = Upper - 1
        Dim Match As MatchData = FindMatch(context, DataRange, MatchVal, StartIndex, nPrec)
        If Match.MatchFound = True Then
            ' The point after the match is read too; a match on the last point reads that point twice.
            Dim PeakPointInex As Integer = Match.MatchIndex
            Dim EndPointIndex As Integer = System.Math.Min(Match.MatchIndex + 2, Upper2)
            DM1 = EDouble(DataRange(PeakPointInex + 1), context)
            DM2 = EDouble(DataRange(EndPointIndex + 1), context)
            If System.Math.Abs(DM1) > System.Math.Abs(DM2) Then
                FD = DM1
            Else
                FD = DM2
            End If
        Else
            ' Without the range check, a target outside the table finds no bracket and leaves FD
            ' at 0.
            For i As Integer = StartIndex To Upper Step FC
                FA = EDouble(DataRange(i), context)
                MatchI = System.Math.Min(Upper2, i + FC)
                FB = EDouble(DataRange(MatchI), context)
                If RealEqual(MatchVal, FA, nPrec) = True Then
                    FD = EDouble(DataRange(i + 1), context)
                    Exit For
                ElseIf MatchVal > FA And MatchVal < FB Then
                    FunctionA = EDouble(DataRange(i + 1), context)
                    FunctionB = EDouble(DataRange(MatchI + 1), context)
                    FD = FunctionB - ((FB - MatchVal) / (FB - FA)) * (FunctionB - FunctionA)
                    Exit For
                End If
            Next
        End If
        Return FD
    End Function
    ''' <summary>
    ''' Concatenates Character Number times and trims surrounding white space, so Number 0 or less
    ''' gives an empty string. RealEqual uses it to build its run of zeros.
    ''' </summary>
    Public Function CString(ByVal Number As Integer, ByVal Character As String) As String
        Dim Result As String = ""
        For i As Integer = 1 To Number
            Result += Character
        Next
        Return Result.Trim
    End Function
    ''' <summary>
    ''' Rounds both values to nPrec decimals, then compares them with a tolerance one digit finer.
    ''' The numbers are written and read in the invariant culture, so the decimal symbol is "."
    ''' whatever the profile's. With nPrec 3, Factor is 0.0001 and the format is "0.000". So 1.2344
    ''' and 1.2341 both become 1.234 and match, while 1.2344 and 1.2346 (1.234 vs 1.235) do not.
    ''' </summary>
    Public Function RealEqual(ByVal Value1 As Double, ByVal Value2 As Double, Optional ByVal nPrec As Integer = 3) As Boolean 'to account for REAL number calculations errors
        Dim nxx As String = CString(nPrec, "0")
        Dim DecSym As String = System.Globalization.CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator
        Dim Factor As Double = Convert.ToDouble("0" + DecSym + nxx + "1", System.Globalization.CultureInfo.InvariantCulture)
        Dim FormatPrecision As String = "0" + DecSym + nxx
        Dim NewValue1 As Double = Convert.ToDouble(Value1.ToString(FormatPrecision, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.CultureInfo.InvariantCulture)
        Dim NewValue2 As Double = Convert.ToDouble(Value2.ToString(FormatPrecision, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.CultureInfo.InvariantCulture)
        ' Rounded values differ by whole steps of 10^-nPrec. The tolerance, a tenth of one step,
        ' therefore only absorbs binary representation error from the string round trip and never
        ' joins two different rounded values.
        If System.Math.Abs(NewValue1 - NewValue2) <= Factor Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Result of FindMatch. MatchIndex is -1 whenever MatchFound is False and otherwise points at
    ''' the matched x token.
    ''' </summary>
    Public Structure MatchData
        Public MatchFound As Boolean
        Public MatchIndex As Integer
    End Structure
End Module
