' Runs a continuous-beam analysis by the stiffness method on SMath terms and returns the results
' as SMath text. Spans, supports and loads are split into lists, given a sign convention, and
' built into Spans, Piers and Loads. Each load is then cut into per-span loads, and a joint
' stiffness system over the free displacements and rotations is assembled and solved. The solved
' joint movements are added back as extra span loads, so that reactions and sampled shear, moment
' and deflection all come from one list, SpanLoadsD. The results are formatted as mat(...) and
' sys(...) strings: the entries, then the row count and column count.
Option Strict Off
Option Explicit On
Imports SMath.Manager
Imports SMath.Math
Imports ralmefen_ZentarelAddedDeclaration
''' <summary>
''' Analysis steps pass data through module-level lists and through Spans, Piers, Loads, SpanLoadsD,
''' Indx and DOF. Each step relies on the earlier ones having filled them, so the call order in
''' Ralmefen_PerformAnalysis matters.
''' </summary>
Module ralmefenDataProcessing
    ''' <summary>
    ''' Support type of each node, in node order; its first and last entries also give the end
    ''' conditions of every span.
    ''' </summary>
    Private NodeTypeLst() As PlotSupportModule.SupportType
    ''' <summary>
    ''' Node positions, used only for the drawing positions in the returned TBL5.
    ''' </summary>
    Private NodeLocLst() As Double
    ''' <summary>
    ''' Deflection factor handed to CalculateALLForces; reset to 1 on every analysis.
    ''' </summary>
    Private dFact As Double
    Private SpanLst() As Double
    ''' <summary>
    ''' Uniform loads; once the trapezoidal loads are merged in, this also holds those, and its
    ''' length equals tLn.
    ''' </summary>
    Private uLoadLst() As uData
    Private tLoadLst() As uData
    Private ReadOnly utLoadLst() As uData
    Private pLoadLst() As mpData
    Private mLoadLst() As mpData
    Private ReadOnly EDataLst() As uData
    Private ReadOnly IDataLst() As uData

    ''' <summary>
    ''' Returns "sys(reactions; support moments; shear; moment; deflection; drawing positions; 6;
    ''' 1)". Every block is a mat string built with DataSeparator().
    ''' </summary>
    Public Function Ralmefen_PerformAnalysis(ByRef context As Store, BeamSpan() As Term, SupportData() As Term, _
                                    PLoadData() As Term, MLoadData() As Term, TLoadData() As Term, _
                                    ULoadData() As Term, EData() As Term, IData() As Term) As String
        Dim ksi As Double, In4 As Double
        Dim ELst() As Double, ILst() As Double, LnLst() As Double
        Dim I As Integer
        Dim xx As Double

        Dim varName As String = ""

        dFact = 1
        Variable_Reset()

        ' Both flags are fixed here, so the load sign flips below always negate the intensities of
        ' distributed and point loads and keep the sign of moments.
        UPIsPOSITIVE = True
        CounterClockWiseIsPOSITIVE = True

        '/// extract coded data from data array 
        '################################ BEAM SPAN DATA EXTRACTION ##########
        Dim LNO As Integer = 0 : Dim SUPNO As Integer = 0 : Dim NODENO As Integer = 0

        ' Each Split call also returns its count by reference: LNO for spans, SUPNO for support
        ' types, NODENO for node positions.
        SplitToSpanList(SupportData, BeamSpan, context, SpanLst, LNO)
        SplitToNodeTypeList(SupportData, BeamSpan, context, NodeTypeLst, SUPNO)
        SplitToNodeLocList(SupportData, BeamSpan, context, NodeLocLst, NODENO)
        '######################################################
        Dim tLength As Double = 0.0
        For I = 0 To UBound(SpanLst, 1)
            tLength += SpanLst(I)
        Next
        ' Twelve points per unit of total length, with MinNpointsSpan as the floor. For example,
        ' spans of 10 and 15 give 25 * 12 = 300 points.
        NpointsSpan = CInt(Math.Max(tLength * 12.0, MinNpointsSpan))

        '#################### ####################
        ksi = ExtractKsi(EData, context, varName)
        In4 = ExtractIn4(IData, context, varName)

        SplitToPDataList(PLoadData, context, pLoadLst, pLn)
        SplitToTDataList(TLoadData, context, tLoadLst, tLn)
        SplitToUDataList(ULoadData, context, uLoadLst, uLn)
        SplitToMDataList(MLoadData, context, mLoadLst, mLn)
        ' As in Zentarel_PerformAnalysis, uLoadLst and tLn stand from here on for the uniform and
        ' trapezoidal loads together.
        If tLn > 0 And uLn > 0 Then
            ' MergeTDataList writes the combined list back into uLoadLst. With trapezoidal loads
            ' only, that list is used as it is.
            MergeTDataList(tLoadLst, uLoadLst, uLoadLst)
        ElseIf tLn > 0 Then
            uLoadLst = tLoadLst
        End If
        tLn += uLn
        '#################### ####################
        ReDim ELst(UBound(SpanLst, 1))
        ReDim ILst(UBound(SpanLst, 1))
        ' LnLst has one entry per pier. Entry 0 stays 0 and entry I + 1 holds the length of span
        ' I, which is the form CollectPierData reads.
        ReDim LnLst(UBound(SpanLst, 1) + 1)
        For I = 0 To UBound(SpanLst, 1)
            ELst(I) = ksi
            ' 144 ^ 2 = 12 ^ 4 = 20736, so for example In4 = 41472 gives 2.
            ILst(I) = In4 / 144 ^ 2
            LnLst(I + 1) = SpanLst(I)
        Next
        '#################### ####################
        For I = 0 To UBound(uLoadLst, 1)
            With uLoadLst(I)
                ' With UPIsPOSITIVE set, both end intensities change sign. For example, Wa = 5 and
                ' Wb = 8 become -5 and -8.
                .Wa *= CDbl(IIf(UPIsPOSITIVE, -1, 1))
                .Wb *= CDbl(IIf(UPIsPOSITIVE, -1, 1))
            End With
        Next
        '#################### ####################
        For I = 0 To UBound(pLoadLst)
            With pLoadLst(I)
                .Wa = pLoadLst(I).Wa * (If(UPIsPOSITIVE, -1, 1))
            End With
        Next
        '#################### ####################
        For I = 0 To UBound(mLoadLst)
            With mLoadLst(I)
                .Wa = mLoadLst(I).Wa * (If(CounterClockWiseIsPOSITIVE, 1, -1))
            End With
        Next
        '#################### ####################
        CollectSpanData(SpanLst, ELst, ILst, NodeTypeLst(0), NodeTypeLst(UBound(NodeTypeLst, 1)))
        ' Piers must exist before DefineStiffnessMatrix, which reads Kmz, Ky and Typ from each of
        ' them.
        CollectPierData(LnLst, NodeTypeLst)
        CollectLoadData(uLoadLst, pLoadLst, mLoadLst)

        '#################### ####################
        '==========================================================
        Dim SpanCnt As Integer = UBound(SpanLst, 1) + 1
        ' Each group counts UBound + 1, so an empty array with UBound -1 adds 0. The sum is the
        ' length of the 1-based Loads array.
        Dim LoadCnt As Integer = UBound(uLoadLst, 1) + 1 + UBound(pLoadLst, 1) + 1 + UBound(mLoadLst, 1) + 1
        DefineSpanLoads(SpanCnt, LoadCnt)
        ' In this call SwayFrame is False, so the sway degree of freedom is never active.
        DefineStiffnessMatrix(SpanCnt, CountHinge(NodeTypeLst), False)

        ' With no free joints there is no system to solve. The span loads alone then give the
        ' results.
        If DOF > 0 Then
            '#################### ####################
            DefineReactionVector(SpanCnt)
            SolveEquations()
        End If

        ' Must run after SolveEquations and before CalculateReactions. It turns the solved joint
        ' movements into extra span loads, and the reactions and section forces are computed from
        ' those.
        DefineJointDisplLoads(SpanCnt)
        '==========================================================
        Dim REACTION() As Double = {}
        Dim Xpoint() As Double = {}
        ' Pier deflections in CalculateReactions come from Indx and JointDisplVector, so this call
        ' follows the solve.
        CalculateReactions(SpanCnt, Xpoint, REACTION)
        ' DefineXsmart runs next and replaces XList, so the sampling points it builds are the ones
        ' used by CalculateALLForces.
        DefineXpoints(NpointsSpan, SpanCnt, LoadCnt)
        ' -------------------
        DefineXsmart(NpointsSpan, SpanCnt, LoadCnt)
        ' --------------------
        CalculateALLForces(SpanCnt, xx, dFact)

        '=================RETURN VALUE EXTRACTION=============================================================================
        Dim REACTIONMTX As String = "" 'FIXED Reaction
        Dim TBL1 As String = "" 'shear
        Dim TBL2 As String = "" 'MOMENT
        Dim TBL3 As String = "" 'DEFLECTION
        Dim TBL4 As String = "" 'SUPPORT MOMENT
        '////////////////////////////////
        Ralmefen_CreateMatrix(Xpoint, REACTION, REACTIONMTX)  'FIXED CONSTRAINTS
        ' The shear, moment and deflection tables all share XList as their first column.
        Ralmefen_CreateMatrix(XList, VList, TBL1)
        Ralmefen_CreateMatrix(XList, MList, TBL2)
        Ralmefen_CreateMatrix(XList, DisplList, TBL3)
        '#################### ####################
        'SUPPORT MOMENT
        TBL4 = REACTIONMTX 'on first prt the reaction and distance
        ' TBL4 starts as a copy of the reaction matrix. Modify_SupportMomMTX then rewrites it
        ' using the moment table.
        Modify_SupportMomMTX(context, TBL2, TBL4)

        '=================BEAM TO DRAW==============================================================        
        Dim XPosition(NODENO + pLn + 2 * tLn + mLn - 1) As Double  ' distance location of support, point load and moment 
        ' XPosition is sized for every node, every point load, both ends of each distributed load
        ' and every moment. For example, 3 nodes, 1 point load, 2 distributed loads and no moments
        ' give 3 + 1 + 4 = 8 slots.
        Dim JJJ As Integer = 0
        If NODENO > 0 Then
            For I = 0 To NODENO - 1
                XPosition(JJJ) = NodeLocLst(I)
                JJJ += 1
            Next
        End If
        ' read point load data
        If pLn > 0 Then
            For I = 0 To pLn - 1
                XPosition(JJJ) = pLoadLst(I).La
                JJJ += 1
            Next
        End If
        ' read UDL data
        If tLn > 0 Then
            For I = 0 To tLn - 1
                XPosition(JJJ) = uLoadLst(I).La
                JJJ += 1
                XPosition(JJJ) = uLoadLst(I).Lb
                JJJ += 1
            Next
        End If
        ' read Moment data
        If mLn > 0 Then
            For I = 0 To mLn - 1
                XPosition(JJJ) = mLoadLst(I).La
                JJJ += 1
            Next
        End If

        '' the array has to be sorted according to the lowest first
        SortData(XPosition)
        'And remove duplicates
        RemoveDuplicates(XPosition)
        '===============WIDTH TO DRAW=============
        Dim TBL5 As String = ""
        Dim TBL5tmp As String = ""
        Dim SEPARATOR As String = DataSeparator()
        ' Numbers use the invariant culture, so the decimal mark is always a point whatever the
        ' machine locale.
        For I = 0 To UBound(XPosition, 1)
            If TBL5tmp = "" Then
                TBL5tmp = XPosition(I).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                TBL5tmp = TBL5tmp & SEPARATOR & XPosition(I).ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
        Next I
        ' The result is a single-column matrix: the values, then the row count, then 1.
        TBL5 = "mat(" & TBL5tmp & SEPARATOR & (UBound(XPosition, 1) + 1).ToString & SEPARATOR & "1)"

        Ralmefen_PerformAnalysis = "sys(" & REACTIONMTX & SEPARATOR & TBL4 & SEPARATOR & TBL1 & SEPARATOR &
                                        TBL2 & SEPARATOR & TBL3 & SEPARATOR & TBL5 & SEPARATOR & "6" & SEPARATOR & "1)"

    End Function
    ''' <summary>
    ''' Builds a two-column matrix string with one row per xSource entry. rSource must be at least
    ''' as long as xSource. For example, x = {0, 10} and r = {1.23456, -2} give "mat(0 s 1.235 s 10
    ''' s -2 s 2 s 2)", where s is the separator. An empty xSource gives zero rows.
    ''' </summary>
    Public Sub Ralmefen_CreateMatrix(ByVal xSource() As Double, ByVal rSource() As Double, ByRef rMat As String)

        Dim I As Integer
        Dim NoOfLines As Integer = 0
        Dim xP, rP As String
        Dim tmpStr As String = ""
        xP = "" : rP = ""
        tmpStr = ""
        Dim separator As String = DataSeparator()

        For I = 0 To UBound(xSource, 1)
            NoOfLines = NoOfLines + 1
            ' Rounding to 3 decimals is applied only to the text; the arrays themselves are not
            ' changed.
            xP = Math.Round(xSource(I), 3).ToString(System.Globalization.CultureInfo.InvariantCulture)
            rP = Math.Round(rSource(I), 3).ToString(System.Globalization.CultureInfo.InvariantCulture)

            If tmpStr = "" Then
                tmpStr = xP & separator & rP
            Else
                tmpStr = tmpStr & separator & xP & separator & rP
            End If

        Next I
        '------
        rMat = "mat" & "(" & tmpStr & separator & NoOfLines.ToString & separator & "2)"
    End Sub
    ''' <summary>
    ''' Sums the RL and RR end reactions of every span load, including the joint-movement loads,
    ''' into per-span totals. These are combined into one reaction per pier, and the pier
    ''' deflections are set from the solved vector.
    ''' </summary>
    Public Sub CalculateReactions(ByVal SpanCnt As Integer, ByRef X_Output() As Double, ByRef R_Output() As Double)
        'Calculates support reactions
        ReDim R(SpanCnt) : Dim Xpoint(SpanCnt) As Double : Dim RL(SpanCnt) As Double : Dim RR(SpanCnt) As Double
        Dim Rtn(SpanCnt + 1) As Double
        Dim i As Integer, jj As Integer

        For i = 1 To SpanCnt
            For jj = 0 To SpanLoadsD.Count - 1
                With SpanLoadsD.Item(jj)
                    If .SpanNo = i Then
                        RL(i) = RL(i) + .RL
                        RR(i) = RR(i) + .RR
                    End If
                End With
            Next jj
        Next i
        '//////////////////
        For i = 1 To SpanCnt + 1
            Select Case i
                Case 1
                    R(i - 1) = RL(1)
                    Xpoint(i - 1) = Spans(i).L1
                Case SpanCnt + 1
                    R(i - 1) = RR(SpanCnt)
                    Xpoint(i - 1) = Spans(SpanCnt).L2
                Case Else
                    ' An interior pier takes the right reaction of the span before it plus the
                    ' left reaction of the span after it. For example, RR(1) = 6 and RL(2) = 5
                    ' give 11 at pier 2.
                    R(i - 1) = RR(i - 1) + RL(i)
                    Xpoint(i - 1) = Spans(i).L1
            End Select
            ' Values smaller than 1e-9 in magnitude are set to exactly 0, so rounding noise does
            ' not show as a reaction.
            R(i - 1) = If(Math.Abs(R(i - 1)) < 10 ^ -9, 0, R(i - 1))
            Piers(i).Reaction = R(i - 1)
        Next i
        i = 1
        If DOF > 0 Then
            ' Indx is ascending, and entries 2 to SpanCnt + 2 are the vertical displacements of
            ' piers 1 to SpanCnt + 1. Entry 1 is the sway. The walk stops at the first rotation
            ' entry.
            Do While Indx(i) <= SpanCnt + 2
                If Indx(i) > 1 Then Piers(Indx(i) - 1).Defl = JointDisplVector(i - 1)
                i += 1
            Loop
        End If

        For i = 1 To SpanCnt 'span number
            ' Each span needs the pier deflections set just above before AssignDisplacements runs.
            Spans(i).AssignDisplacements()
        Next i

        For i = 1 To SpanCnt + 1
            Rtn(i) = Piers(i).Defl
        Next i


        X_Output = Xpoint : R_Output = R

    End Sub
    ''' <summary>
    ''' Fills MList, VList, DisplList and RotList, one value per XList point. When sway is active,
    ''' it also returns the sway displacement through SwayDispl.
    ''' </summary>
    Public Sub CalculateALLForces(ByVal SpanCnt As Integer, ByRef SwayDispl As Double, Optional ByVal dFact As Double = 1)
        'dfact is a factor to change deflection
        'IF dfact = 1 then no need to change
        ReDim MList(UBound(XList)) : ReDim VList(UBound(XList)) : ReDim DisplList(UBound(XList)) : ReDim RotList(UBound(XList))
        Dim i As Integer
        For i = 0 To UBound(XList)
            FindSectionForces(XList(i), VList(i), MList(i), DisplList(i), RotList(i))
        Next i
        '============= Compute the deflection SCALE UP FACTOR
        Dim j As Integer
        Dim DEFLECTIONLST() As Double
        ReDim DEFLECTIONLST(UBound(XList))
        For j = LBound(DisplList) To UBound(DisplList)
            ' Each deflection is divided by 12 and then multiplied by 100000. For example, 0.0012
            ' becomes 10.
            DisplList(j) = DisplList(j) / 12 * 100000
            DEFLECTIONLST(j) = DisplList(j) * dFact * 100000
        Next j

        If DOF > 0 Then
            ' When DOF is 0, SwayDispl is left as it came in.
            SwayDispl = If(isSway, JointDisplVector(1), 0)
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds SpanLoadsD from scratch by offering every basic load to every span. AddSpanLoad
    ''' keeps only the part of each load that falls in that span.
    ''' </summary>
    Public Sub DefineSpanLoads(ByVal SpanCnt As Integer, ByVal LoadCnt As Integer)
        'Defines span loads from basic loads
        Dim i As Integer, j As Integer
        ' Any error raised inside the loop is passed over, and the next span-load pair is tried.
        On Error Resume Next
        SpanLoadsD.Clear()

        For i = 1 To SpanCnt
            For j = 1 To LoadCnt
                AddSpanLoad(Spans(i), Loads(j), SpanLoadsD, SpanCnt)
            Next j
        Next i
    End Sub
    ''' <summary>
    ''' Spans is 1-based and index 0 is left empty. Each span starts where the previous one ended,
    ''' so lengths 10 and 15 give starts 0 and 10. The span stiffness is the product E * I.
    ''' </summary>
    Public Sub CollectSpanData(ByVal LnLst() As Double, ByVal ELst() As Double, ByVal ILst() As Double, ByVal LSType As Integer, ByVal RSType As Integer)
        ' Get span definition data:
        Dim i As Integer
        Dim X As Double = 0
        Dim SpanCnt As Integer = UBound(LnLst, 1) + 1
        ReDim Spans(SpanCnt)

        For i = 0 To UBound(LnLst, 1)
            Spans(i + 1) = New clsSpan
            Spans(i + 1).Initialize(i + 1, LnLst(i), X, ELst(i) * ILst(i), SpanCnt, LSType, RSType)
            X = X + LnLst(i)
        Next i
    End Sub

    ''' <summary>
    ''' Fills the 1-based Loads array in three blocks: distributed loads first, then point loads,
    ''' then moments.
    ''' </summary>
    Public Sub CollectLoadData(ByVal uLd() As uData, ByVal pLd() As mpData, ByVal mLd() As mpData)
        Dim MaxLoadCnt As Integer = UBound(uLd) + 1 + UBound(pLd) + 1 + UBound(mLd) + 1
        ' L11, L12 and L13 are the last 0-based positions of the three blocks. For example, 2
        ' uniform, 1 point and 1 moment give 1, 2 and 3. Position 2 then maps to pLd(0) and
        ' position 3 to mLd(0). An empty block gives an empty Case range.
        Dim L11 As Integer = UBound(uLd) + 1 - 1
        Dim L12 As Integer = UBound(uLd) + 1 + UBound(pLd) + 1 - 1
        Dim L13 As Integer = UBound(uLd) + 1 + UBound(pLd) + 1 + UBound(mLd) + 1 - 1
        ReDim Loads(MaxLoadCnt)

        For i As Integer = 0 To MaxLoadCnt - 1 Step 1
            Dim ii, iii As Integer
            ii = i + 1
            Select Case i
                Case 0 To L11
                    iii = i
                    Loads(ii) = New clsLoad
                    Loads(ii).InitializeBasicLoads(Linear, uLd(iii).Wa, uLd(iii).Wb,
                                       uLd(iii).La, uLd(iii).Lb, "")
                Case L11 + 1 To L12
                    iii = i - L11 - 1
                    Loads(ii) = New clsLoad
                    Loads(ii).InitializeBasicLoads(POINT, pLd(iii).Wa, 0.0,
                          pLd(iii).La, 0.0, "")
                Case L12 + 1 To L13
                    iii = i - L12 - 1
                    Loads(ii) = New clsLoad
                    Loads(ii).InitializeBasicLoads(MOMENT, mLd(iii).Wa, 0.0,
                                       mLd(iii).La, 0.0, "")
            End Select
        Next i
    End Sub

    ''' <summary>
    ''' Piers is 1-based, with one pier per entry of xLst. Pier i + 1 takes xLst(i) and
    ''' xNodeTypeLst(i), so the type list must be at least as long as xLst.
    ''' </summary>
    Public Sub CollectPierData(ByVal xLst() As Double, ByVal xNodeTypeLst() As Integer)
        ' Get pier definition data:
        Dim i As Integer
        Dim SpanCnt As Integer = UBound(xLst, 1) + 1
        ReDim Piers(SpanCnt)

        For i = 0 To UBound(xLst, 1)
            Piers(i + 1) = New clsPier
            'X and Kindex are always 0 index based
            Piers(i + 1).Initialize(i + 1, xLst(i), xNodeTypeLst(i), SpanCnt)
        Next i
    End Sub
    ''' <summary>
    ''' Adds the share of one basic load that lies in one span to ColSpanLoads, in span-local
    ''' coordinates.
    ''' </summary>
    Public Sub AddSpanLoad(ByVal Span As clsSpan, ByVal BasicLoad As clsLoad,
                             ByRef ColSpanLoads As List(Of clsSpanLoad_D), ByVal SpanCnt As Integer)
        'Adds span loads to SpanLoadsD
        Dim SpanLoad1 As New clsSpanLoad_D
        Dim SpanLoad2 As New clsSpanLoad_D
        Dim SpanLoad3 As New clsSpanLoad_D
        Dim SP1 As Double, SPMAX As Double, x1 As Double, y1 As Double
        With BasicLoad
            'UDLs
            If .Typ = Linear Then
                ' Slope of intensity along the load. For example, Wa = 2 at La = 5 and Wb = 4 at
                ' Lb = 15 give 0.2 per unit length.
                SP1 = (.Wb - .Wa) / (.Lb - .La)
                ' A load that starts at or after the span end, or ends at or before the span
                ' start, does not touch this span.
                If .La >= Span.L2 Or .Lb <= Span.L1 Then Exit Sub
                ' x1 and y1 are the load ends in span coordinates, clipped to 0 and Span.L.
                x1 = .La - Span.L1 : If x1 < 0 Then x1 = 0
                y1 = .Lb - Span.L1 : SPMAX = Span.L : If y1 > SPMAX Then y1 = SPMAX
                '------------------------------
                ColSpanLoads.Add(SpanLoad1)
                ' End intensities come from the load line at the clipped ends. For example, with
                ' the load above on a span from 10 to 20, x1 = 0 and y1 = 5, so the intensity runs
                ' from 3 to 4.
                SpanLoad1.Initialize(Span.ID, 1, (Span.L1 + x1 - .La) * SP1 + .Wa,
                    (Span.L1 + y1 - .La) * SP1 + .Wa, x1, y1)
                Exit Sub
            End If
            '//POINT VALUES/////////////////////////////////////////////////////////////////////
            Select Case .La
                Case Is < Span.L1, Is > Span.L2
                    'Outside this span
                    Exit Sub
                ' A point or moment exactly on an interior pier is taken by the next span at local
                ' 0, through Case Else. Only at the end of the last span is it placed at local
                ' Span.L.
                Case Is = Span.L2
                    If Span.ID = SpanCnt Then
                        'Located at the end of the end span
                        ColSpanLoads.Add(SpanLoad1)
                        SpanLoad1.Initialize(Span.ID, .Typ, .Wa, 0.0, Span.L, 0.0)
                    Else
                        'Located at the end of any other span:: assume that the point
                        'load has been posted to the following
                        Exit Sub
                    End If
                Case Else
                    'Locate in this span
                    ColSpanLoads.Add(SpanLoad1)
                    SpanLoad1.Initialize(Span.ID, .Typ, .Wa, 0.0, .La - Span.L1, 0.0)
            End Select
        End With
    End Sub
    ''' <summary>
    ''' Assembles the full joint matrix AFEE in a fixed layout. Index 1 is sway. Indices 2 to
    ''' SpanCnt + 2 are the pier deflections. The next SpanCnt + 1 indices are pier rotations, and
    ''' the last SpanCnt + 1 indices are the extra rotations at hinges. The matrix is then reduced
    ''' to the rows whose diagonal is positive.
    ''' </summary>
    Public Sub DefineStiffnessMatrix(ByVal SpanCnt As Integer, ByVal HingeCnt As Integer, Optional ByVal SwayFrame As Boolean = False)
        'Defines joint stiffness matrix
        Dim i As Integer, j As Integer, RotReq, JointAFE, JointCapY As Integer
        ' AFX holds rotation terms: pier rotations at 1 to SpanCnt + 1 and hinge right-side
        ' rotations at i + SpanCnt + 1. AFDisp holds deflection terms, and AFXDisp holds the
        ' coupling between the two.
        Dim AFX(2 * SpanCnt + 2, 2 * SpanCnt + 2) As Double
        Dim AFDisp(SpanCnt + 1, SpanCnt + 1) As Double
        Dim AFXDisp(SpanCnt + 1, 2 * SpanCnt + 2) As Double
        Dim JointLoadX(SpanCnt + 1) As Double
        Dim JointLoadMy As Double
        Dim AFEI As Double, AFEI6 As Double 'Rotational terms -- to be included

        StiffnessMatrix = Nothing

        ' Caculate stiffness matrix:
        ' Check and define degrees of freedom and assigne stiffness terms to stiffness matrix
        JointAFE = 0

        For i = 1 To SpanCnt + 1
            ' Any pier with a positive Kmz marks sway, but only if SwayFrame is set.
            If Piers(i).Kmz > 0.0 Then JointAFE = 1
        Next i
        If Not SwayFrame Then JointAFE = 0
        isSway = (JointAFE = 1)
        ' Build AFX(2*SpanCnt+2*2*SpanCnt+2)
        For i = 1 To SpanCnt + 1
            AFX(i, i) = Piers(i).Kmz
            AFDisp(i, i) = Piers(i).Ky
            ' A negative Kmz leaves a negative diagonal, which drops that rotation from Indx
            ' later. Zero or more counts as a free rotation and gets the 4 * EI_L terms of the
            ' neighbouring spans.
            If Piers(i).Kmz >= 0.0 Then
                RotReq += 1
                If i < SpanCnt + 1 Then
                    AFX(i, i) = 4.0 * Spans(i).EI_L + AFX(i, i)
                    AFX(i, i + 1) = 2.0 * Spans(i).EI_L
                End If
                If i > 1 Then AFX(i, i) = 4.0 * Spans(i - 1).EI_L + AFX(i, i)

            End If
            ' Same rule for vertical movement. A negative Ky removes the deflection, while zero or
            ' more adds 12 * EI_L3 from each neighbouring span.
            If Piers(i).Ky >= 0.0 Then
                JointCapY += 1
                If i < SpanCnt + 1 Then
                    AFDisp(i, i) = 12 * Spans(i).EI_L3 + AFDisp(i, i)
                    AFDisp(i, i + 1) = -12 * Spans(i).EI_L3
                End If
                If i > 1 Then AFDisp(i, i) = 12 * Spans(i - 1).EI_L3 + AFDisp(i, i)
            End If
            ' Coupling between pier deflections and end rotations, from 6 * EI_L2 of the span on
            ' each side.
            Dim nxLeft As Double = 0.0
            If i < SpanCnt + 1 Then
                nxLeft = 6.0 * Spans(i).EI_L2
                AFXDisp(i, i + 1) = nxLeft
            End If
            Dim nxRight As Double = 0.0
            If i > 1 Then
                nxRight = -6.0 * Spans(i - 1).EI_L2
                AFXDisp(i, i - 1) = nxRight
            End If
            AFXDisp(i, i) = nxLeft + nxRight

            If JointAFE = 1 Then
                JointLoadMy += Math.Max(0.0, Piers(i).Kx) : JointLoadX(i) = Piers(i).Kxz
            End If
        Next i
        '//////////////////////////////////////////////////////////////////////
        For i = 2 To SpanCnt
            ' At an interior hinge, the pier rotation keeps only the left span's stiffness. The
            ' right span's terms move to the extra hinge rotation, so the two sides turn
            ' independently.
            If Piers(i).Typ = HINGE Then  ' hinge joint
                AFEI6 = 6.0 * Spans(i).EI_L2
                AFEI = -6.0 * Spans(i - 1).EI_L2
                AFX(i, i) = 4.0 * Spans(i - 1).EI_L
                AFX(i + SpanCnt + 1, i + SpanCnt + 1) = 4.0 * Spans(i).EI_L
                AFX(i + 1, i + SpanCnt + 1) = AFX(i, i + 1)
                AFX(i, i + 1) = 0.0 : AFXDisp(i, i) = AFEI : AFXDisp(i, i + SpanCnt + 1) = AFEI6
                AFXDisp(i + 1, i + SpanCnt + 1) = -AFEI6
                AFXDisp(i + 1, i) = 0.0
            End If
        Next i
        ' Reduce reactio vector and stiffness matrix to equation solution
        DOF = JointAFE + JointCapY + RotReq + HingeCnt
        ' Only the upper triangle of each block is copied in. The reduced matrix is mirrored
        ' below.
        If DOF Then     'IF THERE ARE NO UNDETERMINED JOINTS, NO NEED TO SOLVE
            Dim AFEE(3 * SpanCnt + 4, 3 * SpanCnt + 4) As Double
            AFEE(1, 1) = JointLoadMy
            For i = 1 To SpanCnt + 1
                AFEE(1, SpanCnt + 2 + i) = JointLoadX(i)
                For j = i To SpanCnt + 1
                    AFEE(i + 1, j + 1) = AFDisp(i, j)
                Next j
            Next i
            For i = 1 To 2 * SpanCnt + 2
                For j = i To 2 * SpanCnt + 2
                    AFEE(i + 2 + SpanCnt, j + 2 + SpanCnt) = AFX(i, j)
                Next j
            Next i
            For i = 1 To SpanCnt + 1
                For j = 1 To 2 * SpanCnt + 2
                    AFEE(i + 1, j + 2 + SpanCnt) = AFXDisp(i, j)
                Next j
            Next i
            ' Indx(1..DOF) lists, in ascending order, the AFEE indices with a positive diagonal.
            ' Every later step maps solved values back through it.
            ReDim Indx(DOF)
            j = 0
            For i = 1 To UBound(AFEE, 1)
                If AFEE(i, i) > 0.0 Then
                    j += 1
                    Indx(j) = i 'contains those points
                End If
            Next i
            ReDim StiffnessMatrix(DOF - 1, DOF - 1)
            For i = 1 To DOF
                For j = i To DOF
                    StiffnessMatrix(i - 1, j - 1) = AFEE(Indx(i), Indx(j))
                    StiffnessMatrix(j - 1, i - 1) = StiffnessMatrix(i - 1, j - 1)
                Next j
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Builds the load side of the system in the same index layout as AFEE. Span end reactions go
    ''' to the deflection rows of both piers, -ML goes to the left pier rotation and +MR to the
    ''' right one. The vector is then reduced through Indx.
    ''' </summary>
    Public Sub DefineReactionVector(ByVal SpanCnt As Integer)
        Dim i As Integer, j As Integer
        Dim JointC(3 * SpanCnt + 4) As Double

        ReDim ReactionVector(DOF - 1)
        ' Deflection values caused by applied loads:
        JointC(1) = 0.0
        For i = 1 To SpanCnt
            For j = 0 To SpanLoadsD.Count - 1
                With SpanLoadsD.Item(j)
                    If .SpanNo = i Then
                        JointC(i + 1) = JointC(i + 1) + .RL
                        JointC(i + 2) = JointC(i + 2) + .RR
                        JointC(i + 2 + SpanCnt) = JointC(i + 2 + SpanCnt) - .ML
                        JointC(i + 3 + SpanCnt) = JointC(i + 3 + SpanCnt) + .MR
                    End If
                End With
            Next j
        Next i
        ' Hinge:
        For i = 2 To SpanCnt
            ' At a hinge, the pier rotation takes only MR of the left span, and the extra hinge
            ' rotation takes -ML of the right span.
            If Piers(i).Typ = HINGE Then
                JointC(2 + SpanCnt + i) = 0.0 : JointC(3 + 2 * SpanCnt + i) = 0.0
                For j = 0 To SpanLoadsD.Count - 1
                    With SpanLoadsD.Item(j)
                        If .SpanNo = i - 1 Then JointC(2 + SpanCnt + i) = JointC(2 + SpanCnt + i) + .MR
                        If .SpanNo = i Then JointC(3 + 2 * SpanCnt + i) = JointC(3 + 2 * SpanCnt + i) - .ML
                    End With
                Next j
            End If
        Next i
        For i = 1 To DOF
            ReactionVector(i - 1) = JointC(Indx(i))
        Next i
    End Sub
    ''' <summary>
    ''' Each solved joint value becomes an extra span load on the spans touching it. Code 4 is used
    ''' for rotations and code 5 for deflections. The load goes at local Span.L on the span ending
    ''' at the pier and at 0 on the span starting there.
    ''' </summary>
    Public Sub DefineJointDisplLoads(ByVal SpanCnt As Integer)
        Dim i As Integer
        Dim sLoad As New clsSpanLoad_D

        For i = 1 To DOF
            ' Indices past 2 * SpanCnt + 3 are hinge right-side rotations. REQNO is the hinge
            ' pier, and the load goes only on the span starting at it.
            If Indx(i) > 2 * SpanCnt + 3 Then 'Rotations
                'Rotation at pier REQNO
                Dim REQNO As Integer = Indx(i) - 2 * SpanCnt - 3
                sLoad = New clsSpanLoad_D
                sLoad.Initialize(REQNO, 4, JointDisplVector(i - 1), 0.0, 0.0, 0.0)
                SpanLoadsD.Add(sLoad)
            ElseIf Indx(i) > 1 Then 'Deflections
                Dim PierNo As Integer
                Dim j As Integer
                ' Indices from SpanCnt + 3 are pier rotations, while lower indices are pier
                ' deflections.
                If Indx(i) > SpanCnt + 2 Then
                    PierNo = Indx(i) - SpanCnt - 2
                    j = 4
                Else
                    PierNo = Indx(i) - 1
                    j = 5
                End If
                If PierNo > 1 Then
                    sLoad = New clsSpanLoad_D
                    sLoad.Initialize(PierNo - 1, j, JointDisplVector(i - 1), 0.0, Spans(PierNo - 1).L, 0.0)
                    SpanLoadsD.Add(sLoad)
                End If
                ' A hinge pier's own rotation is applied only to the left span, because the right
                ' span gets the extra hinge rotation. Deflections at a hinge still go to both
                ' spans.
                If PierNo < SpanCnt + 1 And (Not (Piers(PierNo).Typ = HINGE) Or Indx(i) < SpanCnt + 3) Then
                    sLoad = New clsSpanLoad_D
                    sLoad.Initialize(PierNo, j, JointDisplVector(i - 1), 0.0, 0.0, 0.0)
                    SpanLoadsD.Add(sLoad)
                End If
            End If
        Next i

    End Sub
    ''' <summary>
    ''' Solves the reduced system and stores the negated solution in JointDisplVector.
    ''' </summary>
    Public Sub SolveEquations()
        'Solves linear simultaneous equations
        Dim i As Integer
        ReDim JointDisplVector(DOF - 1)
        Dim C() As Double, AFX(,) As Double

        Dim stiff(DOF - 1, DOF - 1) As Double
        ' Calculate joint displacements:
        On Error GoTo XXX

        ' Up to 51 unknowns, the inverse is formed and multiplied by the load vector. Larger
        ' systems use LU on copies, so StiffnessMatrix and ReactionVector stay unchanged.
        If DOF <= 51 Then

            AFX = MInverse(StiffnessMatrix) 'performs invertion of a matrix

            C = MMult(ReactionVector, AFX) ' multiplication of matrix and vector

            For i = 0 To DOF - 1
                JointDisplVector(i) = -C(i)
            Next i
        Else
            Copy2dArray(StiffnessMatrix, stiff)
            Copy1dArray(ReactionVector, JointDisplVector)
            SolveEquationsLU(stiff, JointDisplVector) 'performs linear matrix solver -- LU decompostion method

            ''JointDisplVector contains the answers from index 1; they move back to a 0-based list
            For i = 0 To DOF - 1
                JointDisplVector(i) = -JointDisplVector(i + 1)
            Next i
            ReDim Preserve JointDisplVector(DOF - 1)
        End If

        ' On the first value above 1e9 in magnitude, the warning is shown and the routine returns.
        For i = 0 To DOF - 1
            If Math.Abs(JointDisplVector(i)) > 10 ^ 9 Then
                If MsgBox("Large displacements caused by Structural Instability are found. Do you want to continue the analysis?", vbOKOnly, "Warning:") = vbNo Then
                    Exit For
                Else
                    Exit Sub
                End If
            End If
        Next i

        Exit Sub

