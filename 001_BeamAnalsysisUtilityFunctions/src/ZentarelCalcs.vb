' Runs a beam finite element analysis over module-level arrays that are shared with routines
' defined elsewhere. BW_FiniteElementAnalysis fixes the order of work: mesh, array sizing, loads
' and supports, then each element's stiffness built in eStiff and added into oStiff, then springs,
' forced displacements and restraints, then the solve. Each node owns equations 2n-1 and 2n, and
' the odd one is copied out as the nodal value mod_nVd. Element end forces and support reactions
' are recovered only when AnalysisError is still False after the solve, because they read
' mod_Delta.
Imports System.Math

Module ZentarelCalcs

    Public AnalysisError As Boolean

    Public Sub BW_FiniteElementAnalysis()

        On Error GoTo LErr
        ' The flag is reset on every run so that a failure from an earlier solve does not block
        ' result recovery this time.
        AnalysisError = False
        'Modify the Mesh

        BW_ModMeshIt()

        ''Redimension the Matrices
        BW_RedimMats()

        ''Load File Applications
        BW_ApplyLoads()

        ''Apply Supports
        BW_Apply_Sup()

        ''Stiffness Matrices & Assembly

        For Ele As Integer = 1 To mod_nEl
            Dim Nodei = mod_nPi(Ele)
            Dim Nodej = mod_nPj(Ele)
            BW_EleStiff(Ele, Nodei, Nodej)
            BW_AddEle(Nodei, Nodej)
        Next Ele

        ''Spring Support Application
        BW_Apply_SS()

        ''Forced Displacmeent Application 'Rayleigh Method
        BW_Apply_FD()

        ''Modify For Restrained Freedoms
        BW_Restraint()

        ''Gauss-Elimination Solver
        BW_Solver()

        ''Back Solve for Other Members
        If AnalysisError = False Then

            For Ele As Integer = 1 To mod_nEl
                BW_EleAct(Ele)
            Next Ele

            BW_Reactions()
        End If
        Exit Sub

