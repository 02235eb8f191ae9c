''' <summary>
''' Converts lengths between feet-and-inch text and decimal feet, and spells lengths out in English
''' words. ImpToDec removes spaces around hyphens, then ParseEntry strips a leading minus sign.
''' Classify sorts the text by which of the foot mark, hyphen and inch mark it holds and checks each
''' numeric piece, and a Numeric_Parse function turns it into feet. DecToImp goes the other way: it
''' splits feet into whole feet, whole inches and a fraction reduced by gcd, then hands the pieces
''' to ParseToNumeric or ParseToString, whose word forms come from NumberToWord, its three-digit
''' group helpers and ParseToFracPart. ImpToWord reuses Classify to spell an entered length
''' directly, and EmulateUnicode separately swaps seven common fractions for single characters.
''' </summary>
Module ImperialFunctions

    ''' <summary>
    ''' Prefixes the text with "&amp;H" so CInt reads it as hexadecimal, then ChrW returns the
    ''' character with that code as a one-character string; text that is not hex makes CInt throw.
    ''' </summary>
    Function Unicode(ByVal val As String) As String
        Return ChrW(CInt("&H" + val))
    End Function

    ''' <summary>
    ''' Extension method that rewrites halves, quarters and eighths written as n/d into single
    ''' fraction characters and leaves the rest of the text as it was.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Function EmulateUnicode(ByVal Str As String) As String
        ' Resume Next means a Replace that throws leaves Val unchanged and processing moves on to
        ' the next fraction, so errors never reach the caller.
        On Error Resume Next
        Dim Val As String
        Val = Str

        ' Each fraction is replaced first with its leading space, then bare, so "3 1/8" loses the
        ' space and the character sits right after the 3; in the other order the bare match would
        ' fire first and the space would stay.
        Val = Replace(Val, " 1/8", Unicode("215B"))
        Val = Replace(Val, "1/8", Unicode("215B"))
        Val = Replace(Val, " 1/4", Unicode("00BC"))
        Val = Replace(Val, "1/4", Unicode("00BC"))
        Val = Replace(Val, " 3/8", Unicode("215C"))
        Val = Replace(Val, "3/8", Unicode("215C"))
        Val = Replace(Val, " 1/2", Unicode("00BD"))
        Val = Replace(Val, "1/2", Unicode("00BD"))
        Val = Replace(Val, " 5/8", Unicode("215D"))
        Val = Replace(Val, "5/8", Unicode("215D"))
        Val = Replace(Val, " 3/4", Unicode("00BE"))
        Val = Replace(Val, "3/4", Unicode("00BE"))
        Val = Replace(Val, " 7/8", Unicode("215E"))
        Val = Replace(Val, "7/8", Unicode("215E"))

        EmulateUnicode = Val
    End Function

    ''' <summary>
    ''' Returns the value of a feet-inch string in feet, or in inches when Unit is IN in any letter
    ''' case; any other Unit leaves the result 0. Example: "1'-6"" gives 1.5 feet or 18 inches.
    ''' </summary>
    Function ImpToDec(ByVal xArg As String, Optional ByVal Unit As String = "FT") As Double
        On Error GoTo fault
        Dim xStr As String, xValue As Double

        xStr = xArg
        ' Runs of spaces around the hyphen are removed, so "5' - 3"" becomes "5'-3"", the shape
        ' Classify accepts. The loop is needed because one Replace pass of " -" only shortens "
        ' -" to " -".
        While InStr(1, xStr, " -") <> 0
            xStr = Replace(xStr, " -", "-")
        End While

        While InStr(1, xStr, "- ") <> 0
            xStr = Replace(xStr, "- ", "-")
        End While

        ' ParseEntry returns feet, so the inch result is that value times 12.
        If UCase(Unit) = "FT" Then
            xValue = ParseEntry(xStr)
        ElseIf UCase(Unit) = "IN" Then
            xValue = ParseEntry(xStr) * 12
        End If

        ImpToDec = xValue
        Exit Function

' Any runtime error in the parse lands here and returns 0, the same value as a genuine zero
' length.
fault:
        ImpToDec = 0
    End Function

    ''' <summary>
    ''' Formats a length given in decimal feet as feet-inch text. Prec is the fraction denominator,
    ''' so 16 gives sixteenths, reduced where possible. Mode 1 states everything in inches instead
    ''' of feet and inches, and a Style other than 0 spells the result in words. Example: 5.2917
    ''' with the defaults gives 5'-3 1/2".
    ''' </summary>
    Function DecToImp(ByVal Argv As Double, Optional ByVal Prec As Integer = 16, Optional ByVal Mode As Integer = 0, Optional ByVal Style As Integer = 0) As String
        ' Resume Next lets a failing step continue with whatever has been built, so errors do not
        ' propagate to the caller.
        On Error Resume Next
        Dim xStr As String
        Dim Xsign As Integer
        Dim Intg, xFract As Double
        Dim xInch As Integer
        Dim x2 As Double
        Dim x3, Dv As Integer

        ' Math.Sign gives -1, 0 or 1. The rest works on the magnitude, and the sign is put back at
        ' the end as a leading "-" in numeric style or as parentheses in word style; zero gets no
        ' sign.
        Xsign = Math.Sign(Argv)
        Argv = Math.Abs(Argv)

        ' Fix drops the fraction, which on the magnitude leaves the whole feet; the leftover part
        ' of a foot times 12 is inches. Example 5.2917: Intg 5, xFract about 3.5004.
        Intg = Fix(Argv)
        xFract = (Argv - Intg) * 12.0#

        ' Whole inches and the leftover part of an inch; continuing the example, xInch is 3 and x2
        ' is about 0.5004.
        xInch = CInt(Fix(xFract))
        x2 = xFract - xInch

        ' x3 is the fraction as a numerator over Prec, and Dv is the common divisor that reduces
        ' it. Example: x2 0.5004 at Prec 16 gives x3 8 and gcd(8, 16) 8, shown as 1/2. CInt rounds
        ' exact halves to the even integer. When x3 is 0, gcd(0, Prec) returns Prec, which is
        ' never shown because a zero numerator takes a branch with no fraction.
        x3 = CInt(x2 * Prec)
        Dv = gcd(x3, Prec)

        ' CInt rounds to nearest, so a remainder close to a whole inch can give x3 = Prec. That
        ' case is carried into the whole inches and the fraction is cleared. Example: 0.99 in at
        ' Prec 16 gives x3 = 16, so one inch is added and x3 becomes 0. Twelve inches carry on
        ' into the feet.
        If x3 = Prec Then
            xInch = xInch + 1
            x3 = 0
            If xInch = 12 Then Intg += 1 : xInch = 0
            ' Dv is recomputed for the cleared numerator so it still matches x3.
            Dv = gcd(x3, Prec)
        End If
        If Style = 0 Then
            xStr = ParseToNumeric(Mode, Intg, xInch, x3, Dv, Prec)
            If Xsign = -1 Then
                xStr = "-" & xStr
            End If
        Else
            ' ParseToString takes Integer parameters, so the whole feet are converted with CInt
            ' here, while ParseToNumeric receives the Double.
            xStr = ParseToString(Mode, CInt(Intg), xInch, x3, Dv, Prec)
            If Xsign = -1 Then
                xStr = "(" & xStr & ")"
            End If
        End If
        DecToImp = xStr
    End Function

    ''' <summary>
    ''' Builds numeric feet-inch text from whole feet x1, whole inches x2 and numerator x3 over
    ''' Prec, reduced by Dv. The nested tests pick which parts are nonzero so that zero parts are
    ''' left out, and Mode 1 folds feet into inches. Numbers use the invariant culture so the
    ''' decimal point is "." whatever the machine's settings; Chr(34) is the inch mark.
    ''' </summary>
    Private Function ParseToNumeric(ByVal Mode As Integer, ByVal x1 As Double, ByVal x2 As Double, ByVal x3 As Double, ByVal Dv As Integer, ByVal Prec As Integer) As String
        '================ parse combined value into units ==================
        '                       to numeric format

        Dim xStr As String

        If x2 = 0.0# Then
            If x3 = 0.0# Then
                If x1 = 0.0# Then
                    ' Everything zero gives 0 followed by the inch mark.
                    xStr = x3.ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                Else
                    If Mode = 1 Then
                        ' Whole feet only: Mode 1 writes 5 feet as 60 inches. x3 is 0 in this
                        ' branch, so adding it changes nothing.
                        xStr = (x1 * 12.0# + x3).ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                    Else
                        ' Mode 0 keeps an explicit zero inches, as in 5'-0".
                        xStr = x1.ToString(Globalization.CultureInfo.InvariantCulture) & "'-" & x3.ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                    End If
                End If
            Else
                If x1 = 0.0# Then
                    ' Fraction only, reduced: x3 6 over Prec 16 with Dv 2 gives 3/8.
                    xStr = (x3 / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & "/" & (Prec / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                Else
                    If Mode = 1 Then
                        ' Mode 1 with feet and a fraction but no whole inches writes the inch
                        ' count, a space and then the fraction, e.g. 60 1/2.
                        xStr = (x1 * 12.0#).ToString(Globalization.CultureInfo.InvariantCulture) & " " & (x3 / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & "/" & (Prec / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                    Else
                        xStr = x1.ToString(Globalization.CultureInfo.InvariantCulture) & "'-" & (x3 / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & "/" & (Prec / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                    End If
                End If
            End If
        Else
            If x3 = 0.0# Then
                If x1 = 0.0# Then
                    xStr = x2.ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                Else
                    If Mode = 1 Then
                        xStr = (x1 * 12.0# + x2).ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                    Else
                        xStr = x1.ToString(Globalization.CultureInfo.InvariantCulture) & "'-" & x2.ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                    End If
                End If
            Else
                If x1 = 0.0# Then
                    xStr = x2.ToString(Globalization.CultureInfo.InvariantCulture) & " " & (x3 / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & "/" & (Prec / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                Else
                    If Mode = 1 Then
                        xStr = (x1 * 12.0# + x2).ToString(Globalization.CultureInfo.InvariantCulture) & " " & (x3 / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & "/" & (Prec / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                    Else
                        ' Full form: 5 feet, 3 inches and 8/16 gives 5'-3 1/2".
                        xStr = x1.ToString(Globalization.CultureInfo.InvariantCulture) & "'-" & x2.ToString(Globalization.CultureInfo.InvariantCulture) & " " & (x3 / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & "/" & (Prec / Dv).ToString(Globalization.CultureInfo.InvariantCulture) & Chr(34)
                    End If
                End If
            End If
        End If

        ParseToNumeric = xStr
    End Function

    ''' <summary>
    ''' Word version of ParseToNumeric with the same eight cases. Numbers come from NumberToWord,
    ''' and a fraction is its numerator word, a hyphen and ParseToFracPart's ordinal. Foot or Feet
    ''' and Inch or Inches are chosen by whether the count is above one.
    ''' </summary>
    Private Function ParseToString(ByVal Mode As Integer, ByVal x1 As Integer, ByVal x2 As Integer, ByVal x3 As Integer, ByVal Dv As Integer, ByVal Prec As Integer) As String
        '================ parse combined value into units ==================
        '                       to text format

        Dim xStr As String

        If x2 = 0 Then
            If x3 = 0 Then
                If x1 = 0 Then
                    xStr = "0 Inch"
                Else
                    If Mode = 1 Then
                        ' x3 is 0 in this branch, so the inch count is just the feet times 12.
                        xStr = Trim(NumberToWord((x1 * 12 + x3), "", "")) & CStr(IIf((x1 * 12 + x3) > 1, " Inches", " Inch"))
                    Else
                        xStr = Trim(NumberToWord(x1, "", "")) & CStr(IIf(x1 > 1, " Feet", " Foot"))
                    End If
                End If
            Else
                If x1 = 0 Then
                    ' Example: x3 3 over Prec 16 with Dv 1 gives "Three-Sixteenths Inch".
                    xStr = Trim(NumberToWord(x3 / Dv, "", "")) & "-" & ParseToFracPart((Prec / Dv), (x3 / Dv)) & " Inch"
                Else
                    If Mode = 1 Then
                        xStr = Trim(NumberToWord(x1 * 12, "", "")) & " and " & Trim(NumberToWord((x3 / Dv), "", "")) & "-" & ParseToFracPart((Prec / Dv), (x3 / Dv)) & " Inch"
                    Else
                        xStr = Trim(NumberToWord(x1, "", "")) & CStr(IIf(x1 > 1, " Feet", " Foot")) & " and " & Trim(NumberToWord((x3 / Dv), "", "")) & "-" & ParseToFracPart((Prec / Dv), (x3 / Dv)) & " Inch"
                    End If
                End If
            End If
        Else
            If x3 = 0 Then
                If x1 = 0 Then
                    xStr = Trim(NumberToWord(x2, "", "")) & CStr(IIf(x2 > 1, " Inches", " Inch"))
                Else
                    If Mode = 1 Then
                        xStr = Trim(NumberToWord((x1 * 12 + x2), "", "")) & CStr(IIf((x1 * 12 + x2) > 1, " Inches", " Inch"))
                    Else
                        xStr = Trim(NumberToWord(x1, "", "")) & CStr(IIf(x1 > 1, " Feet", " Foot")) & " and " & Trim(NumberToWord(x2, "", "")) & CStr(IIf(x2 > 1, " Inches", " Inch"))
                    End If
                End If
            Else
                If x1 = 0 Then
                    xStr = Trim(NumberToWord(x2, "", "")) & " and " & Trim(NumberToWord((x3 / Dv), "", "")) & "-" & ParseToFracPart((Prec / Dv), (x3 / Dv)) & " Inch"
                Else
                    If Mode = 1 Then
                        ' Mode 1 example: 5 feet, 3 inches and 1/2 gives "Sixty Three and One-Half
                        ' Inches".
                        xStr = Trim(NumberToWord((x1 * 12 + x2), "", "")) & " and " & Trim(NumberToWord((x3 / Dv), "", "")) & "-" & ParseToFracPart((Prec / Dv), (x3 / Dv)) & " Inches"
                    Else
                        xStr = Trim(NumberToWord(x1, "", "")) & CStr(IIf(x1 > 1, " Feet", " Foot")) & " and " & Trim(NumberToWord(x2, "", "")) & " and " & Trim(NumberToWord((x3 / Dv), "", "")) & "-" & ParseToFracPart((Prec / Dv), (x3 / Dv)) & " Inches"
                    End If
                End If
            End If
        End If


        ParseToString = xStr
    End Function

    ''' <summary>
    ''' Names a denominator as an ordinal, plural when Numer is above one. Denominators 2 to 9 come
    ''' from the table; others come from NumberToWord plus "th", corrected by the replacements
    ''' below.
    ''' </summary>
    Private Function ParseToFracPart(ByVal Denom As Integer, Optional ByVal Numer As Integer = 0) As String
        Dim xStr As String

        Select Case Denom
            Case 2
                xStr = "Half"
            Case 3
                xStr = "Third"
            Case 4
                xStr = "Fourth"
            Case 5
                xStr = "Fifth"
            Case 6
                xStr = "Sixth"
            Case 7
                xStr = "Seventh"
            Case 8
                xStr = "Eighth"
            Case 9
                xStr = "Ninth"
            Case Else
                xStr = Trim(NumberToWord(Denom, "", "")) & "th"
        End Select

        ' Patches spelled numbers that do not take a plain "th": 12 Twelveth becomes Twelfth, 20
        ' Twentyth becomes Twentieth, 32 Thirty Twoth becomes Thirty Second, 25 Twenty Fiveth
        ' becomes Twenty Fifth and 28 Twenty Eightth becomes Twenty Eighth.
        xStr = Replace(xStr, "tyth", "tieth")
        xStr = Replace(xStr, "iveth", "ifth")
        xStr = Replace(xStr, "Twoth", "Second")
        xStr = Replace(xStr, "Threeth", "Third")
        xStr = Replace(xStr, "Twelveth", "Twelfth")
        xStr = Replace(xStr, "Oneth", "First")
        xStr = Replace(xStr, "tth", "th")
        xStr = Replace(xStr, "Nineth", "Ninth")
        ' Two or more parts take the plural, with Half becoming Halves; Numer 3 over 16 gives
        ' Sixteenths.
        If Numer > 1 Then
            If Denom = 2 Then
                xStr = "Halves"
            Else
                xStr = xStr & "s"
            End If
        End If

        ParseToFracPart = Trim(xStr)
    End Function

    ''' <summary>
    ''' Remainder with the quotient truncated toward zero, which for whole values matches Mod;
    ''' Modd(16, 12) is 4.
    ''' </summary>
    Private Function Modd(ByVal BaseNum As Double, ByVal xNum As Double) As Double
        Modd = BaseNum - xNum * Fix(BaseNum / xNum)
    End Function

    ''' <summary>
    ''' Euclid's algorithm on Doubles through Modd, returned as Integer. gcd(12, 16): the remainders
    ''' are 12, then 4, then 0, giving 4, so 12/16 shows as 3/4. A zero second argument returns 0,
    ''' and a zero first argument returns the second, so gcd(0, 16) is 16.
    ''' </summary>
    Private Function gcd(ByVal intA As Double, ByVal intB As Double) As Integer
        Dim intRemainder As Double

        If intB = 0.0# Then
            gcd = 0
        Else
            intRemainder = Modd(intA, intB)
            Do While intRemainder <> 0.0#
                intA = intB
                intB = intRemainder
                intRemainder = Modd(intA, intB)
            Loop
            gcd = CInt(intB)
        End If
    End Function

    ''' <summary>
    ''' Parses a feet-inch string into decimal feet. A leading minus is removed and remembered,
    ''' Classify picks the shape, and the matching parse function gives the magnitude. Text that
    ''' Classify rejects, or any runtime error, returns 0.
    ''' </summary>
    Private Function ParseEntry(ByVal xArg As String) As Double
        Dim NumberType As Integer
        Dim xStr As String
        Dim retval As Double
        Dim Xsign As Short

        On Error GoTo fault

        xStr = xArg

        '================ is this a negative value?... remove negative sign and
        '                 save sign value if yes

        If InStr(1, xStr, "-") = 1 Then    '... remove negative sign
            xStr = Mid(xStr, 2)     '     index 1 = first character
            Xsign = -1
        Else                        '... no negative value
            Xsign = 1               '     set sign to plus
        End If

        '================ Classify and verify the "numeric" object
        '                              for parsing / evaluation

        NumberType = Classify(xStr)

        ' Types 0 and 4 both go to the inch parser because a bare number is taken as inches, so
        ' "36" gives 3 feet. Types 3 and 7 combine the feet with the inch text after the hyphen.
        If Validate_Entry(NumberType) Then
            Select Case NumberType
                Case 0
                    retval = Numeric_Parse_Case4(xStr)
                Case 1
                    retval = Numeric_Parse_Case1(xStr)
                Case 4
                    retval = Numeric_Parse_Case4(xStr)
                Case 3, 7
                    retval = Numeric_Parse_Case7(xStr)
            End Select

            '================ Set decimal value of combined expression including
            '                 the sense of the operator (negative or positive)
            '                 "xStr" to the appropriate sign and
            '                 return the value
            ParseEntry = retval * Xsign
            Exit Function
        End If

fault:
        ParseEntry = 0
    End Function

    ''' <summary>
    ''' Accepts the five type codes the parse functions handle. The invalid mark 100 and the
    ''' unhandled sums 2, 5 and 6 are refused; for example "5'3"" with no hyphen sums to 5.
    ''' </summary>
    Private Function Validate_Entry(ByVal NumArg As Integer) As Boolean

        Select Case NumArg
            Case 0, 1, 3, 4, 7
                Validate_Entry = True   '... valid numeric object
            Case Else
                Validate_Entry = False  '... invalid numeric object
        End Select

    End Function

    ''' <summary>
    ''' Returns a type code from the marks the text holds, summing 1 for a foot mark, 2 for a hyphen
    ''' and 4 for an inch mark. So 0 is a bare number, 1 feet only, 4 inches only, 3 feet and hyphen
    ''' with no inch mark, and 7 the full form. Failed checks set the code to 100.
    ''' </summary>
    Private Function Classify(ByVal xStr As String) As Integer
        '================ Classify and verify the "numeric" object
        '================ was accepted. Remove leading and trailing spaces
        '================ before classifying the object

        xStr = Trim(xStr)

        '================ Classification:   if "-" we have a negative numeric object
        '                                   so we remove the operator from the object
        '                                   before classifying it

        If InStr(1, xStr, "-") = 1 Then
            ' The sign is stripped so that a leading minus does not count as the separator hyphen.
            xStr = Mid(xStr, 2)
        End If

        '================ Look for operators ("'" , "-" , '"')
        '                 and identify them, then to eariler definitions
        '                 so we can classify the object
        '                 this is preliminary filtering/testing

        Dim x1 As Integer = InStr(1, xStr, "'")         ' Feet designator
        Dim x2 As Integer = InStr(1, xStr, "-")         ' Fractional designator
        Dim x3 As Integer = InStr(1, xStr, Chr(34))     ' Inches designator

        '================ all inclusive test:
        Dim NumberType As Integer = CInt(If(x1 > 0, 1, 0)) + CInt(If(x2 > 0, 2, 0)) + CInt(If(x3 > 0, 4, 0))

        '================ value but no units... disregarded
        If x1 = 1 Then NumberType = 100    '  x'... invalid
        ' A foot or inch mark in the first position has no number before it, so the text is
        ' refused.
        If x3 = 1 Then NumberType = 100    '  x"... invalid

        '================ evaluate the object for case detection
        '                 including only valid object types

        Select Case NumberType
            ' A bare number is checked by the inch rules, the same as type 4, since it is read as
            ' inches.
            Case 0 : Numeric_Evaluate_Case4(NumberType, xStr)
            Case 1 : Numeric_Evaluate_Case1(NumberType, xStr, x1)
            Case 4 : Numeric_Evaluate_Case4(NumberType, xStr)
            Case 3, 7
                If NumberType = 7 Then
                    ' The marks must appear in order: foot mark, hyphen, inch mark. "5'-3"" stays
                    ' 7, while "5-3'" fails as type 3 because its hyphen comes before the foot
                    ' mark.
                    NumberType = If(x3 > x2 And x2 > x1, 7, 100)
                ElseIf NumberType = 3 Then
                    NumberType = If(x2 > x1, 3, 100)
                End If
                If (NumberType = 3 Or NumberType = 7) Then
                    Numeric_Evaluate_Case1(NumberType, xStr, x1)   '  full evaluation if case 1 or 7
                    ' Only the text after the first hyphen is checked as inches, e.g. "3 1/2""
                    ' from "5'-3 1/2"". A second hyphen there is refused, since a minus is allowed
                    ' only in front of the whole length.
                    Dim xS As String = Mid(xStr, x2 + 1)
                    If InStr(1, xS, "-") > 0 Then NumberType = 100 '  negative sign only valid for entire unit
                    If NumberType <> 100 Then Numeric_Evaluate_Case4(NumberType, xS) '... compose subfraction
                End If
        End Select

        Classify = NumberType

    End Function

    ''' <summary>
    ''' Marks Typ invalid unless the text before the foot mark at x1 is numeric, e.g. "5" in
    ''' "5'-3"". Typ is ByRef, so the caller's type code changes.
    ''' </summary>
    Private Sub Numeric_Evaluate_Case1(ByRef Typ As Integer, ByVal xStr As String, ByVal x1 As Integer)

        If Not IsNumeric(Trim(Mid(xStr, 1, x1 - 1))) Then Typ = 100

    End Sub

    ''' <summary>
    ''' Checks inch text by whether it has a space (a whole number followed by more) and a slash. It
    ''' sets Typ to 100 on a failed check and otherwise leaves Typ unchanged. A trailing inch mark
    ''' is left out of the numeric tests.
    ''' </summary>
    Private Sub Numeric_Evaluate_Case4(ByRef Typ As Integer, ByVal xStr As String)
        Dim xLen As Integer, Xsign As Integer
        Dim xS As String

        '...compensate for multiple blanks (10/09/02)

        Dim xx As Integer = InStr(1, xStr, " ")   ' one or more stacked values
        Dim x3 As Integer = InStr(1, xStr, "/")   ' Fractional designator

        ' 1 for a space and 2 for a slash: 0 is a plain number, 1 a number with a space, 2 a
        ' fraction only and 3 a whole number plus a fraction.
        Select Case CInt(If(xx > 0, 1, 0)) + CInt(If(x3 > 0, 2, 0))

            Case 0      '... numeric unit (both stacked and fraction is missing)
                If Right(xStr, 1) = "" & Chr(34) & "" Then
                    xLen = Len(xStr) - 1
                Else
                    xLen = Len(xStr)
                End If

                xS = Trim(Mid(xStr, 1, xLen))
                If Not IsNumeric(xS) Then Typ = 100

            Case 1      '... numeric unit (one integral part)
                ' Only the text before the first space is tested; what follows it is not checked
                ' here.
                xS = Trim(Mid(xStr, 1, xx - 1))
                If Not IsNumeric(xS) Then Typ = 100

            Case 2      '... numeric unit (one fractional part)
                xS = Trim(Mid(xStr, x3 + 1))
                If Right(xS, 1) = "" & Chr(34) & "" Then
                    xLen = Len(xS) - 1
                Else
                    xLen = Len(xS)
                End If

                ' A second slash in the denominator text is refused, as in "1/2/3".
                If InStr(1, xS, "/") > 0 Then Typ = 100

                ' A slash in position 1 leaves no numerator.
                If x3 = 1 Then Typ = 100                ' invalid object

                If Typ <> 100 Then
                    xS = Trim(Mid(xStr, x3 + 1, xLen))
                    If Not IsNumeric(xS) Then Typ = 100 '... denominator not numeric
                    xS = Trim(Mid(xStr, 1, (x3 - 1)))
                    If Not IsNumeric(xS) Then
                        Typ = 100                       '... numerator not numeric
                        Exit Sub
                    End If
                End If

            Case 3      '... numeric unit (integral and fractional)
                ' Xsign is reused as a flag here: the slash must come after the space, so "3 1/2"
                ' passes and "1/2 3" is refused.
                Xsign = If((x3 > xx), 3, 100)

                If Xsign = 3 Then   '... check further

                    xS = Trim(Mid(xStr, 1, xx - 1))
                    If Not IsNumeric(xS) Then
                        Typ = 100                       '... unit not numeric
                    End If
                    xS = Trim(Mid(xStr, x3 + 1))
                    If Right(xS, 1) = "" & Chr(34) & "" Then
                        xLen = Len(xS) - 1
                    Else
                        xLen = Len(xS)
                    End If

                    If InStr(1, xS, "/") > 0 Then Typ = 100

                    If x3 = 1 Then Typ = 100      '  invalid object

                    If Typ <> 100 Then
                        xS = Trim(Mid(xStr, x3 + 1, xLen))
                        If Not IsNumeric(xS) Then Typ = 100         '... denominator not numeric
                        ' The numerator is the text between the space and the slash.
                        xS = Trim(Mid(xStr, xx + 1, x3 - xx - 1))
                        If Not IsNumeric(xS) Then Typ = 100         '... numerator not numeric
                    End If
                End If

                If Xsign = 100 Then Typ = 100 '... invalid object

        End Select

    End Sub

    Private Function Numeric_Parse_Case0(ByVal xStr As String) As Double

        Numeric_Parse_Case0 = Val(Trim(xStr)) / 12

    End Function

    ''' <summary>
    ''' Val reads the leading number and stops at the first character it cannot use, so "5'" and
    ''' "5'-3"" both give 5. Val always takes "." as the decimal point, whatever the culture.
    ''' </summary>
    Private Function Numeric_Parse_Case1(ByVal xStr As String) As Double

        Numeric_Parse_Case1 = Val(Trim(xStr))

    End Function

    ''' <summary>
    ''' Reads inch text in the same four shapes that Numeric_Evaluate_Case4 checks and returns the
    ''' value in feet.
    ''' </summary>
    Private Function Numeric_Parse_Case4(ByVal xStr As String) As Double
        Dim xLenx As Integer
        Dim xU, xN, xD As String
        Dim retval As Double

        Dim xx As Integer = InStr(1, xStr, " ")   ' one or more stacked values
        Dim x3 As Integer = InStr(1, xStr, "/")   ' Fractional designator

        Select Case CInt(If(xx > 0, 1, 0)) + CInt(If(x3 > 0, 2, 0))

            ' Val stops at the inch mark, so "36"" gives 36 inches.
            Case 0      '... numeric unit
                xN = Trim(xStr)
                retval = Val(xN)


            Case 1      '... numeric unit with integral part only
                ' Only the whole number before the space is read; the text after it is ignored.
                xU = Trim(Mid(xStr, 1, xx - 1))
                retval = Val(xU)

            ' The text before the slash is divided by the text after it, with the inch mark cut
            ' off by length, so "3/8"" gives 0.375 inches.
            Case 2      '... numeric unit with fractional part only
                xN = Trim(Mid(xStr, x3 + 1))     '... strip leading and ending blanks
                If Right(xN, 1) = "" & Chr(34) & "" Then
                    xLenx = Len(xN) - 1
                Else
                    xLenx = Len(xN)
                End If

                xD = Trim(Mid(xStr, 1, x3 - 1))
                xN = Trim(Mid(xStr, x3 + 1, xLenx))
                retval = Val(xD) / Val(xN)

            ' Whole number plus fraction: "3 1/2"" gives 3 + 1/2 = 3.5 inches.
            Case 3      '... numeric unit with integral and fractional parts

                xU = Trim(Mid(xStr, 1, xx - 1))    '... strip leading and ending blanks
                Dim x7 As String = xU
                xN = Trim(Mid(xStr, x3 + 1))

                If Right(xN, 1) = "" & Chr(34) & "" Then
                    xLenx = Len(xN) - 1
                Else
                    xLenx = Len(xN)
                End If

                xN = Trim(Mid(xStr, (xx + 1), x3 - xx - 1))
                xD = xN
                xN = Trim(Mid(xStr, x3 + 1, xLenx))
                Dim xd1 As String = xN
                retval = Val(x7) + Val(xD) / Val(xd1)

        End Select

        ' Inches are divided by 12 so the result is in feet, like Numeric_Parse_Case1; 3.5 inches
        ' becomes about 0.2917.
        Numeric_Parse_Case4 = retval / 12   '... return normalized decimal value

    End Function

    ''' <summary>
    ''' Adds the feet, read by Val from the whole string (Val stops at the foot mark), to the inch
    ''' text after the first hyphen. The leading sign has already been removed by ParseEntry. "5'-3
    ''' 1/2"" gives 5 + 3.5/12, about 5.2917, and type 3 "5'-6" reads the 6 as inches, giving 5.5.
    ''' </summary>
    Private Function Numeric_Parse_Case7(ByVal xStr As String) As Double
        Dim x1 As String
        Dim xF1, xF2 As Double
        Dim x3 As Integer

        x3 = InStr(1, xStr, "-")       ' Fractional designator
        x1 = Mid(xStr, x3 + 1)
        xF1 = Numeric_Parse_Case1(xStr)
        xF2 = Numeric_Parse_Case4(x1)
        Numeric_Parse_Case7 = xF1 + xF2

    End Function

    ' ===============================================================
    ' NUMBER WORD TEXT CONVERSION CODE
    ' ---------------------------------------------------------------

    Private Function NumberToWord(ByVal Amount As Double, Optional ByVal CurrencyA As String = "", Optional ByVal CurrencyB As String = "") As String

        ' CurrencyA = main currency name  ex. Malaysian Ringgit
        ' CurrencyB = sub currency name   ex. Sen

        Dim StmainA As String
        Dim StmainB As String
        Dim StTemp As String
        Dim StX1 As String
        Dim StX2 As String
        Dim StEnd As String
        Dim StEnd1 As String
        Dim StEnd2 As String
        Dim x, xlen, modx As Integer

        Dim Aw As Integer
        Dim Bw As Integer
        Dim CASE1 As Integer

        ' Spells Amount in English words in three-digit groups, with an optional main and sub
        ' currency name. Every caller in this module passes no names, which gives the whole number
        ' plus "Point" and the two decimals spelled as a number. The result may carry spaces at
        ' either end, so callers Trim it.
        StmainA = ""
        StmainB = ""

        If Trim(CurrencyA) = "" Then
            Aw = 0
        Else
            Aw = 1
        End If

        If Trim(CurrencyB) = "" Then
            Bw = 0
        Else
            Bw = 2
        End If

        ' CASE1 is 0 with no names, 1 with the main name only, 2 with the sub name only and 3 with
        ' both.
        CASE1 = Aw + Bw

        ' StX1 is the amount rounded to two decimals and StX2 is the whole part, so 2.5 gives
        ' "2.50" and "2".
        StX1 = Format(Amount, "#0.00")
        StX2 = Format(Fix(Amount), "")

        If CASE1 = 2 Then
            ' With only a sub name, the whole amount is counted in hundredths, so 2.5 is spelled
            ' as 250 of that unit.
            StX1 = Format(Fix(Amount * 100), "")
            StX2 = Format(Fix(Amount * 100), "")
        End If

        ' These are the digits after the decimal point. "16.00" gives "00", which spells as
        ' nothing, so whole values get no "Point" part. Format writes the current culture's
        ' decimal symbol, so that is the one searched for.
        StEnd = Right(StX1, Len(StX1) - InStr(1, StX1, Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator))

        ' Plural suffixes for the main and sub names, used only when the value is above one.
        StEnd1 = If(Val(StX2) > 1, "s", "")
        StEnd2 = If(Val(StEnd) > 1, "s", "")

        ' FillZero pads the text to whole groups of three, and GroupNo counts down from the left,
        ' so the leftmost group gets the largest scale word. 1234 becomes "001234", read as "One
        ' Thousand" and then "Two Hundred Thirty Four".
        StTemp = FillZero(StX2)
        xlen = Len(StTemp) \ 3
        modx = 1
        For x = 1 To xlen
            StmainA = Trim(StmainA) & " " & Trim(Kgroup(Mid(StTemp, modx, 3), xlen - x + 1))
            modx = modx + 3
        Next

        ' The decimal digits are spelled as a whole number, so "50" reads "Fifty" and 2.5 gives
        ' "Two Point Fifty".
        StTemp = FillZero(StEnd)
        xlen = Len(StTemp) \ 3
        modx = 1
        For x = 1 To xlen
            StmainB = Trim(StmainB) & " " & Trim(Kgroup(Mid(StTemp, modx, 3), xlen - x + 1))
            modx = modx + 3
        Next

        ' Case 0 puts "Point" before any decimal words. Case 1 puts the main name after the
        ' decimals, or after the whole words when there are no decimals. Case 2 puts the sub name
        ' after the hundredths count. Case 3 joins the whole and decimal words with "And", each
        ' followed by its name.
        Select Case CASE1

            Case 0
                If Trim(StmainB) <> "" Then
                    StmainB = " Point " & Trim(StmainB)
                End If
            Case 1
                If Trim(StmainB) <> "" Then
                    StmainB = " Point " & Trim(StmainB) & " " & Trim(CurrencyA) & StEnd1
                ElseIf Trim(StmainA) <> "" Then
                    StmainB = " " & Trim(CurrencyA) & StEnd1
                Else
                    StmainB = ""
                End If
            Case 2
                If Trim(StmainA) <> "" Then
                    StmainA = Trim(StmainA) & " " & Trim(CurrencyB) & StEnd2
                End If
                StmainB = ""
            Case 3
                If Trim(StmainA) <> "" Then
                    StmainA = Trim(StmainA) & " " & Trim(CurrencyA) & StEnd1
                End If

                If Trim(StmainB) <> "" Then
                    If Trim(StmainA) <> "" Then
                        StmainB = " And " & Trim(StmainB) & " " & Trim(CurrencyB) & StEnd2
                    Else
                        StmainB = Trim(StmainB) & " " & Trim(CurrencyB) & StEnd2
                    End If
                End If
        End Select

        ' Either part may be empty, which leaves stray spaces for callers to trim.
        NumberToWord = Trim(StmainA) & " " & Trim(StmainB)

    End Function

    ''' <summary>
    ''' Spells one three-digit group: the hundreds digit, then the last two digits, then the scale
    ''' word for GroupNo, where 1 is the units group and 2 is thousands.
    ''' </summary>
    Private Function Kgroup(ByVal zX As String, ByVal GroupNo As Integer) As String
        Dim StmainA As String
        Dim StTemp As String
        Dim KATAByratus As String
        Dim KATASPULUH As String

        Select Case GroupNo

            Case 1 : StTemp = ""
            Case 2 : StTemp = "Thousand"
            Case 3 : StTemp = "Million"
            Case 4 : StTemp = "Billion"
            Case 5 : StTemp = "Trillion"
            Case 6 : StTemp = "Quadrillion"
            Case 7 : StTemp = "Quintillion"
            Case Else : StTemp = "Infinitillion"

        End Select

        ' An all-zero group gets no scale word, so 1000000 reads "One Million" with nothing for
        ' its zero thousands group.
        If Val(zX) = 0 Then StTemp = ""

        ' Each digit is read from a single character of zX, which FillZero has made three
        ' characters long.
        KATAByratus = ConvertHundred(Convert.ToInt32(Mid(zX, 1, 1), Globalization.CultureInfo.InvariantCulture))
        KATASPULUH = ConvertTenAndOne(Convert.ToInt32(Mid(zX, 2, 1), Globalization.CultureInfo.InvariantCulture), Convert.ToInt32(Mid(zX, 3, 1), Globalization.CultureInfo.InvariantCulture))
        StmainA = Trim(KATAByratus) & " " & Trim(KATASPULUH) & " " & StTemp
        Kgroup = StmainA

    End Function

    ''' <summary>
    ''' Gives the hundreds digit followed by Hundred, so 3 gives "Three Hundred"; 0 gives an empty
    ''' string.
    ''' </summary>
    Private Function ConvertHundred(ByVal Num As Integer) As String
        Dim StHund As String
        Dim StSpace As String
        Dim StTemp As String

        StHund = ""
        StSpace = ""

        If Num > 0 Then
            StHund = "Hundred"
        End If

        StTemp = ConvertOne(Num)
        If StTemp <> "" And StHund <> "" Then
            StSpace = " "
        End If

        ConvertHundred = Trim(StTemp) & StSpace & Trim(StHund)
    End Function

    ''' <summary>
    ''' Num1 is the tens digit and Num2 the ones digit. Tens 0 uses the ones word alone, tens 1 a
    ''' teen word, and the others a tens word plus the ones word: (4, 2) gives "Forty Two", and (4,
    ''' 0) gives "Forty " with a space that callers trim.
    ''' </summary>
    Private Function ConvertTenAndOne(ByVal Num1 As Integer, ByVal Num2 As Integer) As String
        Dim StTemp As String

        StTemp = ""

        Select Case Num1

            Case 0 : StTemp = Trim(ConvertOne(Num2))
            Case 1 : StTemp = Trim(ConvertTen(Num2))
            Case 2 : StTemp = "Twenty " & Trim(ConvertOne(Num2))
            Case 3 : StTemp = "Thirty " & Trim(ConvertOne(Num2))
            Case 4 : StTemp = "Forty " & Trim(ConvertOne(Num2))
            Case 5 : StTemp = "Fifty " & Trim(ConvertOne(Num2))
            Case 6 : StTemp = "Sixty " & Trim(ConvertOne(Num2))
            Case 7 : StTemp = "Seventy " & Trim(ConvertOne(Num2))
            Case 8 : StTemp = "Eighty " & Trim(ConvertOne(Num2))
            Case 9 : StTemp = "Ninety " & Trim(ConvertOne(Num2))

        End Select

        ConvertTenAndOne = StTemp
    End Function

    ''' <summary>
    ''' Maps the ones digit of a number from 10 to 19 to its teen word.
    ''' </summary>
    Private Function ConvertTen(ByVal Num As Integer) As String
        Dim StTemp As String

        StTemp = ""

        Select Case Num

            Case 0 : StTemp = "Ten"
            Case 1 : StTemp = "Eleven"
            Case 2 : StTemp = "Twelve"
            Case 3 : StTemp = "Thirteen"
            Case 4 : StTemp = "Fourteen"
            Case 5 : StTemp = "Fifteen"
            Case 6 : StTemp = "Sixteen"
            Case 7 : StTemp = "Seventeen"
            Case 8 : StTemp = "Eighteen"
            Case 9 : StTemp = "Nineteen"

        End Select

        ConvertTen = StTemp
    End Function

    ''' <summary>
    ''' Ones digit to word; 0 gives an empty string, so zero digits add nothing.
    ''' </summary>
    Private Function ConvertOne(ByVal Num As Integer) As String
        Dim StTemp As String

        StTemp = ""
        Select Case Num

            Case 0 : StTemp = ""
            Case 1 : StTemp = "One"
            Case 2 : StTemp = "Two"
            Case 3 : StTemp = "Three"
            Case 4 : StTemp = "Four"
            Case 5 : StTemp = "Five"
            Case 6 : StTemp = "Six"
            Case 7 : StTemp = "Seven"
            Case 8 : StTemp = "Eight"
            Case 9 : StTemp = "Nine"

        End Select

        ConvertOne = StTemp

    End Function

    ''' <summary>
    ''' Adds 3 - (length Mod 3) zeros, since Mod binds before the subtraction. "16" gets one zero to
    ''' make "016", and a length already a multiple of three gets three, so "123" becomes "000123",
    ''' whose leading zero group spells as nothing.
    ''' </summary>
    Private Function FillZero(ByVal xNum As String) As String

        FillZero = New String("0"c, (3 - Len(xNum) Mod 3)) & xNum

    End Function

    ''' <summary>
    ''' Spells an entered feet-inch string in words, so "5'-3 1/2"" gives "Five Feet and Three and
    ''' One-Half Inches". A leading minus wraps the text in parentheses, and text it cannot read
    ''' gives "*ERROR*". xStr is ByRef but only read.
    ''' </summary>
    Public Function ImpToWord(ByRef xStr As String) As String
        ' This function will return the text representation of the
        ' imperial value as a string.
        Dim Feet As Integer
        Dim Inc1 As Integer
        Dim Inc2 As Integer
        Dim Inc3 As Integer
        Dim x1 As Integer
        Dim x2 As Integer
        Dim x3 As Integer
        Dim n As Integer
        Dim rtn As String
        Dim xS As String
        Dim Xsign As Integer
        rtn = ""

        On Error GoTo fault

        xS = xStr

        '================ is this a negative value?... remove negative sign and
        '                 save sign value if yes

        If InStr(1, xS, "-") = 1 Then    '... remove negative sign
            xS = Mid(xS, 2)     '     index 1 = first character
            Xsign = -1
        Else                        '... no negative value
            Xsign = 1               '     set sign to plus
        End If
        '
        n = Classify(xS)

        ' Classify sees the text without its sign, and only types 1, 4 and 7 are spelled below.
        If Validate_Entry(n) Then
            Select Case n
                Case 1
                    ' The number is taken as everything but the last character; non-numeric text
                    ' makes CShort throw, and the handler returns "*ERROR*".
                    Feet = CShort(Left(xS, Len(xS) - 1))
                    rtn = Trim(NumberToWord(Feet, "", "")) & CStr(IIf(Feet > 1, " Feet", " Foot"))
                Case 4
                    x1 = InStr(1, xS, " ")
                    x3 = InStr(1, xS, "/")
                    ' x1 is the space and x3 the slash. With neither, the text is a whole inch
                    ' count before the inch mark, so "3"" gives "Three Inches".
                    If x1 = 0 Then
                        If x3 = 0 Then
                            Inc1 = CShort(Left(xS, Len(xS) - 1))
                            rtn = Trim(NumberToWord(Inc1, "", "")) & CStr(IIf(Inc1 > 1, " Inches", " Inch"))
                        Else
                            ' With no space, x1 is 0, so Mid starts at 1 and the numerator is all
                            ' the text before the slash. Inc1 stays 0, so the unit is Inch: "3/8""
                            ' gives "Three-Eighths Inch".
                            Inc2 = Convert.ToInt32(Mid(xS, x1 + 1, x3 - x1 - 1), Globalization.CultureInfo.InvariantCulture)
                            Inc3 = Convert.ToInt32(Replace(Mid(xS, x3 + 1), Chr(34), ""), Globalization.CultureInfo.InvariantCulture)
                            rtn = Trim(NumberToWord(Inc2, "", "")) & "-" & Trim(ParseToFracPart(Inc3, Inc2)) & CStr(IIf(Inc1 > 1, " Inches", " Inch"))
                        End If
                    Else
                        ' Whole inches before the space, then the fraction: "3 1/2"" gives "Three
                        ' and One-Half Inches".
                        Inc1 = Convert.ToInt32(Mid(xS, 1, x1 - 1), Globalization.CultureInfo.InvariantCulture)
                        Inc2 = Convert.ToInt32(Mid(xS, x1 + 1, x3 - x1 - 1), Globalization.CultureInfo.InvariantCulture)
                        Inc3 = Convert.ToInt32(Replace(Mid(xS, x3 + 1), Chr(34), ""), Globalization.CultureInfo.InvariantCulture)
                        rtn = Trim(NumberToWord(Inc1, "", "")) & " and " & Trim(NumberToWord(Inc2, "", "")) & "-" & _
                              Trim(ParseToFracPart(Inc3, Inc2)) & CStr(IIf(Inc1 > 1, " Inches", " Inch"))
                    End If
                ' Here x2 is the foot mark, not the hyphen. The inch parts start at x2 + 2, which
                ' takes the hyphen to follow the foot mark directly.
                Case 7
                    x2 = InStr(1, xS, "'")
                    x1 = InStr(1, xS, " ")
                    x3 = InStr(1, xS, "/")
                    Feet = Convert.ToInt32(Mid(xS, 1, x2 - 1), Globalization.CultureInfo.InvariantCulture)
                    If x3 = 0 Then      ' no fraction
                        ' No slash: "5'-3"" gives "Five Feet and Three Inches".
                        Inc1 = Convert.ToInt32(Replace(Mid(xS, x2 + 2), Chr(34), ""), Globalization.CultureInfo.InvariantCulture)
                        rtn = Trim(NumberToWord(Feet, "", "")) & CStr(IIf(Feet > 1, " Feet", " Foot")) & " and " & Trim(NumberToWord(Inc1, "", "")) & CStr(IIf(Inc1 > 1, " Inches", " Inch"))
                    ElseIf x1 = 0 Then  ' no whole inch
                        ' "5'-1/2"": the numerator lies between the hyphen and the slash; Inc1
                        ' stays 0, so the unit is Inch.
                        Inc2 = Convert.ToInt32(Mid(xS, x2 + 2, x3 - x2 - 2), Globalization.CultureInfo.InvariantCulture)
                        Inc3 = Convert.ToInt32(Replace(Mid(xS, x3 + 1), Chr(34), ""), Globalization.CultureInfo.InvariantCulture)
                        rtn = Trim(NumberToWord(Feet, "", "")) & CStr(IIf(Feet > 1, " Feet", " Foot")) & " and " & Trim(NumberToWord(Inc2, "", "")) & "-" & Trim(ParseToFracPart(Inc3, Inc2)) & CStr(IIf(Inc1 > 1, " Inches", " Inch"))
                    Else                ' everything
                        ' "5'-3 1/2"": the whole inches lie between the hyphen and the space, and
                        ' the numerator between the space and the slash.
                        Inc1 = Convert.ToInt32(Mid(xS, x2 + 2, x1 - x2 - 2), Globalization.CultureInfo.InvariantCulture)
                        Inc2 = Convert.ToInt32(Mid(xS, x1 + 1, x3 - x1 - 1), Globalization.CultureInfo.InvariantCulture)
                        Inc3 = Convert.ToInt32(Replace(Mid(xS, x3 + 1), Chr(34), ""), Globalization.CultureInfo.InvariantCulture)
                        rtn = Trim(NumberToWord(Feet, "", "")) & CStr(IIf(Feet > 1, " Feet", " Foot")) & " and " & Trim(NumberToWord(Inc1, "", "")) & " and " & Trim(NumberToWord(Inc2, "", "")) & "-" & Trim(ParseToFracPart(Inc3, Inc2)) & CStr(IIf(Inc1 > 1, " Inches", " Inch"))
                    End If
                ' Types 0 and 3 pass Validate_Entry but have no word form here, so a bare number
                ' or "5'-6" without an inch mark gives "*ERROR*".
                Case Else
                    GoTo fault
            End Select
        End If

        ' An invalid type skips the Select and leaves rtn empty, which also ends in "*ERROR*".
        If Trim(rtn) <> "" Then
            If Xsign = -1 Then
                ImpToWord = "(" & rtn & ")"
            Else
                ImpToWord = rtn
            End If
        Else
            GoTo fault
        End If
        Exit Function

fault:
        ImpToWord = "*ERROR*"
    End Function


End Module