' Reached on any runtime error in the solve. After the message, the error is raised again to the
' caller.
XXX:
        MsgBox("Large displacements caused by Structural Instability are found. " & vbCr & "Cannot continue analysis. Check input data.", vbExclamation, "Warning:")
        ' The analysis stops here: the error goes on to the caller instead of zero displacements.
        Err.Raise(Err.Number, , Err.Description)
    End Sub
    ''' <summary>
    ''' Builds XList, the sampling points. Each span gets its start, a point SMALL_LENGTH further
    ''' on, NumPoints - 1 evenly spaced interior points, and both L2 - SMALL_LENGTH and L2. Load
    ''' positions are then merged in.
    ''' </summary>
    Public Sub DefineXpoints(ByVal NumPoints As Integer, ByVal SpanCnt As Integer,
                               ByVal LoadCnt As Integer)
        Dim i As Integer, j As Integer, jj As Integer
        ' Defines values of X for calculation of forces and deflections
        ' If only part of the beam is loaded, only points at loading
        ' need to be considered.
        Dim XCalc() As Double
        Dim LoadX() As Double
        Dim XCombined() As Double

        ReDim XCalc(-1)
        ReDim LoadX(-1)
        ReDim XCombined(-1)

        For i = 1 To SpanCnt
            If i = 1 Then
                Call PushDoubleArray(XCalc, 0) 'some constant value
                Call PushDoubleArray(XCalc, SMALL_LENGTH) 'adding additional array with other variable
            Else
                j = CurrentDListIndex(XCalc)
                Call PushDoubleArray(XCalc, XCalc(j - 1) + SMALL_LENGTH)
            End If
            ' For example, a span from 10 to 20 with NumPoints = 4 adds 12.5, 15 and 17.5.
            For jj = 1 To NumPoints - 1
                Call PushDoubleArray(XCalc, Spans(i).L1 + Spans(i).L / NumPoints * jj)
            Next jj
            Call PushDoubleArray(XCalc, Spans(i).L2 - SMALL_LENGTH)
            Call PushDoubleArray(XCalc, Spans(i).L2)


        Next i
        ' Load positions are skipped for a settlement analysis. Only positions strictly inside the
        ' beam are added.
        If AnalysisOption <> SETTLEMENTS Then
            For j = 1 To LoadCnt
                With Loads(j)
                    If .La > 0 And .La < Spans(SpanCnt).L2 Then
                        'point load
                        Call PushDoubleArray(LoadX, .La)
                        ' Points and moments also get La + SMALL_LENGTH, so the jump they cause
                        ' appears on both sides. Distributed loads instead add their end Lb.
                        If .Typ <> Linear Then
                            Call PushDoubleArray(LoadX, .La + SMALL_LENGTH)

                        ElseIf .Lb > 0 And .Lb < Spans(SpanCnt).L2 Then
                            'Udl
                            Call PushDoubleArray(LoadX, .Lb)

                        End If
                    End If
                End With
            Next j
        End If

        If IsValidDList(LoadX) Then
            'List1 =   xpoints, list2=xload space; this module call extrctdouble list to combine all the section values (0,1,2,3...all)
            Call Combine_arr(XCalc, LoadX, XCombined)
            XList = XCombined
        Else
            XList = XCalc
        End If

    End Sub
    ''' <summary>
    ''' Same as DefineXpoints, except that the number of segments per span scales with its length
    ''' compared with the longest span.
    ''' </summary>
    Public Sub DefineXsmart(ByVal NumPoints As Integer, ByVal SpanCnt As Integer,
                               ByVal LoadCnt As Integer)
        Dim I As Integer, i1 As Integer, J As Integer, SMLAST As Double
        Dim NOSEG(-1) As Integer


        ' Defines values of X for calculation of forces and deflections
        ' If only part of the beam is loaded, only points at loading
        ' need to be considered.
        Dim XCalc(-1) As Double
        Dim LoadX(-1) As Double
        Dim XCombined() As Double

        ReDim XCalc(-1)
        ReDim LoadX(-1)
        ReDim XCombined(-1)

        '########################################
        For I = 1 To SpanCnt
            If SMLAST < Spans(I).L Then SMLAST = Spans(I).L
        Next I
        '##############################################
        For I = 1 To SpanCnt
            ' Spans at least half as long as the longest keep NumPoints segments. Shorter ones
            ' keep the same spacing as a span of half the longest length, with at least 1 segment.
            ' For example, with a longest span of 20 and NumPoints = 240, a span of 6 gets Int(6 /
            ' (1/24)) = 144.
            If Spans(I).L >= SMLAST / 2 Then
                Call PushIntegerArray(NOSEG, NumPoints)
            Else
                Call PushIntegerArray(NOSEG, Math.Max(1, Int(Spans(I).L / (SMLAST / 2 / NumPoints))))
            End If
        Next I


        For I = 1 To SpanCnt
            If I = 1 Then
                Call PushDoubleArray(XCalc, 0) 'some constant value
                Call PushDoubleArray(XCalc, SMALL_LENGTH) 'adding additional array with other variable
            Else
                J = CurrentDListIndex(XCalc)
                Call PushDoubleArray(XCalc, XCalc(J - 1) + SMALL_LENGTH)
            End If
            For i1 = 1 To NOSEG(I - 1) - 1
                Call PushDoubleArray(XCalc, Spans(I).L1 + Spans(I).L / NOSEG(I - 1) * i1)
            Next i1
            Call PushDoubleArray(XCalc, Spans(I).L2 - SMALL_LENGTH)
            Call PushDoubleArray(XCalc, Spans(I).L2)


        Next I
        If AnalysisOption <> SETTLEMENTS Then
            For J = 1 To LoadCnt
                With Loads(J)
                    If .La > 0 And .La < Spans(SpanCnt).L2 Then
                        'point load
                        Call PushDoubleArray(LoadX, .La)
                        If .Typ <> Linear Then
                            Call PushDoubleArray(LoadX, .La + SMALL_LENGTH)

                        ElseIf .Lb > 0 And .Lb < Spans(SpanCnt).L2 Then
                            'UDL
                            Call PushDoubleArray(LoadX, .Lb)

                        End If
                    End If
                End With
            Next J
        End If

        If IsValidDList(LoadX) Then
            'List1 =   xpoints, list2=xload space; this module call extrctdouble list to combine all the section values (0,1,2,3...all)
            Call Combine_arr(XCalc, LoadX, XCombined)
            XList = XCombined

        Else
            XList = XCalc
        End If

    End Sub

    ''' <summary>
    ''' Returns the 1-based span holding xLoc. Position 0 gives span 1, the beam end gives the last
    ''' span, and any other point gives the span with L1 &lt;= x &lt; L2. A point on an interior
    ''' pier therefore belongs to the span on its right: with spans 0–10 and 10–25, x = 10 gives 2.
    ''' </summary>
    Public Function SpanNumber(ByVal xSpan() As clsSpan, ByVal xLoc As Double) As Integer
        'Finds which span point xLoc is located in
        Dim iRet As Integer
        Dim L As Integer = UBound(xSpan) : Dim x1 As Double : Dim X2 As Double
        Dim XEND As Double = xSpan(L).L2
        If xLoc = 0 Then
            iRet = 1
        ElseIf xLoc = XEND Then
            iRet = L
        Else
            For Index As Integer = 1 To UBound(xSpan, 1)
                x1 = xSpan(Index).L1 : X2 = xSpan(Index).L2
                If xLoc >= x1 And xLoc < X2 Then iRet = Index
            Next Index
        End If

        ' A point outside the beam leaves iRet at 0. The cap only limits the result to the last
        ' span.
        SpanNumber = Math.Min(iRet, L)
    End Function

    ''' <summary>
    ''' Sums the shear, moment, deflection and rotation of every span load on the span holding
    ''' GlobalX, at its local position.
    ''' </summary>
    Public Sub FindSectionForces(ByVal GlobalX As Double, ByRef Shear As Double, ByRef Mom As Double, ByRef Defl As Double, ByRef Rot As Double)
        Dim j As Integer

        Dim SpanNo As Integer = SpanNumber(Spans, GlobalX)
        Dim LocalX As Double = GlobalX - Spans(SpanNo).L1
        ' Points within 1.1 * SMALL_LENGTH of the span start are evaluated at exactly 0, so the
        ' near-start sampling point reads the value at the support.
        If LocalX <= SMALL_LENGTH * 1.1 Then LocalX = 0.0
        Mom = 0.0 : Shear = 0.0 : Defl = 0.0 : Rot = 0.0
        For j = 0 To SpanLoadsD.Count - 1
            With SpanLoadsD.Item(j)
                If .SpanNo = SpanNo Then
                    Mom = Mom + .Moment0(LocalX)
                    Shear = Shear + .Shear0(LocalX)
                    Defl = Defl + .Displ0(LocalX)
                    Rot = Rot + .Rotation0(LocalX)
                End If
            End With
        Next j
        'Handling the tolerance
        Mom = If(Math.Abs(Mom) < (10 ^ -9), 0, Mom)
        Shear = If(Math.Abs(Shear) < (10 ^ -9), 0, Shear)
        Defl = If(Math.Abs(Defl) < (10 ^ -9), 0, Defl)
        Rot = If(Math.Abs(Rot) < (10 ^ -9), 0, Rot)

    End Sub
End Module
