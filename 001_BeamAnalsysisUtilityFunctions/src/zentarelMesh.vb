'modMesh, build mesh function
Option Explicit
Module zentarelMesh
  
  ''' <summary>
  ''' Stores region i of the E distribution. Only the fields used by the chosen type keep values,
  ''' and the others are set to 0 or NA. Ends given backwards are swapped so that eDisa &lt;= eDisb,
  ''' which GetE's eDisa &lt; x &lt;= eDisb test relies on.
  ''' </summary>
  Sub EvnData(i As Integer, xeType As Integer, ConstVal As Double, CurveVal As String, LinearStr As Double, LinearEnd As Double, SegStr As Double, SegEnd As Double)
    eType(i) = xeType
    Select Case xeType
      Case Constant_E 'constant load
        eConstVal(i) = ConstVal : eValA(i) = 0 : eValB(i) = 0 : eExp(i) = NA
      Case Linear_E 'linear load
        eConstVal(i) = 0 : eExp(i) = NA : eValA(i) = LinearStr : eValB(i) = LinearEnd
      Case Exponential_E 'curve load
        eConstVal(i) = 0 : eValA(i) = 0 : eValB(i) = 0 : eExp(i) = CurveVal
    End Select
    eDisa(i) = SegStr : eDisb(i) = SegEnd
    If eDisa(i) > eDisb(i) Then
      Dim a As Double
      a = eDisa(i) : eDisa(i) = eDisb(i) : eDisb(i) = a
    End If
  End Sub
  Sub IvnData(i As Integer, xiType As Integer, ConstVal As Double, CurveVal As String, LinearStr As Double, LinearEnd As Double, SegStr As Double, SegEnd As Double)
    iType(i) = xiType
    Select Case xiType
    Case Constant_I 'constant load
      iConstVal(i) = ConstVal : iValA(i) = 0 : iValB(i) = 0 : iExp(i) = NA
    Case Linear_I 'linear load
      iConstVal(i) = 0 : iExp(i) = NA : iValA(i) = LinearStr : iValB(i) = LinearEnd
    Case Exponential_I 'curve load
      iConstVal(i) = 0 : iValA(i) = 0 : iValB(i) = 0 : iExp(i) = CurveVal
    End Select
    iDisa(i) = SegStr : iDisb(i) = SegEnd
    If iDisa(i) > iDisb(i) Then
      Dim a As Double
      a = iDisa(i) : iDisa(i) = iDisb(i) : iDisb(i) = a
    End If
  End Sub
  ''' <summary>
  ''' Builds the mesh in a fixed order: gather every key position into Dis, sort it, turn positions
  ''' into gap lengths, drop zero gaps, split each gap into elements, then place nodes and fill
  ''' per-element data. Each step reads the Dis left by the one before, so the order cannot change.
  ''' </summary>
  Sub BW_ModMeshIt()
    On Error GoTo L0 'OverFlow
    Dim DiSend As Integer
    DiSend = pLn + 2 * (uLn + tLn) + mLn + sPn + sSn + fDn + (eVn + iVn) * 2 + 2
    ReDim Dis(DiSend)                                  'DiSend = Maximum dimension
    Def_Dis(DiSend)
    SortAsc(Dis)
    DeltaMat(Dis)
    ElimReDim(Dis)
    NelpDef(Dis)
    ' Each node has two equations. The routines below put point loads and pin restraints on the
    ' odd one (2j - 1) and moments on the even one (2j).
    mod_nNp = mod_nEl + 1                              'Node total number
    mod_nEqn = 2 * mod_nNp
    Def_X(DiSend)
    ElementData()
    Exit Sub
