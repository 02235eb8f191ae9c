' Converts evaluated SMath worksheet values into plain Double figures in fixed units (feet, in^4,
' kip, kip/ft, kip*ft, ksi), and reads the dimensions of matrix and system values from their text
' form. Each Extract function evaluates its term in the given Store, reads the unit text through
' GetUnit, and scales by a constant; a unitless value is scaled only when GetMeasureSystem reports
' METRIC. The dimension and formatting helpers turn an evaluated value into text and split it on
' the first character of DataSeparator. On an unaccepted unit, an Extract function returns 0 and
' puts an error text in msg.
Imports SMath.Manager
Imports SMath.Math.Numeric
Imports SMath.Math

Module CommonModule

    ''' <summary>
    ''' Evaluates 12 ft in the caller's context; if the result's unit text is metres the context
    ''' counts as METRIC, and any other unit gives ENGLISH.
    ''' </summary>
    Function GetMeasureSystem(ByRef context As SMath.Math.Store) As String
        If (GetUnit(SMath.Math.Computation.NumericCalculation(TermsConverter.ToTerms("12*'ft"), context)) = "'m") Then
            Return "METRIC"
        Else
            Return "ENGLISH"
        End If
    End Function

    Function DataSeparator() As String
        ' Callers use only the first character of this string as the split character.
        Return GlobalProfile.ArgumentsSeparatorStandard.ToString()
    End Function

    Function ModifySeparator(arg As String) As String
        ' Returns the argument unchanged, so the parsing below works on the raw evaluated text.
        Return arg
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function SMathString(s As String) As String
        ' Chr(34) is a double quote, so abc becomes "abc".
        Return Chr(34) & s & Chr(34)
    End Function

    Public Function UnSmathString(s As String) As String
        ' Drops the first and last character, undoing SMathString; the input needs at least two
        ' characters, or Mid gets a negative length and throws.
        Return Mid(s, 2, Len(s) - 2)
    End Function

    Public Function GetUnit(Tn As TNumber) As String
        ' Braces are stripped so the unit text can be compared directly with strings such as "'m",
        ' or "1" for a unitless value.
        Return Tn.obj.Units.ToString().Replace("{", "").Replace("}", "")
    End Function

    Public Function CountCharacter(value As String, ch As Char) As Integer
        Dim cnt As Integer = 0
        For Each c As Char In value
            If c = ch Then
                cnt += 1
            End If
        Next
        Return cnt
    End Function

    Function Validate() As Integer
        Return 1
    End Function

    Function ExtractFt(InputTerm() As Term, ByRef context As SMath.Math.Store, ByRef msg As String) As Double
        Dim ty As TNumber = SMath.Math.Computation.NumericCalculation(InputTerm, context)
        Dim IsUnitM As Boolean = (GetUnit(ty) = "'m")
        Dim IsUnitFt As Boolean = (GetUnit(ty) = "'ft")
        Dim IsUnit1 As Boolean = (GetUnit(ty) = "1")

        ' Only metres, feet or a unitless number are accepted; any other unit falls to the error
        ' branch.
        If (IsUnitM Or IsUnitFt Or IsUnit1) Then
            If (IsUnitM) Then
                ' Multiplying by 1250/381 rescales metres, e.g. 3.81 m gives 12.5.
                ExtractFt = ty.obj.ToDouble() * 1250 / 381
            ElseIf (IsUnitFt) Then
                ExtractFt = ty.obj.ToDouble()
            ElseIf (GetMeasureSystem(context) = "METRIC") Then
                ExtractFt = ty.obj.ToDouble() * 1250 / 381
            Else
                ExtractFt = ty.obj.ToDouble()
            End If
            ' An empty msg marks success, so callers can test it after the call.
            msg = ""
        Else
            msg = "Invalid Length Unit"
            ExtractFt = 0
        End If
        ' Validate returns 1, so this leaves the result unchanged.
        ExtractFt *= Validate()
    End Function

    Function ExtractIn4(InputTerm() As Term, ByRef context As SMath.Math.Store, ByRef msg As String) As Double
        Dim ty As TNumber = SMath.Math.Computation.NumericCalculation(InputTerm, context)
        Dim IsUnitM4 As Boolean = (GetUnit(ty) = "'m^4")
        Dim IsUnitFt4 As Boolean = (GetUnit(ty) = "'ft^4")
        Dim IsUnit1 As Boolean = (GetUnit(ty) = "1")

        If (IsUnitM4 Or IsUnitFt4 Or IsUnit1) Then
            If (IsUnitM4) Then
                ' Dividing by 0.0254^4 maps a value of exactly 0.0254^4 m^4 to 1.
                ExtractIn4 = ty.obj.ToDouble() / (0.0254 ^ 4)
            ElseIf (IsUnitFt4) Then
                ' 1 ft^4 is 12^4 = 20736 in^4.
                ExtractIn4 = ty.obj.ToDouble() * 20736
            ElseIf (GetMeasureSystem(context) = "METRIC") Then
                ExtractIn4 = ty.obj.ToDouble() / (0.0254 ^ 4)
            Else
                ' A unitless value in an English context is taken as already in in^4, not ft^4,
                ' unlike the ft^4 branch above.
                ExtractIn4 = ty.obj.ToDouble()
            End If
            msg = ""
        Else
            msg = "Invalid Length Unit"
            ExtractIn4 = 0
        End If
        ExtractIn4 *= Validate()
    End Function

    ''' 1 kip = 1000 lbf = 4448.2216152605 N
    Function ExtractKip(InputTerm() As Term, ByRef context As SMath.Math.Store, ByRef msg As String) As Double
        Dim ty As TNumber = SMath.Math.Computation.NumericCalculation(InputTerm, context)
        ' The unit text is compared in expanded base-unit form, so only these exact strings match.
        Dim IsUnitKiloGramMeterPerSecondPerSecond As Boolean = (GetUnit(ty) = "'kg*'m/'s^2")
        Dim IsUnitPoundFootPerSecondPerSecond As Boolean = (GetUnit(ty) = "'lbf*'ft/'s^2")
        Dim IsUnit1 As Boolean = (GetUnit(ty) = "1")

        If (IsUnitKiloGramMeterPerSecondPerSecond Or IsUnitPoundFootPerSecondPerSecond Or IsUnit1) Then
            If (IsUnitKiloGramMeterPerSecondPerSecond) Then
                ' For example, 8896.443230521 in these units gives 2 kips.
                ExtractKip = ty.obj.ToDouble() / 4448.2216152605
            ElseIf (IsUnitPoundFootPerSecondPerSecond) Then
                ' For example, 5000 gives 5 kips.
                ExtractKip = ty.obj.ToDouble() / 1000
            ElseIf (GetMeasureSystem(context) = "METRIC") Then
                ExtractKip = ty.obj.ToDouble() / 4448.2216152605
            Else
                ExtractKip = ty.obj.ToDouble()
            End If
            msg = ""
        Else
            msg = "Invalid Force Unit"
            ExtractKip = 0
        End If
        ExtractKip *= Validate()
    End Function

    ''' 1 kips/ft = 1000 lbf/ft = 14593.902937206429 kg/s^2
    Function ExtractKipPerFt(InputTerm() As Term, ByRef context As SMath.Math.Store, ByRef msg As String) As Double
        Dim ty As TNumber = SMath.Math.Computation.NumericCalculation(InputTerm, context)
        Dim IsUnitKiloGrammePerSecondPerSecond As Boolean = (GetUnit(ty) = "'kg/'s^2")
        Dim IsUnitPoundPerSecondPerSecond As Boolean = (GetUnit(ty) = "'lbf/'s^2")
        Dim IsUnit1 As Boolean = (GetUnit(ty) = "1")

        If (IsUnitKiloGrammePerSecondPerSecond Or IsUnitPoundPerSecondPerSecond Or IsUnit1) Then
            If (IsUnitKiloGrammePerSecondPerSecond) Then
                ' For example, 14593.902937206429 in these units gives 1.
                ExtractKipPerFt = ty.obj.ToDouble() / 14593.902937206429
            ElseIf (IsUnitPoundPerSecondPerSecond) Then
                ExtractKipPerFt = ty.obj.ToDouble() / 1000
            ElseIf (GetMeasureSystem(context) = "METRIC") Then
                ExtractKipPerFt = ty.obj.ToDouble() / 14593.902937206429
            Else
                ExtractKipPerFt = ty.obj.ToDouble()
            End If
            msg = ""
        Else
            ' This stress-free per-length case reuses the force error text.
            msg = "Invalid Force Unit"
            ExtractKipPerFt = 0
        End If
        ExtractKipPerFt *= Validate()
    End Function

    ''' 1 kip*ft = 1000 lbf*ft = 1355.817948331401 N*m
    Function ExtractKipFt(InputTerm() As Term, ByRef context As SMath.Math.Store, ByRef msg As String) As Double
        Dim ty As TNumber = SMath.Math.Computation.NumericCalculation(InputTerm, context)
        Dim IsUnitKiloGramMeterSqPerSecondSq As Boolean = (GetUnit(ty) = "'kg*'m^2/'s^2")
        Dim IsUnitPoundFootSqPerSecondSq As Boolean = (GetUnit(ty) = "'lbf*'ft^2/'s^2")
        Dim IsUnit1 As Boolean = (GetUnit(ty) = "1")

        If (IsUnitKiloGramMeterSqPerSecondSq Or IsUnitPoundFootSqPerSecondSq Or IsUnit1) Then
            If (IsUnitKiloGramMeterSqPerSecondSq) Then
                ' For example, 2711.635896662802 in these units gives 2.
                ExtractKipFt = ty.obj.ToDouble() / 1355.817948331401
            ElseIf (IsUnitPoundFootSqPerSecondSq) Then
                ExtractKipFt = ty.obj.ToDouble() / 1000
            ElseIf (GetMeasureSystem(context) = "METRIC") Then
                ExtractKipFt = ty.obj.ToDouble() / 1355.817948331401
            Else
                ExtractKipFt = ty.obj.ToDouble()
            End If
            msg = ""
        Else
            msg = "Invalid Force Unit"
            ExtractKipFt = 0
        End If
        ExtractKipFt *= Validate()
    End Function

    ''' 1 ksi = 1000 lbf/in^2 = 6894757.2931683528 Pa Pa = N/m^2
    Function ExtractKsi(InputTerm() As Term, ByRef context As SMath.Math.Store, ByRef msg As String) As Double
        Dim ty As TNumber = SMath.Math.Computation.NumericCalculation(InputTerm, context)
        Dim IsUnitKiloGrammePerSecondSqMeter As Boolean = (GetUnit(ty) = "'kg/'m*'s^2")
        Dim IsUnitPoundPerSecondSqFt As Boolean = (GetUnit(ty) = "'lbf/'ft*'s^2")
        Dim IsUnit1 As Boolean = (GetUnit(ty) = "1")

        If (IsUnitKiloGrammePerSecondSqMeter Or IsUnitPoundPerSecondSqFt Or IsUnit1) Then
            If (IsUnitKiloGrammePerSecondSqMeter) Then
                ' For example, 6894757.2931683528 in these units gives 1 ksi.
                ExtractKsi = ty.obj.ToDouble() / 6894757.2931683528
            ElseIf (IsUnitPoundPerSecondSqFt) Then
                ExtractKsi = ty.obj.ToDouble() / 1000
            ElseIf (GetMeasureSystem(context) = "METRIC") Then
                ExtractKsi = ty.obj.ToDouble() / 6894757.2931683528
            Else
                ExtractKsi = ty.obj.ToDouble()
            End If
            msg = ""
        Else
            ' The same "Invalid Force Unit" text is reported for a stress input.
            msg = "Invalid Force Unit"
            ExtractKsi = 0
        End If
        ExtractKsi *= Validate()
    End Function

    Function SRow(arg() As Term, ByRef context As SMath.Math.Store) As Integer
        ' The evaluated value is turned into text and parsed rather than read through the value's
        ' type.
        Dim temp As String = ModifySeparator(SMath.Math.Computation.NumericCalculation(arg, context).obj.ToString())
        Dim s As String = DataSeparator()
        Dim str As String = temp.Replace("sys(", "")
        ' Removes the final character, the closing parenthesis left after stripping "sys(".
        str = Mid(str, 1, Len(str) - 1)
        Dim i() As String = str.Split(s(0))
        ' The second-to-last field is the row count, e.g. with a comma separator sys(x,y,2,1)
        ' splits into x, y, 2, 1 and gives 2; CInt throws if that field is not numeric.
        Return CInt(i(UBound(i) - 1))
    End Function

    Function SCol(arg() As Term, ByRef context As SMath.Math.Store) As Integer
        Dim temp As String = ModifySeparator(SMath.Math.Computation.NumericCalculation(arg, context).obj.ToString())
        Dim s As String = DataSeparator()
        Dim str As String = temp.Replace("sys(", "")
        str = Mid(str, 1, Len(str) - 1)
        Dim i() As String = str.Split(s(0))
        ' The last field is taken as the column count, giving 1 for the example in SRow.
        Return CInt(i(UBound(i)))
    End Function

    Function MRow(arg() As Term, ByRef context As SMath.Math.Store) As Integer
        Dim temp As String = ModifySeparator(SMath.Math.Computation.NumericCalculation(arg, context).obj.ToString())
        Dim s As String = DataSeparator()
        ' Every ")" in the text is removed, not only the final one.
        Dim str() As String = temp.Replace("mat(", "").Replace(")", "").Split(s(0))
        ' For example, with a comma separator mat(1,2,3,4,2,2) gives fields ending in 2, 2, so the
        ' row count is 2.
        Return CInt(str(UBound(str) - 1))
    End Function

    Function MCol(arg() As Term, ByRef context As SMath.Math.Store) As Integer
        Dim temp As String = ModifySeparator(SMath.Math.Computation.NumericCalculation(arg, context).obj.ToString())
        Dim s As String = DataSeparator()
        Dim str() As String = temp.Replace("mat(", "").Replace(")", "").Split(s(0))
        Return CInt(str(UBound(str)))
    End Function

    Public Function IsMatrix(arg() As Term, ByRef context As SMath.Math.Store) As Boolean
        Dim temp As TNumber = SMath.Math.Computation.NumericCalculation(arg, context)
        ' Compares the value's full type name in upper case, so case differences in the name do
        ' not matter.
        Return (temp.obj.GetType().ToString.ToUpper.Equals("SMATH.MATH.NUMERIC.TMATRIX"))
    End Function

    Public Function IsTSystem(arg() As Term, ByRef context As SMath.Math.Store) As Boolean
        Dim temp As TNumber = SMath.Math.Computation.NumericCalculation(arg, context)
        Return (temp.obj.GetType().ToString.ToUpper.Equals("SMATH.MATH.NUMERIC.TSYSTEM"))
    End Function

    Function IsSpanValid(InputTerm() As Term, ByRef context As SMath.Math.Store) As Boolean
        Dim ty As TNumber = SMath.Math.Computation.NumericCalculation(InputTerm, context)
        Dim IsUnitMeter As Boolean = (GetUnit(ty) = "'m")
        Dim IsUnitFt As Boolean = (GetUnit(ty) = "'ft")
        Dim IsUnit1 As Boolean = (GetUnit(ty) = "1")
        ' Accepts the same units as ExtractFt, so this is true exactly when ExtractFt would leave
        ' msg empty.
        Return (IsUnitMeter Or IsUnitFt Or IsUnit1)
    End Function

    Function EDouble(arg As String, ByRef context As SMath.Math.Store) As Double
        Return SMath.Math.Computation.NumericCalculation(TermsConverter.ToTerms(arg), context).obj.ToDouble()
    End Function

    Public Sub ToDoubleFormat(ByRef Str As String, ByRef context As SMath.Math.Store)
        Dim D As String = DataSeparator()
        ' The split includes the trailing dimension fields, so they are evaluated and rewritten
        ' like the elements.
        Dim ItemStr() As String = Str.Replace("mat(", "").Replace(")", "").Split(D(0))
        Dim mConverted As String = ""
        Dim value As Double

        For m As Integer = 0 To UBound(ItemStr)
            ' An item containing a double quote is treated as a string and kept, trimmed, without
            ' evaluation.
            If (ItemStr(m).Contains(Chr(34))) Then
                If (mConverted = "") Then
                    mConverted = ItemStr(m).Trim()
                Else
                    mConverted &= D & ItemStr(m).Trim()
                End If
            Else
                value = EDouble(ItemStr(m), context)
                ' Math.Round with a digit count rounds halves to even by default; 1.23456 becomes
                ' 1.2346.
                value = System.Math.Round(value, 4)
                If (mConverted = "") Then
                    ' InvariantCulture keeps "." as the decimal point whatever the machine's
                    ' locale.
                    mConverted = value.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    mConverted &= D & value.ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
        Next
        ' Str is passed ByRef, so the caller's string is replaced with the rebuilt matrix text.
        Str = "mat(" & mConverted & ")"

    End Sub

End Module