LErr:
        MsgBox("Calculation Error - Aborting", vbCritical, "FiniteElementAnalysis Subroutine")

    End Sub

    Public Sub BW_RedimMats()

        ' ReDim clears every array to zero. BW_AddEle depends on this because it accumulates with
        ' +=, so stale stiffness from an earlier run would otherwise be added again.
        ReDim oStiff(0 To mod_nEqn, 0 To mod_nEqn + 1)
        ReDim mod_Delta(0 To mod_nEqn)
        ReDim mod_nVd(0 To mod_nNp)
        ReDim mod_nSf(0 To (2 * mod_nNp))
        ReDim mod_nMt(0 To (mod_nNp))
        ReDim mod_vTh(0 To 2, 0 To mod_nNp)
        ReDim f_App(0 To 4, 0 To mod_nEl)

    End Sub

    Public Sub BW_EleStiff(ByVal m As Integer, ByVal i As Long, ByVal j As Long)

        Dim s As Double
        ' The matrix is built as a scale factor times a fixed pattern. For example, L=2 with a
        ' product of 8 gives s=1, so k11=12, k12=12, k22=16 and k24=8.
        s = (mod_yMe(m) * mod_sMa(m)) / mod_L(m) ^ 3

        eStiff(1, 1) = s * (12)
        eStiff(1, 2) = s * 6 * mod_L(m)
        eStiff(1, 3) = -eStiff(1, 1)
        eStiff(1, 4) = eStiff(1, 2)

        eStiff(2, 1) = eStiff(1, 2)
        eStiff(2, 2) = s * 4 * mod_L(m) ^ 2
        eStiff(2, 3) = -eStiff(2, 1)
        eStiff(2, 4) = s * 2 * mod_L(m) ^ 2

        ' Row 3 is row 1 negated, and row 4 mirrors column 4. The result is the symmetric 4x4
        ' pattern [12,6L,-12,6L; 6L,4L²,-6L,2L²; …].
        For col As Integer = 1 To 4
            eStiff(3, col) = -eStiff(1, col)
        Next col

        For row As Integer = 1 To 3
            eStiff(4, row) = eStiff(row, 4)
        Next row

        eStiff(4, 4) = eStiff(2, 2)

    End Sub

    Public Sub BW_AddEle(ByVal i As Integer, ByVal j As Integer)

        Dim RStiff As Integer
        Dim CStiff As Integer

        For Rele As Integer = 1 To 4

            For Cele As Integer = 1 To 4

                ' Local freedoms 1 and 2 map to node i and local freedoms 3 and 4 map to node j.
                ' For example, i=3 and j=4 send local rows 1 to 4 into global rows 5, 6, 7 and 8.
                If Rele < 3 Then RStiff = 2 * i - 2 + Rele
                If Rele >= 3 Then RStiff = 2 * j - 2 + Rele - 2

                If Cele < 3 Then CStiff = 2 * i - 2 + Cele
                If Cele >= 3 Then CStiff = 2 * j - 2 + Cele - 2

                oStiff(RStiff, CStiff) = oStiff(RStiff, CStiff) + eStiff(Rele, Cele)

            Next Cele
        Next Rele

    End Sub

    Public Sub BW_Restraint()

        For Rst As Integer = 1 To mod_nEqn

            ' A forced displacement of exactly zero cannot be told apart from no forced
            ' displacement. Such a freedom is therefore held only if mod_nRest marks it.
            If mod_nRest(Rst) = 1 Or mod_fDisp(Rst) <> 0 Then

                If mod_fDisp(Rst) <> 0 Then
                    mod_f(Rst) = mod_fDisp(Rst)
                Else
                    mod_f(Rst) = 0
                End If

                For Cst As Integer = 1 To mod_nEqn

                    ' Only the row is replaced with an identity row, so the equation reads
                    ' Delta(Rst) equal to the prescribed value. The column entries are left as
                    ' they are.
                    If Rst <> Cst Then oStiff(Rst, Cst) = 0
                    If Rst = Cst Then oStiff(Rst, Cst) = 1

                Next Cst
            End If
        Next Rst

    End Sub

    Private Sub BW_Solver()

        BW_ModGaussElim(oStiff, mod_Delta, mod_f, mod_nEqn)

        If AnalysisError = False Then
            For i = 1 To mod_nNp
                ' Only the odd equation of each node is copied out. The even one stays in
                ' mod_Delta.
                mod_nVd(i) = mod_Delta(2 * i - 1)
            Next i
        End If
    End Sub

    Public Sub BW_EleAct(ByVal m As Integer)

        Dim i As Integer = mod_nPi(m)
        Dim j As Integer = mod_nPj(m)

        ''Find Element Displacements
        mod_eLd(1) = mod_Delta((2 * i) - 1)
        ' eStiff is shared and was overwritten during assembly, so it is rebuilt for this element
        ' before it is multiplied.
        mod_eLd(2) = mod_Delta(2 * i)
        mod_eLd(3) = mod_Delta((2 * j) - 1)
        mod_eLd(4) = mod_Delta(2 * j)

        ''Stiffness Matrix for Applied Loading
        BW_EleStiff(m, i, j)

        ''Find End Moments

        ''Find the end moments for element due to deflections
        BW_MatrixMul(eStiff, mod_eLd, mod_mEf)

        ''Shear Force and Bending Moment Equations
        mod_nSf(2 * m) = mod_mEf(1) - f_App(1, m)
        ' The right-end shear goes into slot 2m+1, with its sign flipped relative to the left end.
        ' Slot 1 is never written, because 2m is at least 2 and 2m+1 is at least 3.
        mod_nSf(2 * m + 1) = -mod_mEf(3) + f_App(3, m)

        mod_nMt(m) = mod_mEf(2) - f_App(2, m)

        If m = mod_nEl Then
            ' mod_nMt has one slot per element start. Only the last element also fills the slot at
            ' its far end.
            mod_nMt(m + 1) = -mod_mEf(4) + f_App(4, m)
        End If

    End Sub

    Public Sub BW_MatrixMul(ByVal xMat(,) As Double, ByVal yMat() As Double, ByVal zMat() As Double)

        Dim a As Integer = 4
        Dim i As Integer, j As Integer, Sum_Renamed As Double

        For i = 1 To a
            Sum_Renamed = 0

            For j = 1 To a
                Sum_Renamed = Sum_Renamed + xMat(i, j) * yMat(j)
            Next j

            zMat(i) = Sum_Renamed
        Next i

    End Sub

    Public Sub BW_Reactions()

        On Error Resume Next
        Dim Rnum As Integer
        Dim CountSup As Integer

        ''Count Number Of Reactions
        For Sup As Integer = 1 To sPn

            Select Case sType(Sup)
                Case PlotSupportModule.SupportType.PIN, PlotSupportModule.SupportType.ROLLER

                    CountSup = 1
                Case PlotSupportModule.SupportType.FIXED

                    CountSup = 2
                Case Else
                    CountSup = 0

            End Select

            Rnum = Rnum + CountSup
        Next Sup

        ' Under On Error Resume Next, a failing statement in this routine is skipped without any
        ' message.
        ReDim SupReact(0 To Rnum, 0 To 2)
        ReDim Preserve pDis(0 To 20)
        ReDim Preserve mDis(0 To 20)

        ''Applied loads at supports
        Dim PActive As Integer = 1
        Dim pDisV As Double
        Dim mDisV As Double

        For Sup As Integer = 1 To sPn

            For Node As Integer = 1 To mod_nNp

                ' A support is matched to a node when the two positions are within mod_PREC of
                ' each other.
                If Abs(mod_X(Node) - sDis(Sup)) <= mod_PREC Then

                    pDisV = 0
                    mDisV = 0

                    For a As Integer = 1 To 20

                        ' Every load found at a node is added; slots past the loads read as
                        ' errors and are skipped.
                        If Abs(mod_X(Node) - pDis(a)) <= mod_PREC Then pDisV += pLoad(a)

                        If Abs(mod_X(Node) - mDis(a)) <= mod_PREC Then mDisV += mLoad(a)

                    Next a

                    Dim LNode As Integer
                    Dim RNode As Integer

                    LNode = Node - 1
                    ' The reaction adds the right-end shear of the element on the left to the
                    ' left-end shear of the element on the right, plus any point load applied
                    ' there. At the first node, LNode is 0, so the unwritten slot mod_nSf(1)
                    ' contributes zero.
                    RNode = Node

                    ''Reaction
                    SupReact(Sup, 1) = mod_nSf(2 * LNode + 1) - mod_nSf(2 * RNode) + pDisV

                    If sType(Sup) = PlotSupportModule.SupportType.FIXED Then
                        ' At the span end the stored moment is negated, and PActive is reset to 1
                        ' after use.
                        If Abs(mod_X(Node) - mod_Span) <= mod_PREC Then PActive = -1
                        SupReact(Sup, 2) = (PActive * mod_nMt(Node)) + mDisV
                        PActive = 1
                    Else
                        SupReact(Sup, 2) = 0
                    End If

                    ' Setting the loop variable to mod_nNp makes Next end the node loop after the
                    ' first matching node.
                    Node = mod_nNp
                End If
            Next Node
        Next Sup

    End Sub

End Module
