Module ZentarelCheck

#Region "Checking"
    ''' <summary>
    ''' Both checks run even if the first fails, so every message is shown.
    ''' </summary>
    Public Function RunModChecksOK() As Boolean

        ''Make sure that provided data makes sense without doing analysis
        RunModChecksOK = True

        ''Check For Input
        If Not (ChkForInputOK()) Then
            RunModChecksOK = False
        End If

        ''Check Element Locations
        If Not (ChkDistancesOK()) Then
            RunModChecksOK = False
        End If

    End Function

    Public Function ChkForInputOK() As Boolean

        On Error GoTo LErr

        ' Returns False unless every check passes.
        ChkForInputOK = False

        'Check length of inputs
        Dim TotLn, TempA, TempB As Integer

        Dim CritError As Boolean = False
        TempA = eVn + iVn
        TempB = pLn + uLn + tLn + mLn + fDn
        TotLn = TempA + TempB + sPn + sSn
        ' With no input at all, one message is shown. Otherwise all critical errors are collected
        ' before the single exit.
        If TotLn = 0 Then
            MsgBox("No input for calculation")
            Exit Function

        ElseIf TempA = 0 Then
            MsgBox("No beam properties included in input")
            CritError = True

        End If

        'Start Checking conditions
        'First check the reaction points
        'need at least one node for analysis
        If Not (ChkSupports()) Then
            MsgBox("Number/location of supports is erroneous in input")
            CritError = True
        End If

        ''need at least a single spring support/rigid support value
        '20th August 2006 - include forced displacement as necessary input
        If TempB = 0 Then
            MsgBox("No loads/displacements included in input")
            CritError = True

        End If

        If CritError Then Exit Function

        ChkForInputOK = True
        Exit Function

LErr:
        MsgBox("There appears to be a problem with the input data." + vbCrLf + _
            "Please edit input through the properties box", vbCritical, "Input Data modChecking Routine")

    End Function

    Public Function ChkDistancesOK() As Boolean
        'need to check user input to make sure that data makes sense
        'and not over chosen span for any custom input.

        On Error Resume Next
        ChkDistancesOK = True
        Dim cnt As Integer
        Dim LnErr As String = "Elements outside boundaries are:" & vbCrLf

        'Point Loads
        For cnt = 1 To pLn
            If pDis(cnt) > mod_Span Then
                ChkDistancesOK = False
                LnErr &= "Point Load " & cnt & vbCrLf
            End If
        Next cnt

        'Udls
        For cnt = 1 To uLn
            If uDisa(cnt) > mod_Span Or uDisb(cnt) > mod_Span Then
                ChkDistancesOK = False
                LnErr &= "UDL " & cnt & vbCrLf
            End If
        Next cnt

        'tdls
        For cnt = 1 To tLn
            If tDisa(cnt) > mod_Span Or tDisb(cnt) > mod_Span Then
                ChkDistancesOK = False
                LnErr &= "TDL " & cnt & vbCrLf
            End If
        Next cnt

        'mloads
        For cnt = 1 To mLn
            If mDis(cnt) > mod_Span Then
                ChkDistancesOK = False
                LnErr &= "Moment Load " & cnt & vbCrLf
            End If
        Next cnt

        'supports
        For cnt = 1 To sPn
            If sDis(cnt) > mod_Span Then
                ChkDistancesOK = False
                LnErr &= "Rigid Support " & cnt & vbCrLf
            End If
        Next cnt

        For cnt = 1 To sSn
            If ssDis(cnt) > mod_Span Then
                ChkDistancesOK = False
                LnErr &= "Spring Support " & cnt & vbCrLf
            End If
        Next cnt

        'Fixed Displacement
        For cnt = 1 To fDn
            If fDis(cnt) > mod_Span Then
                ChkDistancesOK = False
                LnErr &= "Fixed Displacement " & cnt & vbCrLf
            End If
        Next cnt


        For cnt = 1 To eVn
            If eDisb(cnt) > mod_Span Then
                ChkDistancesOK = False
                LnErr &= "E-value " & cnt & vbCrLf
            End If
        Next cnt

        For cnt = 1 To iVn
            If iDisb(cnt) > mod_Span Then
                ChkDistancesOK = False
                LnErr &= "I-value " & cnt & vbCrLf
            End If
        Next cnt


        If Not (ChkDistancesOK) Then MsgBox(LnErr, vbCritical, "Input Data modChecking Routine")

    End Function

    Public Function ChkSupports() As Boolean

        ChkSupports = True

        Dim SumSups As Integer
        Dim cnt As Integer
        Dim TotDisPos As Double
        Dim AllAtFirst As Boolean = True

        SumSups = sSn + sPn
        If SumSups = 0 Then
            ChkSupports = False
            Exit Function
        End If

        ' A single pin or roller is rejected. A single fixed support passes, and so does a
        ' spring-only set with no rigid supports.
        If sPn = 1 And (sType(1) = PlotSupportModule.SupportType.PIN Or sType(1) = PlotSupportModule.SupportType.ROLLER) Then
            ChkSupports = False
            Exit Function
        End If

        If sPn > 1 Then

            For cnt = 1 To sPn
                TotDisPos += sDis(cnt)
                If sDis(cnt) <> sDis(1) Then AllAtFirst = False
            Next cnt

            ' All rigid supports sit at zero.
            If TotDisPos = 0 Then

                ChkSupports = False

            ElseIf sDis(1) > 0 Then
                ' This rejects the input when every support sits at the first support's position,
                ' e.g. 2,2,2. If the first support is at zero, this test is skipped.
                If AllAtFirst Then

                    ChkSupports = False
                End If
            End If
        End If


    End Function
#End Region

End Module
