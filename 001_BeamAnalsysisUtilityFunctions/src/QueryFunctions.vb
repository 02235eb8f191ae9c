' Reads results out of an evaluated SMath system that holds several matrices. Each public function
' evaluates the analysis term numerically and checks that it is a system. It then strips the
' system wrapper and its trailing counts, splits the text into one string per matrix and selects
' the matrix at DataIndex. Within a matrix the entries alternate between a position along the beam
' and the value at that position. GetReaction reads the value at an exact position, GetBeamForces
' interpolates at a distance no greater than the span, and GetMaximumForces scans every pair for
' an extreme value. Each detected failure returns a zero result with the valid flag false and an
' error message.
Imports SMath.Math
Imports SMath.Manager

Module QueryFunctions

    ''' <summary>
    ''' Structure to store bending moment data
    ''' </summary>
    Public Structure StressQueryResult
        ''' <summary>
        ''' Set to 0 on every failure path, so a zero Value only means something when ValidData is
        ''' True.
        ''' </summary>
        Public Value As Double
        Public ValidData As Boolean
        ''' <summary>
        ''' Empty on success; otherwise it says whether the analysis data or the requested location
        ''' was rejected.
        ''' </summary>
        Public ErrMsg As String
    End Structure

    ''' <summary>
    ''' Structure to store of max bending moment data
    ''' </summary>
    Public Structure PointData
        ''' <summary>
        ''' Position of the extreme value; it starts as the first position in the matrix and is
        ''' replaced only when a later pair wins.
        ''' </summary>
        Public X As Double
        Public Y As Double
        Public IsDataValid As Boolean
        Public ErrMsg As String
    End Structure

    ''' <summary>
    ''' Searches for the data and returns the beam reaction
    ''' </summary>
    Public Function GetReaction(ByVal AnalysisData As Term(), _
                                ByVal Distance As Term(), _
                                ByVal DataIndex As Integer, _
                                ByRef context As SMath.Math.Store) As StressQueryResult

        Dim Dist As Double, RText As String, ReactionText As String
        Dim Ft As String = ""

        Dist = ExtractFt(Distance, context, Ft)
        RText = ModifySeparator(Computation.NumericCalculation(AnalysisData, context).obj.ToString.Trim)

        Dim AvalChars As Integer, Rvals() As String, AcConst() As String, Ad As Integer, FoundMatch As Interpolator.MatchData
        Dim StrDat = DataSeparator()

        If IsTSystem(AnalysisData, context) Then
            Dim RowCount As Integer = SRow(AnalysisData, context)
            Dim ColCount As Integer = SCol(AnalysisData, context)
            ' Number of characters cut from the end of the text: the digits of both counts plus
            ' three. For example, 5 rows and 1 column give 1 + 1 + 3 = 5 characters.
            AvalChars = RowCount.ToString.Length + ColCount.ToString.Length + 3

            ' Drops the trailing counts and the sys( prefix, then marks each separator that starts
            ' a new matrix with ! so the split yields one string per matrix, in order. The first
            ' matrix has no leading separator and becomes element 0.
            AcConst = Mid(RText, 1, RText.Length - AvalChars).Replace("sys(", "").Replace(StrDat & "mat", "!mat").Split("!"c)
            ' DataIndex picks the matrix; an index past the last matrix raises an out-of-range
            ' error.
            ReactionText = AcConst(DataIndex).Replace("mat(", "").Replace(")", "")
            ' Only the first character of the separator splits the values. Once the row and column
            ' counts are dropped, the list alternates position and value.
            Rvals = ReactionText.Split(StrDat(0))
            ReDim Preserve Rvals(UBound(Rvals) - 2)

            FoundMatch = Interpolator.FindMatch(context, Rvals, Dist, 0, 3)

            If FoundMatch.MatchFound Then
                ' The entry after the matched index is the value paired with that position. For
                ' example, in {0, 12.5, 6, 7.5} a match at index 2 (position 6) gives index 3 and
                ' a reaction of 7.5.
                Ad = FoundMatch.MatchIndex + 1
                Return New StressQueryResult With _
                    {.Value = EDouble(Rvals(Ad), context), _
                     .ValidData = True, _
                     .ErrMsg = ""}
            Else
                Return New StressQueryResult With _
                    {.Value = 0, _
                     .ValidData = False, _
                     .ErrMsg = "Invalid Support Location !!!"}
            End If
        Else
            Return New StressQueryResult With _
                {.Value = 0, _
                 .ErrMsg = "Invalid Analysis Data !!!", _
                 .ValidData = False}
        End If
    End Function

    ''' <summary>
    ''' Searches for the data and returns the Bending Moment at a given distance
    ''' </summary>
    Public Function GetBeamForces(ByVal AnalysisData As Term(), _
                                  ByVal Distance As Term(), _
                                  ByVal DataIndex As Integer, _
                                  ByRef context As SMath.Math.Store) As StressQueryResult

        Dim Dist As Double, RText As String, BmText As String
        Dim Ft As String = ""

        Dist = ExtractFt(Distance, context, Ft)
        RText = ModifySeparator(Computation.NumericCalculation(AnalysisData, context).obj.ToString.Trim)

        Dim AvalChars As Integer, RBmVals() As String, AcConst() As String, SpanVal As Double, Ai As Integer
        Dim StrDat = DataSeparator()

        If IsTSystem(AnalysisData, context) Then
            Dim RowCount As Integer = SRow(AnalysisData, context)
            Dim ColCount As Integer = SCol(AnalysisData, context)
            AvalChars = RowCount.ToString.Length + ColCount.ToString.Length + 3

            AcConst = Mid(RText, 1, RText.Length - AvalChars).Replace("sys(", "").Replace(StrDat & "mat", "!mat").Split("!"c)
            BmText = AcConst(DataIndex)
            RBmVals = BmText.Replace("mat(", "").Replace(")", "").Split(StrDat(0))

            ' The trailing counts are still in the list here, so UBound - 3 is the last position,
            ' which is taken as the span. For example, {0, a, 2, b, 6, c, 3, 2} has UBound 7, so
            ' index 4 gives a span of 6.
            SpanVal = EDouble(RBmVals(UBound(RBmVals) - 3), context)

            ' Only distances beyond the span are rejected; a distance equal to the span passes.
            If Dist > SpanVal Then
                Return New StressQueryResult With _
                    {.Value = 0, _
                     .ValidData = False, _
                     .ErrMsg = "Specified distance EXCEEDS beam span."}
            Else
                ' Ai stays 0 unless the distance is exactly zero. In that case matrix 2 passes 4
                ' and matrices 3 and 4 pass 2. Matrix 2 alone uses the shear interpolation. The
                ' interpolator receives the raw matrix text, still wrapped in mat(...).
                Select Case DataIndex
                    Case 2
                        If Dist = 0 Then
                            Ai = 4
                        End If
                        Return New StressQueryResult With _
                            {.Value = Interpolator.LnInterpolateShear(context, BmText, Dist, Ai, 3), _
                             .ValidData = True, _
                             .ErrMsg = ""}

                    Case 3, 4
                        If Dist = 0 Then
                            Ai = 2
                        End If
                        Return New StressQueryResult With _
                            {.Value = Interpolator.LnInterpolate(context, BmText, Dist, Ai, 3), _
                             .ValidData = True, _
                             .ErrMsg = ""}
                    Case Else
                        Return New StressQueryResult With _
                            {.Value = Interpolator.LnInterpolate(context, BmText, Dist, 0, 3), _
                             .ValidData = True, _
                             .ErrMsg = ""}
                End Select
            End If
        Else
            Return New StressQueryResult With _
                {.Value = 0, _
                 .ErrMsg = "Invalid Analysis Data !!!", _
                 .ValidData = False}
        End If
    End Function

    ''' <summary>
    ''' Calculates the Maximum bending moment/ shear force and the corresponding distance
    ''' </summary>
    ''' <param name="ValType">
    ''' 0 ==> Absolute Value,
    ''' 1 ==> Positive Value,
    ''' 2 ==> Negative Value
    ''' </param>
    Public Function GetMaximumForces(ByVal AnalysisData As Term(), _
                                     ByVal DataIndex As Integer, _
                                     ByRef context As SMath.Math.Store, _
                                     ByVal ValType As Integer) As PointData

        Dim RText As String, BmText As String

        RText = ModifySeparator(Computation.NumericCalculation(AnalysisData, context).obj.ToString.Trim)

        Dim AvalChars As Integer, RBmVals() As String, AcConst() As String, BmVal As Double, Bd As Double, i As Integer
        Dim StrDat = DataSeparator()

        If IsTSystem(AnalysisData, context) Then
            Dim RowCount As Integer = SRow(AnalysisData, context)
            Dim ColCount As Integer = SCol(AnalysisData, context)
            AvalChars = RowCount.ToString.Length + ColCount.ToString.Length + 3

            AcConst = Mid(RText, 1, RText.Length - AvalChars).Replace("sys(", "").Replace(StrDat & "mat", "!mat").Split("!"c)
            BmText = AcConst(DataIndex)
            RBmVals = BmText.Replace("mat(", "").Replace(")", "").Split(StrDat(0))

            ' The function name serves as the result variable, so the first pair seeds the running
            ' extreme and the filled structure is returned when the function ends.
            With GetMaximumForces
                .X = EDouble(RBmVals(0), context)
                .Y = EDouble(RBmVals(1), context)
            End With

            ' Each case replaces the extreme only on a strict improvement, so ties keep the
            ' earlier position. A ValType other than 0, 1 or 2 leaves the first pair as the
            ' result.
            Select Case ValType
                Case 0
                    ' Stepping by two from 2 to UBound - 2 visits every remaining position/value
                    ' pair and stops before the trailing counts. For example, in {0, a, 2, b, 6,
                    ' c, 3, 2} i takes 2 and 4.
                    For i = 2 To UBound(RBmVals) - 2 Step 2
                        Bd = EDouble(RBmVals(i), context)
                        BmVal = EDouble(RBmVals(i + 1), context)
                        ' Compares magnitudes but stores the signed value, so -40 replaces 30 and
                        ' Y stays -40.
                        If Math.Abs(BmVal) > Math.Abs(GetMaximumForces.Y) Then
                            With GetMaximumForces
                                .X = Bd
                                .Y = BmVal
                            End With
                        End If
                    Next

                Case 1
                    For i = 2 To UBound(RBmVals) - 2 Step 2
                        Bd = EDouble(RBmVals(i), context)
                        BmVal = EDouble(RBmVals(i + 1), context)
                        If BmVal > GetMaximumForces.Y Then
                            With GetMaximumForces
                                .X = Bd
                                .Y = BmVal
                            End With
                        End If
                    Next
                Case 2
                    For i = 2 To UBound(RBmVals) - 2 Step 2
                        Bd = EDouble(RBmVals(i), context)
                        BmVal = EDouble(RBmVals(i + 1), context)
                        If BmVal < GetMaximumForces.Y Then
                            With GetMaximumForces
                                .X = Bd
                                .Y = BmVal
                            End With
                        End If
                    Next
            End Select
            ' Reached only for a valid system; the X and Y set above are kept.
            With GetMaximumForces
                .IsDataValid = True
                .ErrMsg = ""
            End With

        Else
            Return New PointData With _
               {.X = 0, _
                .Y = 0, _
                .IsDataValid = False, _
                .ErrMsg = "Invalid Analysis Data !!!"}
        End If
    End Function

End Module
