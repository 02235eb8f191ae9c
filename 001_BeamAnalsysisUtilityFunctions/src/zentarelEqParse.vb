Module zentarelEqParse
    Private Primitives As Collection

    Public Function EvaluateExpr(ByVal expr As String) As Double

        Dim ch As String
        Dim cmhp As Boolean
        Dim upper As String
        Dim downer As String
        Dim next_ch As String
        Dim i As Integer
        Dim test As Boolean
        Dim value As String
        Dim code_error As Integer
        Dim cntr As Integer ' parentheses counter

        Dim last_op_i As Integer ' op we'll do next
        Dim last_op_prec As Integer ' precedence level of op we'll do next

        ' Remove leading and trailing spaces from expr.
        expr = Trim(expr)

        ' See if the string is empty.
        If Len(expr) = 0 Then
            ' An empty operand, such as the right side of "5+", counts as 0 instead of raising an
            ' error.
            EvaluateExpr = 0
            Exit Function
        End If

        ' Examine the string to find the last operator
        ' with the lowest precedence level that is not inside parentheses.
        test = True ' Used to detect unary negation.
        cntr = 0    ' Count open parens.
        ' 11 is above every operator level, so it is still 11 after the scan only when no operator
        ' lies outside brackets.
        last_op_prec = 11 '11 = Higher than any operator's precedence.
        For i = 1 To Len(expr)
            ch = Mid$(expr, i, 1)

            ' test stays True after an operator, an opening bracket, or spaces that follow these. A
            ' + or - met while it is True is unary and is never chosen as the split point, so
            ' "3*-2" splits at "*" and "-2" becomes a negation. After a closing bracket it is binary.
            cmhp = False 'Current might have precedence over last op.
            If ch = " " Then
                cmhp = test
            ElseIf ch = "(" Then
                cntr = cntr + 1
                cmhp = True
            ElseIf ch = ")" Then
                cntr = cntr - 1
                cmhp = False
                If cntr < 0 Then
                    Err.Raise(vbObjectError + 1001, "EvaluateExpr", _
                        "Too many )s in '" & expr & "'")
                End If
            ElseIf cntr = 0 Then
                If (ch = "^" Or ch = "*" Or ch = "/" Or ch = "\" Or _
                    ch = "%" Or ch = "+" Or ch = "-") Then
                    cmhp = True

                    ' The lowest level is applied last, so the text splits at it. Using >= lets a
                    ' later operator of equal level win, which groups left to right: "8-3-2" is
                    ' (8-3)-2 = 3 and "2^3^2" is (2^3)^2 = 64. Backslash and % rank below * and /,
                    ' so "7*5%4" is 35 Mod 4 = 3.
                    Select Case ch
                        Case "^"
                            If (last_op_prec >= 9) Then
                                last_op_prec = 9
                                last_op_i = i
                            End If
                        Case "*", "/"
                            If (last_op_prec >= 8) Then
                                last_op_prec = 8
                                last_op_i = i
                            End If
                        Case "\"
                            If (last_op_prec >= 6) Then
                                last_op_prec = 6
                                last_op_i = i
                            End If
                        Case "%"
                            If (last_op_prec >= 5) Then
                                last_op_prec = 5
                                last_op_i = i
                            End If
                        Case "+", "-"
                            ' The sign of an exponent, as in 2.9E+7, is part of the number.
                            If (test = False And last_op_prec >= 4) And Not (i > 2 AndAlso UCase$(Mid$(expr, i - 1, 1)) = "E" AndAlso IsNumeric(Mid$(expr, i - 2, 1))) Then
                                last_op_prec = 4
                                last_op_i = i
                            End If
                    End Select
                End If
            End If
            test = cmhp
        Next i

        ' See if there were too many ('s.
        If cntr <> 0 Then Err.Raise(vbObjectError + 1002, "EvaluateExpr", _
            "Missing ) in '" & expr & "'")

        ' If last_op_prec = 11, there is no operator. A leading minus binds looser than a power, so
        ' "-x^2" is left to the negation below and gives -(x^2).
        If last_op_prec < 11 And Not (last_op_prec = 9 And Left$(expr, 1) = "-") Then
            ' There's an operator that is not in parentheses.
            upper = Left$(expr, last_op_i - 1)
            ' For "2+3*4" the split is at i = 2, so upper is "2" and downer is "3*4".
            downer = Right$(expr, Len(expr) - last_op_i)

            Select Case Mid$(expr, last_op_i, 1)
                Case "^"
                    EvaluateExpr = _
                        EvaluateExpr(upper) ^ _
                        EvaluateExpr(downer)
                Case "*"
                    EvaluateExpr = _
                        EvaluateExpr(upper) * _
                        EvaluateExpr(downer)
                Case "/"
                    EvaluateExpr = _
                        EvaluateExpr(upper) / _
                        EvaluateExpr(downer)
                Case "\"
                    EvaluateExpr = _
                        EvaluateExpr(upper) \ _
                        EvaluateExpr(downer)
                Case "%"
                    EvaluateExpr = _
                        EvaluateExpr(upper) Mod _
                        EvaluateExpr(downer)
                Case "+"
                    EvaluateExpr = _
                        EvaluateExpr(upper) + _
                        EvaluateExpr(downer)
                Case "-"
                    EvaluateExpr = _
                        EvaluateExpr(upper) - _
                        EvaluateExpr(downer)
            End Select
            Exit Function
        End If

        ' If we get this far, the expression has no operators.
        ' Check for enclosing parentheses.
        If Left$(expr, 1) = "(" And Right$(expr, 1) = ")" Then
            EvaluateExpr = EvaluateExpr(Mid$(expr, 2, Len(expr) - 2))
            Exit Function
        End If

        ' Check for negation.
        If Left$(expr, 1) = "-" Then
            EvaluateExpr = -EvaluateExpr(Right$(expr, Len(expr) - 1))
            Exit Function
        End If

        ' Check for a unary +.
        If Left$(expr, 1) = "+" Then
            EvaluateExpr = EvaluateExpr(Right$(expr, Len(expr) - 1))
            Exit Function
        End If

        ' A length above 5 means at least one character sits between the brackets, as in "sin(x)".
        ' next_ch drops the four-letter prefix and the closing bracket. Angles are in radians.
        If Len(expr) > 5 And Right$(expr, 1) = ")" Then
            downer = LCase$(Left$(expr, 4))
            next_ch = Mid$(expr, 5, Len(expr) - 5)
            Select Case downer
                Case "sin("
                    EvaluateExpr = Math.Sin(EvaluateExpr(next_ch))
                    Exit Function
                Case "cos("
                    EvaluateExpr = Math.Cos(EvaluateExpr(next_ch))
                    Exit Function
                Case "tan("
                    EvaluateExpr = Math.Tan(EvaluateExpr(next_ch))
                    Exit Function
                Case "sqr("
                    EvaluateExpr = Math.Sqrt(EvaluateExpr(next_ch))
                    Exit Function
            End Select
        End If

        ' Look up the value in the table.
        On Error Resume Next
        ' Collection keys match regardless of letter case. If the key is missing, or doExpr has
        ' not set a variable, the lookup fails and the text is read as a number instead.
        value = Primitives(expr)
        code_error = Err.Number
        On Error GoTo 0

        If code_error = 0 Then
            ' Literal text is parsed with the current culture's number format.
            EvaluateExpr = CDbl(value)
        Else
            ' It's not in the table. Assume it's a number.
            On Error Resume Next
            EvaluateExpr = CDbl(expr)
            code_error = Err.Number
            On Error GoTo 0

            If code_error <> 0 Then Err.Raise(code_error, _
                "EvaluateExpr", "Error evaluating '" & _
                expr & "' as a constant.")
        End If
    End Function

    ' Evaluate the mathematic string for the given name and value
    Public Function doExpr(ByVal expr As String, ByVal name As String, ByVal nameValue As Double) As Double
        ' Each call makes a new Collection, so only the one name given here is defined and any
        ' earlier variable is dropped.
        Primitives = New Collection
        Primitives.Add(nameValue, name)
        Return EvaluateExpr(expr)
    End Function

End Module