L0:               MsgBox("ModMeshError", vbCritical, "ModMesh Subroutine")
    Exit Sub
  End Sub
  ''' <summary>
  ''' Fills Dis block by block: Dis(1) = 0, then pDis, uDisa, uDisb, tDisa, tDisb, mDis, sDis,
  ''' ssDis, fDis, eDisa, eDisb, iDisa, iDisb, and finally Dis(DiSend) = mod_Span. Dis(0) keeps its
  ''' ReDim value of 0.
  ''' </summary>
  Sub Def_Dis(DiSend As Integer)
    Dim a As Integer, b As Double
    Dim pxS, uxS, txS, mxS, sxP, sxS, fxD, eLx, eRx, iLx, iRx, iEx As Integer
    ' Each name is the last index of a block. For example, with pLn = 2 and uLn = 1, pDis fills
    ' 2..3, uDisa fills 4 and uDisb fills 5.
    pxS = pLn + 1 : uxS = pxS + uLn : txS = pxS + 2 * uLn : mxS = txS + tLn : sxP = txS + 2 * tLn : sxS = sxP + mLn : fxD = sxS + sPn : eLx = fxD + sSn : eRx = eLx + fDn : iLx = eRx + eVn : iRx = eRx + 2 * eVn : iEx = iRx + iVn
    For a = 1 To pxS
      If a > 1 And a <= pxS Then Dis(a) = pDis(a - 1) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = pxS + 1 To uxS
      If a > pxS And a <= uxS Then Dis(a) = uDisa(a - pxS) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = uxS + 1 To txS
      If a > uxS And a <= txS Then Dis(a) = uDisb(a - uxS) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = txS + 1 To mxS
      If a > txS And a <= mxS Then Dis(a) = tDisa(a - txS) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = mxS + 1 To sxP
      If a > mxS And a <= sxP Then Dis(a) = tDisb(a - mxS) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = sxP + 1 To sxS
      If a > sxP And a <= sxS Then Dis(a) = mDis(a - sxP) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = sxS + 1 To fxD
      If a > sxS And a <= fxD Then Dis(a) = sDis(a - sxS) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = fxD + 1 To eLx
      If a > fxD And a <= eLx Then Dis(a) = ssDis(a - fxD) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = eLx + 1 To eRx
      If a > eLx And a <= eRx Then Dis(a) = fDis(a - eLx) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = eRx + 1 To iLx
      If a > eRx And a <= iLx Then Dis(a) = eDisa(a - eRx) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = iLx + 1 To iRx
      If a > iLx And a <= iRx Then Dis(a) = eDisb(a - iLx) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = iRx + 1 To iEx
      If a > iRx And a <= iEx Then Dis(a) = iDisa(a - iRx) Else If a = 1 Then Dis(a) = 0
    Next a
    For a = iEx + 1 To DiSend
      If a > iEx And a < DiSend Then Dis(a) = iDisb(a - iEx) Else If a = 1 Then Dis(a) = 0
      If a = DiSend Then Dis(a) = mod_Span
    Next a
    ' b ends as the largest position. A position beyond mod_Span only raises a warning, and
    ' meshing still goes on.
    For a = 1 To DiSend
      If Dis(a) > b Then b = Dis(a)
    Next a
    If b > mod_Span Then MsgBox("Elements defined outside boundaries", vbCritical, "modMesh Subroutine")
  End Sub
  ''' <summary>
  ''' Exchange sort into ascending order, starting at Lb + 1, so index Lb (Dis(0) = 0) stays in
  ''' place.
  ''' </summary>
  Sub SortAsc(ByRef Arr() As Double)
    Dim i, x, Lb, Ub As Integer, Temp As Double
    Lb = LBound(Arr) : Ub = UBound(Arr)
    For i = Lb + 1 To Ub - 1
      For x = i + 1 To Ub
        If Arr(i) > Arr(x) Then Temp = Arr(x) : Arr(x) = Arr(i) : Arr(i) = Temp
      Next x
    Next i
  End Sub
  ''' <summary>
  ''' Replaces each entry from Lb + 1 with its gap to the previous sorted entry. For example, 0, 0,
  ''' 2, 5, 5, 10 becomes 0, 0, 2, 3, 0, 5, so shared positions give zero gaps.
  ''' </summary>
  Sub DeltaMat(ByRef Arr() As Double)
    Dim c, Lb, Ub As Integer, Temp() As Double
    Lb = LBound(Arr) : Ub = UBound(Arr)
    ReDim Temp(Ub - Lb)                                    'Define Length of Temporary Array
    For c = Lb + 1 To Ub
      Temp(c) = Arr(c) - Arr(c - 1)
    Next c
    For c = Lb To Ub
      Arr(c) = Temp(c)
    Next c
  End Sub
  ''' <summary>
  ''' Keeps only the nonzero gaps, packed from index 1 in order. For the example above, Arr becomes
  ''' length 3 holding 2, 3, 5, and index 0 is reset to 0 by the ReDim.
  ''' </summary>
  Sub ElimReDim(ByRef Arr() As Double)
    Dim c, d, Lb, Ub As Integer, Temp() As Double, ArrayLn As Integer
    Lb = LBound(Arr) : Ub = UBound(Arr) : d = 1
    For c = Lb + 1 To Ub
      If Arr(c) <> 0 Then ArrayLn = ArrayLn + 1            'Calculate New Length
    Next c
    ReDim Temp(ArrayLn)
    For c = Lb + 1 To Ub                                   'Get Values for New Array
      If Arr(c) <> 0 Then
        Temp(d) = Arr(c)
        d = d + 1
      End If
    Next c
    ReDim Arr(ArrayLn)
    For c = 1 To ArrayLn                                   'Reinstate Real Array to New Length
      Arr(c) = Temp(c)
    Next c
  End Sub
  Sub NelpDef(Arr() As Double)
    Dim k, Lb, Ub As Integer
    Lb = LBound(Arr) : Ub = UBound(Arr)
    ReDim nElp(Ub - Lb)
    Dim a As Double
    ' a turns a length into an element count, giving about 80 elements per gap overall. For
    ' example, span 10 with gaps 2, 3, 5 gives a = 24, hence 48, 72 and 120 elements, 240 in all.
    a = (80 * (Ub - Lb)) / mod_Span 'Max elements in Span = 80
    For k = Lb + 1 To Ub
      nElp(k) = (Round((Arr(k) * a), 0))
      ' mod_nEl is added to rather than set, so it holds the total only if it starts at 0.
      mod_nEl = mod_nEl + nElp(k)
    Next k
  End Sub
  ''' <summary>
  ''' Rounds half up by flooring a + 0.5 at DP decimals, so 47.5 gives 48 and 47.4 gives 47.
  ''' </summary>
  Private Function Round(ByVal a As Double, ByVal DP As Integer) As Double
    Round = Int(a * 10 ^ DP + 0.5) / 10 ^ DP
  End Function
  ''' <summary>
  ''' Places nodes starting from mod_X(1) = 0, splitting gap i of the packed Dis into nElp(i) equal
  ''' steps; c advances one node per element. For example, gap 2 with 48 elements adds a node every
  ''' 2/48.
  ''' </summary>
  Sub Def_X(DiSend As Integer)
    Dim i, Lb, Ub, c, k As Integer
    Lb = LBound(nElp) : Ub = UBound(nElp) : c = 2
    ReDim mod_X(mod_nNp)
    mod_X(1) = 0
    For i = Lb + 1 To Ub
      If nElp(i) <> 0 Then
        Dim a As Double
        a = Dis(i) / nElp(i)
        For k = 1 To nElp(i)
          mod_X(c) = mod_X(c - 1) + a
          c = c + 1
        Next k
      End If
    Next i
  End Sub
  Sub ElementData()
    Dim k As Integer, a As Double
    ReDim mod_nPi(mod_nEl), mod_nPj(mod_nEl), mod_L(mod_nEl), mod_sMa(mod_nEl), mod_yMe(mod_nEl)
    For k = 1 To mod_nEl
      mod_nPi(k) = k
      mod_nPj(k) = k + 1
      mod_L(k) = mod_X(mod_nPj(k)) - mod_X(mod_nPi(k))
      a = 0.5 * (mod_X(k) + mod_X(k + 1))
      mod_sMa(k) = GetI(a)
      mod_yMe(k) = GetE(a)
    Next k
    DoSmaValues()
    DoYmeValues()
  End Sub
  ''' <summary>
  ''' Uses the first region with eDisa &lt; Dis &lt;= eDisb; if none matches, reg stays 0 and
  ''' eType(0) picks the case. The linear case interpolates between the ends: eValA 2 and eValB 6
  ''' over 0..4 give 4/4*1 + 2 = 3 at Dis 1. The curve case passes the region's expression to doExpr
  ''' with x set to Dis.
  ''' </summary>
  Function GetE(Dis As Double) As Double
    Dim i, reg As Integer, val As Double
    For i = 1 To eVn
      If Dis <= eDisb(i) And Dis > eDisa(i) Then reg = i : Exit For
    Next i
    
    Select Case eType(reg)
      Case Constant_E
        val = eConstVal(reg)
      Case Linear_E
        val = (eValB(reg) - eValA(reg)) / (eDisb(reg) - eDisa(reg)) * (Dis - eDisa(reg)) + eValA(reg)
      Case Exponential_E
        val = doExpr(eExp(reg), "x", Dis)
    End Select
    GetE = val
  End Function
  ''' <summary>
  ''' Same lookup as GetE, over the iVn regions of I.
  ''' </summary>
  Function GetI(Dis As Double) As Double
    Dim i, reg As Integer, val As Double
    For i = 1 To iVn
      If Dis <= iDisb(i) And Dis > iDisa(i) Then reg = i : Exit For
    Next i
    Select Case iType(reg)
      Case Constant_I
        val = iConstVal(reg)
      Case Linear_I
        val = (iValB(reg) - iValA(reg)) / (iDisb(reg) - iDisa(reg)) * (Dis - iDisa(reg)) + iValA(reg)
      Case Exponential_I
        val = doExpr(iExp(reg), "x", Dis)
    End Select
    GetI = val
  End Function
  ''' <summary>
  ''' The ReDim clears mod_f, so loads are rebuilt on each call. Each routine adds into mod_f, so
  ''' their order does not change the totals.
  ''' </summary>
  Sub BW_ApplyLoads()
    ReDim mod_f(mod_nEqn)
    BW_Apply_PL()
    BW_Apply_UDL()
    BW_Apply_TDL()
    BW_Apply_ML()
  End Sub
  ''' <summary>
  ''' Pin and roller restrain only the odd equation, while fixed restrains both. Any other type
  ''' shows the mesh error. mod_nRest holds 1 for a restrained equation and 0 otherwise.
  ''' </summary>
  Sub BW_Apply_Sup()
    Dim i, j As Integer
    ReDim mod_nRest(mod_nEqn)
    For i = 1 To sPn
      For j = 1 To mod_nNp
        ' Positions match a node within mod_PREC, in the units of mod_X.
        If Math.Abs(mod_X(j) - sDis(i)) <= mod_PREC Then
          If sType(i) = PlotSupportModule.SupportType.PIN Or sType(i) = PlotSupportModule.SupportType.ROLLER Then
            mod_nRest(2 * j - 1) = 1
          ElseIf sType(i) = PlotSupportModule.SupportType.FIXED Then
            mod_nRest(2 * j - 1) = 1
            mod_nRest(2 * j) = 1
          Else
            ModMesherror()
          End If
          ' Setting j to the last node ends the search after the first matching node.
          j = mod_nNp
        End If
      Next j
    Next i
  End Sub
  Sub BW_Apply_SS()
    Dim i, j As Long, c As Long
    ReDim mod_nSsn(mod_nEqn)
    ' Each spring adds its two values to the existing diagonal terms of oStiff for the node's odd
    ' and even equations and also records them in mod_nSsn.
    For i = 1 To sSn 'SpringSup
      For j = 1 To mod_nNp
        c = 2 * j - 1
        If Math.Abs(mod_X(j) - ssDis(i)) <= mod_PREC Then
          If vSs(i) <> 0 Then oStiff(c, c) = oStiff(c, c) + vSs(i) : mod_nSsn(c) = vSs(i)
          If rSs(i) <> 0 Then oStiff(c + 1, c + 1) = oStiff(c + 1, c + 1) + rSs(i) : mod_nSsn(c + 1) = rSs(i)
        ElseIf i = 1 Then
          ' Only the first spring clears the other nodes, so later springs keep earlier values.
          mod_nSsn(c) = 0 : mod_nSsn(c + 1) = 0
        End If
      Next j
    Next i
  End Sub
  ''' <summary>
  ''' The odd-equation value is multiplied by 0.001 (5 becomes 0.005), while the even one is stored
  ''' as given. Zero entries are skipped, so a zero value is never written here.
  ''' </summary>
  Sub BW_Apply_FD()
    Dim i, j, c As Integer
    ReDim mod_fDisp(mod_nEqn)
    For i = 1 To fDn
      For j = 1 To mod_nNp
        c = 2 * j - 1
        If Math.Abs(mod_X(j) - fDis(i)) <= mod_PREC Then
          If vfD(i) <> 0 Then mod_fDisp(c) = vfD(i) * 0.001
          If rFd(i) <> 0 Then mod_fDisp(c + 1) = rFd(i)
        End If
      Next j
    Next i
  End Sub
  '------------------------
  '     Load Assignment
  '------------------------
  Sub BW_Apply_PL()
    Dim i, j As Integer
    For i = 1 To pLn
      For j = 1 To mod_nNp
        ' The point load adds to the odd equation of the first node within mod_PREC of its
        ' position, then ends the search.
        If Math.Abs(mod_X(j) - pDis(i)) <= mod_PREC Then mod_f(2 * j - 1) = mod_f(2 * j - 1) + pLoad(i) : j = mod_nNp
      Next j
    Next i
  End Sub
  Sub BW_Apply_ML()
    Dim i, j As Integer
    For i = 1 To mLn
      For j = 1 To mod_nNp
        ' The moment load adds to the even equation of the first matching node.
        If Math.Abs(mod_X(j) - mDis(i)) <= mod_PREC Then mod_f(2 * j) = mod_f(2 * j) + mLoad(i) : j = mod_nNp
      Next j
    Next i
  End Sub
  
  ''' <summary>
  ''' For each uniform load, f1 and f2 are the nodes at its start and end. Every element between
  ''' them gets fixed-end forces wL/2 and wL^2/12 at both ends; for example, w 6 on L 2 gives 6 and
  ''' 2.
  ''' </summary>
  Private Sub BW_Apply_UDL()
    Dim i, f1, f2 As Long, j As Long, k As Double, m As Double, n As Double
    For i = 1 To uLn
      For j = 1 To mod_nNp
        If Math.Abs(mod_X(j) - uDisa(i)) <= mod_PREC Then f1 = j
        ' The search stops early only once a start node has been found before the end node.
        If Math.Abs(mod_X(j) - uDisb(i)) <= mod_PREC Then f2 = j : If f1 < f2 And f1 <> 0 Then j = mod_nNp
      Next j
      k = uLoad(i)
      For j = f1 To f2 - 1
        n = (k * mod_L(j)) / 2.0#
        m = (k * Math.Pow(mod_L(j), 2)) / 12.0#
        f_AppTof(n, m, n, m, j)
      Next j
    Next i
  End Sub
  Sub BW_Apply_TDL()
    Dim i, ff As Long, j As Long, fff As Long
    Dim w As Double, L As Double
    Dim nInc As Boolean, wI, wJ As Double
    Dim M1, M2, v1, v2 As Double
    For i = 1 To tLn
      For j = 1 To mod_nNp
        If Math.Abs(mod_X(j) - tDisa(i)) <= mod_PREC Then ff = j
        If Math.Abs(mod_X(j) - tDisb(i)) <= mod_PREC Then fff = j : If ff < fff And ff <> 0 Then j = mod_nNp
      Next j
      If tLoadw1(i) <= tLoadw2(i) Then nInc = True Else nInc = False  'Increasing load or decreasing load (L->R)
      ' w is the change in intensity per unit length, with the distance taken as positive
      ' whichever way the ends were given.
      w = (tLoadw2(i) - tLoadw1(i)) / Math.Abs(tDisb(i) - tDisa(i))
      For j = ff To fff - 1
        L = mod_L(j)
        ' These are the intensities at the element's two nodes. For example, w1 0 and w2 10 over
        ' 0..5 give w 2, so an element starting at x 1 with L 0.5 has wI 2 and wJ 3.
        wI = tLoadw1(i) + w * (mod_X(j) - tDisa(i))
        wJ = wI + w * (L)
        
        If nInc = True Then
          ' Fixed-end moments and shears of a linearly varying load. With wI = wJ = w they reduce
          ' to wL^2/12 and wL/2, matching the uniform case.
          M1 = (((3 * wI) + (2 * wJ)) * Math.Pow(L, (2))) / 60
          M2 = (((2 * wI) + (3 * wJ)) * Math.Pow(L, (2))) / 60
          v1 = (((21 * wI) + (9 * wJ)) * L) / 60
          v2 = (((9 * wI) + (21 * wJ)) * L) / 60
        Else 'decreasing load: wI is still the intensity at node i and wJ at node j
          M1 = (((3 * wI) + (2 * wJ)) * Math.Pow(L, (2))) / 60
          M2 = (((2 * wI) + (3 * wJ)) * Math.Pow(L, (2))) / 60
          v1 = (((21 * wI) + (9 * wJ)) * L) / 60
          v2 = (((9 * wI) + (21 * wJ)) * L) / 60

        End If
        
        f_AppTof(v1, M1, v2, M2, j)
        
      Next j
    Next i
  End Sub
  ''' <summary>
  ''' Variant of BW_Apply_TDL in which w is the intensity change per node-index step rather than per
  ''' unit length. For a decreasing load, the end intensities and the arguments passed to f_AppTof
  ''' are swapped.
  ''' </summary>
  Sub BW_Apply_TDL_Disabled()
    Dim i, ff As Long, j As Long, fff As Long
    Dim w As Double, L As Double
    Dim nInc As Boolean, wI, wJ As Double
    Dim F1, F2, FL1, FL2, M1, M2 As Double
    For i = 1 To tLn
      For j = 1 To mod_nNp
        If Math.Abs(mod_X(j) - tDisa(i)) <= mod_PREC Then ff = j
        If Math.Abs(mod_X(j) - tDisb(i)) <= mod_PREC Then fff = j : If ff < fff And ff <> 0 Then j = mod_nNp
      Next j
      If tLoadw1(i) <= tLoadw2(i) Then nInc = True Else nInc = False
      w = (tLoadw2(i) - tLoadw1(i)) / Math.Abs(fff - ff)
      For j = ff To fff - 1
        L = mod_L(j)
        wI = tLoadw1(i) + w * (mod_X(j) - tDisa(i))
        wJ = wI + w * (L)
        If nInc = True Then
          F2 = wJ : F1 = wI
        Else
          F1 = wJ : F2 = wI
        End If
        M1 = (((3 * F1) + (2 * F2)) * Math.Pow(L, (2))) / 60
        M2 = (((2 * F1) + (3 * F2)) * Math.Pow(L, (2))) / 60
        FL2 = (((19 * F1) + (9 * F2)) * L) / 60
        FL1 = (((11 * F1) + (21 * F2)) * L) / 60
        If nInc = True Then
          f_AppTof(FL2, M1, FL1, M2, j)
        Else
          f_AppTof(FL1, M2, FL2, M1, j)
        End If
      Next j
    Next i
  End Sub
  ''' <summary>
  ''' Element q's equations are 2q-1 and 2q at its start node and 2q+1 and 2q+2 at its end node.
  ''' f_App keeps the last values applied to element q, while mod_f sums every load.
  ''' </summary>
  Sub f_AppTof(a As Double, b As Double, c As Double, d As Double, q As Long)
    Dim a1, b1, c1, d1 As Long
    a1 = 2 * q - 1 : b1 = 2 * q : c1 = 2 * (q + 1) - 1 : d1 = 2 * (q + 1)
    ' The start moment is stored as given, the end moment with its sign flipped (+wL^2/12, -wL^2/12).
    f_App(1, q) = a : f_App(2, q) = (b) : f_App(3, q) = c : f_App(4, q) = (-d)
    mod_f(a1) = mod_f(a1) + f_App(1, q)
    mod_f(b1) = mod_f(b1) + f_App(2, q)
    mod_f(c1) = mod_f(c1) + f_App(3, q)
    mod_f(d1) = mod_f(d1) + f_App(4, q)
  End Sub
  Sub ModMesherror()
    MsgBox("modMesherror", vbCritical, "modMesh Subroutine")
  End Sub
End Module
