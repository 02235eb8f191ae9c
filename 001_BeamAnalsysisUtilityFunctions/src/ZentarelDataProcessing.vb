' Turns beam inputs given as SMath terms into the module-level arrays that
' BW_FiniteElementAnalysis reads, runs that analysis, and returns the results as one SMath system
' string. Zentarel_PerformAnalysis drives the path: it resets shared state, splits each input into
' the lists held in this module, copies them into the 1-based arrays declared in
' zentarelDeclarations with sign and scale changes, then calls the display routines. Those
' routines read mod_X, mod_nSf, mod_nMt, mod_nVd and SupReact, so their output only means
' something after the analysis call in the same run. BW_SupportCount and both support loops use
' the same PIN/FIXED/ROLLER filter, and they all rely on supports keeping their input order.
Imports SMath.Math
Imports SMath.Math.Numeric
Imports SMath.Manager
Imports SMath.Math.Symbolic
Imports ralmefen_ZentarelAddedDeclaration
Imports Microsoft.VisualBasic
Imports System.Math

Module ZentarelDataProcessing

    ''' <summary>
    ''' Parallel lists with one entry per node, where index i gives both the type and the position
    ''' of the same node.
    ''' </summary>
    Dim NodeTypeLst() As PlotSupportModule.SupportType
    Dim NodeLocLst() As Double

    ''' <summary>
    ''' Set to 1.0 at the start of every analysis.
    ''' </summary>
    Dim dFact As Double

    ''' <summary>
    ''' Span lengths, which are summed to give the total beam length mLen.
    ''' </summary>
    Dim SpanLst() As Double

    ''' <summary>
    ''' Distributed load records: La and Lb are the start and end positions, and Wa and Wb are the
    ''' end intensities. utLoadLst holds the merged trapezoidal and uniform loads.
    ''' </summary>
    Dim uLoadLst(), tLoadLst(), utLoadLst() As uData
    ''' <summary>
    ''' Point load and moment records, where La is the position and Wa the magnitude.
    ''' </summary>
    Dim pLoadLst(), mLoadLst() As mpData

    ''' <summary>
    ''' Stiffness property segments, each covering La to Lb with end values Wa and Wb.
    ''' </summary>
    Dim EDataLst(), IDataLst() As uData


    Function Zentarel_PerformAnalysis(ByRef context As Store, ByVal BeamSpan() As Term, ByVal SupportData() As Term, ByVal PLoadData() As Term, ByVal MLoadData() As Term, ByVal TLoadData() As Term, ByVal ULoadData() As Term, ByVal EData() As Term, ByVal IData() As Term) As String


        dFact = 1.0
        ' Clears the counts and result arrays of the previous run before the Split calls fill new
        ' ones.
        Call variable_reset()

        UPIsPOSITIVE = True
        CounterClockWiseIsPOSITIVE = True

        ' processing input string data
        Dim i As Integer
        Dim mLen As Double
        Dim NSPANS, NSUPPORTS, NPLOADS As Integer ' counters

        NSPANS = 0
        NSUPPORTS = 0
        NPLOADS = 0

        ' process input data 
        Call SplitToSpanList(SupportData, BeamSpan, context, SpanLst, NSPANS)
        Call SplitToNodeTypeList(SupportData, BeamSpan, context, NodeTypeLst, NSUPPORTS)
        ' NPLOADS receives the number of node locations, not the number of point loads, and is
        ' used that way below.
        Call SplitToNodeLocList(SupportData, BeamSpan, context, NodeLocLst, NPLOADS)


        mLen = 0.0
        For i = 0 To UBound(SpanLst)
            mLen = mLen + SpanLst(i)
        Next
        ' Sampling density grows with beam length: a 20-long beam gives 240 points unless
        ' MinNpointsSpan is larger.
        NpointsSpan = Max(mLen * 12, MinNpointsSpan)

        Call SplitToEDataList(EData, context, EDataLst, eVn)
        Call SplitToIDataList(IData, context, IDataLst, iVn)
        Call SplitToPDataList(PLoadData, context, pLoadLst, pLn)
        Call SplitToTDataList(TLoadData, context, tLoadLst, tLn)
        Call SplitToUDataList(ULoadData, context, uLoadLst, uLn)
        Call SplitToMDataList(MLoadData, context, mLoadLst, mLn)


        ' From here on, every distributed load, trapezoidal or uniform, goes through tLn and
        ' uLoadLst. The uLn count is zeroed later so that no load is counted twice.
        utLn = uLn + tLn
        If tLn > 0 And uLn > 0 Then
            MergeTDataList(tLoadLst, uLoadLst, utLoadLst)
        ElseIf tLn > 0 Then
            utLoadLst = tLoadLst
        ElseIf uLn > 0 Then
            utLoadLst = uLoadLst
        Else
            ReDim utLoadLst(0)
        End If


        tLn = utLn
        uLoadLst = utLoadLst

        ' Prestore all points for subsequence analysis display
        Dim mStores As Integer = NPLOADS + pLn + tLn * 2 + mLn - 1

        ' Load X() with value passed by UI
        Dim iStores As Integer = 0
        Dim Zentarel_DeflectionX() As Double
        ReDim Zentarel_DeflectionX(mStores)

        'Start storing here
        ' Supports

        If NPLOADS > 0 Then
            For i = 0 To NPLOADS - 1
                Zentarel_DeflectionX(iStores) = NodeLocLst(i)
                iStores = iStores + 1
            Next i
        End If

        ' Load X() with value passed by UI
        If pLn > 0 Then
            For i = 0 To pLn - 1
                Zentarel_DeflectionX(iStores) = pLoadLst(i).La
                iStores = iStores + 1
            Next i
        End If

        If tLn > 0 Then
            For i = 0 To tLn - 1
                Zentarel_DeflectionX(iStores) = uLoadLst(i).La
                iStores = iStores + 1
                Zentarel_DeflectionX(iStores) = uLoadLst(i).Lb
                iStores = iStores + 1
            Next i
        End If

        If mLn > 0 Then
            For i = 0 To mLn - 1
                Zentarel_DeflectionX(iStores) = mLoadLst(i).La
                iStores = iStores + 1
            Next i
        End If

        ' Adding sorting code at the end
        SortData(Zentarel_DeflectionX)
        RemoveDuplicates(Zentarel_DeflectionX)


        If eVn > 0 Then
            ' Arrays are sized to the count and filled from index 1, so index 0 stays unused,
            ' matching the other 1-based load and support arrays.
            ReDim eType(eVn), eDisa(eVn), eDisb(eVn), eValA(eVn), eValB(eVn), eConstVal(eVn), eExp(eVn)

            For i = 0 To UBound(EDataLst)
                eDisa(i + 1) = EDataLst(i).La
                eDisb(i + 1) = EDataLst(i).Lb

                ' Equal end values give Constant_E; otherwise Linear_E takes both end values.
                ' E is multiplied by 144, so 29000 becomes 4,176,000.
                If EDataLst(i).Wa = EDataLst(i).Wb Then
                    Call EvnData(i + 1, Constant_E, EDataLst(i).Wa * (12.0 * 12.0), 0.0, 0.0, 0.0, EDataLst(i).La, EDataLst(i).Lb)
                Else
                    Call EvnData(i + 1, Linear_E, 0.0, 0.0, EDataLst(i).Wa * (12.0 * 12.0), EDataLst(i).Wb * (12.0 * 12.0), EDataLst(i).La, EDataLst(i).Lb)
                End If
            Next
        End If


        If iVn > 0 Then
            ReDim iType(iVn), iDisa(iVn), iDisb(iVn), iValA(iVn), iValB(iVn), iConstVal(iVn), iExp(iVn)

            For i = 0 To UBound(IDataLst)
                iDisa(i + 1) = IDataLst(i).La
                iDisb(i + 1) = IDataLst(i).Lb

                If IDataLst(i).Wa = IDataLst(i).Wb Then
                    Call IvnData(i + 1, Constant_I, IDataLst(i).Wa / (12.0 * 12.0 * 12.0 * 12.0), 0.0, 0.0, 0.0, IDataLst(i).La, IDataLst(i).Lb)
                Else
                    Call IvnData(i + 1, Linear_I, 0.0, 0.0, IDataLst(i).Wa / (12.0 * 12.0 * 12.0 * 12.0), IDataLst(i).Wb / (12.0 * 12.0 * 12.0 * 12.0), IDataLst(i).La, IDataLst(i).Lb)
                End If
            Next
        End If

        mod_Span = mLen

        If pLn > 0 Then
            ReDim pDis(pLn), pLoad(pLn)


            For i = 0 To UBound(pLoadLst)
                pDis(i + 1) = pLoadLst(i).La
                ' UPIsPOSITIVE was just set True, so every entered load is negated here: a Wa of
                ' 10 is stored as -10. The reaction and moment displays negate again when they
                ' report results.
                pLoad(i + 1) = pLoadLst(i).Wa * If(UPIsPOSITIVE, -1.0, 1.0)
            Next
        End If

        uLn = 0 ' setting this to 0 and using tLn for uLoad as well
        If tLn > 0 Then
            ReDim tDisa(tLn), tDisb(tLn), tLoadw1(tLn), tLoadw2(tLn)
            For i = 0 To UBound(uLoadLst)
                tDisa(i + 1) = uLoadLst(i).La
                tDisb(i + 1) = uLoadLst(i).Lb
                tLoadw1(i + 1) = uLoadLst(i).Wa * If(UPIsPOSITIVE, -1.0, 1.0)
                tLoadw2(i + 1) = uLoadLst(i).Wb * If(UPIsPOSITIVE, -1.0, 1.0)
            Next
        End If


        If mLn > 0 Then
            ReDim mDis(mLn), mLoad(mLn)
            For i = 0 To UBound(mLoadLst)
                mDis(i + 1) = mLoadLst(i).La
                ' Moments keep their entered sign while counterclockwise is positive, which is
                ' always the case in this routine.
                mLoad(i + 1) = mLoadLst(i).Wa * If(CounterClockWiseIsPOSITIVE, 1.0, -1.0)
            Next
        End If


        sSn = 0
        fDn = 0

        ' sPn sizes sType and sDis. The loop below must apply the same three-type filter so that j
        ' ends at sPn + 1 and no slot is left empty.
        sPn = BW_SupportCount(NodeTypeLst)

        ReDim sType(sPn), sDis(sPn)

        Dim j As Integer = 1

        ' Node types other than PIN, FIXED and ROLLER get no entry. Supports are packed into
        ' indices 1..sPn in input order, which is the order BW_Zentarel_DisplayReactions assumes
        ' when it reads SupReact.
        For i = 0 To UBound(NodeTypeLst)
            If NodeTypeLst(i) = PlotSupportModule.SupportType.PIN Or NodeTypeLst(i) = PlotSupportModule.SupportType.FIXED Or NodeTypeLst(i) = PlotSupportModule.SupportType.ROLLER Then
                sType(j) = NodeTypeLst(i)
                sDis(j) = NodeLocLst(i)
                j = j + 1
            End If
        Next


        Call BW_FiniteElementAnalysis()


        ' Processing data and Display table
        Dim DispVMX, DispMMtx, DispRMtx, DispRMMtx, DispDisp, Prestore As String
        Dim DS As String ' data separator


        DispRMtx = ""
        DispRMMtx = ""
        DispVMX = ""
        DispMMtx = ""
        DispDisp = ""
        DS = DataSeparator()

        Call BW_Zentarel_DisplayForces(DispVMX, DispMMtx, DispDisp, mLen)
        Call BW_Zentarel_DisplayReactions(DispRMtx, DispRMMtx)
        ' Must run after DisplayForces, because it looks up the support moments in the moment
        ' matrix that DisplayForces just built.
        Call Modify_SupportMomMTX(context, DispMMtx, DispRMMtx)


        Dim s1, s2 As String
        Dim mCounter As Integer

        Prestore = ""
        s1 = ""
        For mCounter = 0 To UBound(Zentarel_DeflectionX)
            s2 = Zentarel_DeflectionX(mCounter).ToString(Globalization.CultureInfo.InvariantCulture)
            If s1 = "" Then
                s1 = s2
            Else
                s1 = s1 & DS & s2
            End If
        Next mCounter

        ' An SMath matrix literal lists its elements, then the row count, then the column count,
        ' so this is an n x 1 column of the stored positions.
        Prestore = "mat(" & s1 & DS & (UBound(Zentarel_DeflectionX) + 1).ToString & DS & "1)"
        ' Packs six matrices into a 6 x 1 system: support reactions, support moments, shear,
        ' moment, deflection and the stored positions.
        Zentarel_PerformAnalysis = "sys(" & DispRMtx & DS & DispRMMtx & DS & DispVMX & DS & DispMMtx & DS & DispDisp & DS & Prestore & DS & "6" & DS & "1)"


    End Function

    Sub Modify_SupportMomMTX(ByRef context As Store, SourceData As String, ByRef MatrixData As String)


        Dim DS As String = DataSeparator()

        ' The input must have the form mat(x1;m1;...;xn;mn;n;2). Stripping mat( and every ) and
        ' then splitting on the separator gives 2n+2 tokens, with the row count at UBound-1.
        Dim mRStr() As String = MatrixData.Replace("mat(", "").Replace(")", "").Split(DS(0))

        Dim mSrcStr As String = mRStr(UBound(mRStr) - 1)

        Dim i As Integer, vO As Double

        ' For n = 3 there are 8 tokens, so UBound is 7, the row count is at index 6 and mRLen is
        ' 5. Stepping by 2 from 0 then visits the positions at indices 0, 2 and 4.
        Dim mRLen As Integer = mRStr.GetUpperBound(0) - 2

        Dim s, v, mStr As String
        s = "" : v = "" : mStr = ""

        For i = 0 To mRLen Step 2
            vO = EDouble(mRStr(i), context)
            mStr = vO.ToString(Globalization.CultureInfo.InvariantCulture)

            ' Each old moment value is dropped and replaced by a value read from SourceData at the
            ' same position. The fourth argument is 2 when the position is exactly zero and 0
            ' otherwise.
            v = LnInterpolate(context, SourceData, vO, If(vO = 0, 2, 0), 3).ToString(Globalization.CultureInfo.InvariantCulture)

            If s = "" Then s = mStr & DS & v Else s = s & DS & mStr & DS & v

        Next

        MatrixData = "mat(" & s & DS & mSrcStr & DS & "2)"

    End Sub


    Sub BW_Zentarel_DisplayReactions(ByRef rMat As String, ByRef mMat As String)
        Dim Ns, i As Integer
        Dim ir, nRCnt As Integer

        Ns = (UBound(NodeLocLst) + 1)
        ir = 1
        nRCnt = 0

        Dim sp, rV, rM As Double
        Dim DS, dL, rVStr, rMStr As String
        Dim rLst, rMLst As String

        DS = DataSeparator()
        dL = ""
        rVStr = ""
        rMStr = ""
        rLst = ""
        rMLst = ""

        ' Every node gets a row, so nRCnt ends equal to the node count. Non-support nodes report
        ' zero reaction and zero moment.
        For i = 0 To Ns - 1

            Select Case NodeTypeLst(i)
                Case PlotSupportModule.SupportType.PIN, PlotSupportModule.SupportType.FIXED, PlotSupportModule.SupportType.ROLLER
                    sp = NodeLocLst(i)
                    rV = SupReact(ir, 1) * If(UPIsPOSITIVE, -1.0, 1.0)
                    rM = SupReact(ir, 2)
                    ' ir advances only on supports, so the rows of SupReact line up with the sType
                    ' order built in Zentarel_PerformAnalysis.
                    ir = ir + 1
                Case Else
                    sp = NodeLocLst(i)
                    rV = 0.0
                    rM = 0.0
            End Select


            nRCnt = nRCnt + 1
            dL = Round(sp, 3).ToString(Globalization.CultureInfo.InvariantCulture)
            rVStr = Round(rV, 3).ToString(Globalization.CultureInfo.InvariantCulture)
            rMStr = Round(rM, 3).ToString(Globalization.CultureInfo.InvariantCulture)

            rLst = If(rLst = "", dL & DS & rVStr, rLst & DS & dL & DS & rVStr)
            rMLst = If(rMLst = "", dL & DS & rMStr, rMLst & DS & dL & DS & rMStr)

        Next i

        rMat = "mat(" & rLst & DS & nRCnt.ToString & DS & "2)"
        mMat = "mat(" & rMLst & DS & nRCnt.ToString & DS & "2)"

    End Sub

    Sub BW_Zentarel_DisplayForces(ByRef vMat As String, ByRef mMat As String, ByRef dMat As String, ByVal LBeam As Double)
        Dim DS As String = DataSeparator()

        Dim fc As Integer
        fc = UBound(mod_X)

        Dim vv, ss, tn As Double
        Dim nS As Integer
        Dim ii, jj As Integer
        Dim Sh, mo, dd, Rt, x As String

        Sh = "" : mo = "" : dd = "" : Rt = "" : x = ""

        nS = 0

        For jj = 0 To UBound(mod_nSf)
            ' Int(jj/2+0.5) maps jj = 0,1,2,3,4 to 0,1,1,2,2, so each interior position is emitted
            ' twice. This lets shear jump at that point.
            ii = Min(Int(jj / 2 + 0.5), UBound(mod_nSf))
            nS = nS + 1
            ' The final row is pinned to the beam length rather than taken from mod_X.
            If jj = UBound(mod_nSf) Then
                tn = Round(LBeam, 3)
                x = tn.ToString(Globalization.CultureInfo.InvariantCulture)
            Else
                tn = Round(mod_X(ii), 3)
                x = tn.ToString(Globalization.CultureInfo.InvariantCulture)
            End If

            vv = mod_nSf(jj)
            ' Magnitudes below 0.0001 are shown as 0 to avoid tiny residues. Values are rounded to
            ' 3 places.
            ss = Round(If(Abs(vv) < 0.0001, 0.0, vv), 3)
            Rt = ss.ToString(Globalization.CultureInfo.InvariantCulture)

            Sh = If(Sh = "", x & DS & Rt, Sh & DS & x & DS & Rt)

        Next jj

        vMat = "mat(" & Sh & DS & nS.ToString & DS & "2)"

        '  moment='[x,M(x)]
        Dim mHd As String

        mo = "" : dd = "" : mHd = "" : Rt = "" : x = ""


        ' mod_nMt and mod_nVd are indexed up to UBound(mod_X), so they must be at least as long as
        ' mod_X.
        For jj = 0 To fc

            If jj = fc Then
                tn = Round(LBeam, 3)
                x = tn.ToString(Globalization.CultureInfo.InvariantCulture)
            Else
                tn = Round(mod_X(jj), 3)
                x = tn.ToString(Globalization.CultureInfo.InvariantCulture)
            End If

            vv = mod_nMt(jj) * If(UPIsPOSITIVE, -1.0, 1.0)
            ss = Round(If(Abs(vv) < 0.0001, 0.0, vv), 3)

            mHd = ss.ToString(Globalization.CultureInfo.InvariantCulture)

            ' The factor is 10*12*100000 = 12,000,000, so a computed deflection of 1e-6 is
            ' reported as 12.
            vv = mod_nVd(jj) * 10 * 12 * 100000.0  ' note: modulus of elasticity is inputed in ksi
            Rt = Round(If(Abs(vv) < 0.0001, 0.0, vv), 4).ToString(Globalization.CultureInfo.InvariantCulture)

            mo = If(mo = "", x & DS & mHd, mo & DS & x & DS & mHd)
            dd = If(dd = "", x & DS & Rt, dd & DS & x & DS & Rt)

        Next jj

        mMat = "mat(" & mo & DS & (fc + 1).ToString & DS & "2)"
        dMat = "mat(" & dd & DS & (fc + 1).ToString & DS & "2)"

    End Sub

    Enum pIndex
        Part_1 = 1
        Part_2
        Part_3
    End Enum

    ''' <summary>
    ''' Splits x on its first two asterisks. For "a*b*c", N1=2 and N2=4, giving "a", "b" and "c" for
    ''' Part_1, Part_2 and Part_3. Any other Index returns "". Part_1 needs at least one asterisk
    ''' and Part_2 needs two.
    ''' </summary>
    Function BW_GetArg(ByVal x As String, ByVal Index As Integer) As String

        Dim N1, N2 As Integer

        N1 = InStr(1, x, "*")
        N2 = InStr(N1 + 1, x, "*")

        BW_GetArg = ""
        Select Case Index
            Case pIndex.Part_1
                BW_GetArg = Mid(x, 1, N1 - 1)
            Case pIndex.Part_2
                BW_GetArg = Mid(x, N1 + 1, N2 - N1 - 1)
            Case pIndex.Part_3
                BW_GetArg = Mid(x, N2 + 1)
        End Select

    End Function


    ''' <summary>
    ''' Counts the entries that are PIN, FIXED or ROLLER. This count sizes sType and sDis, so it
    ''' must stay consistent with the filter in the support loops.
    ''' </summary>
    Public Function BW_SupportCount(ByVal SupData() As Integer) As Integer
        On Error Resume Next
        Dim nSup As Integer

        Dim i As Integer

        For i = 0 To UBound(SupData)
            If SupData(i) = PlotSupportModule.SupportType.PIN Or SupData(i) = PlotSupportModule.SupportType.FIXED Or SupData(i) = PlotSupportModule.SupportType.ROLLER Then
                nSup = nSup + 1
            End If
        Next

        Return nSup
    End Function

End Module
