Imports SMath.Math
Imports System
Imports System.Math


Module zentarelDeclarations

    ' ***********************************************************************
    ' added the ff variables
    ' ***********************************************************************
    Public mod_nNp As Integer
    Public mod_nEl As Integer
    ''' <summary>
    ''' Bounds are upper bounds, so these are 5 by 5 and 5 long, with indices 0 to 4.
    ''' </summary>
    Public eStiff(4, 4) As Double
    Public mod_eLd(4) As Double
    Public mod_mEf(4) As Double
    Public mod_yMe() As Double
    Public mod_sMa() As Double
    Public mod_nRest() As Double
    Public mod_nSsn() As Double
    Public mod_fDisp() As Double
    Public mod_X() As Double
    Public mod_nPi() As Integer
    Public mod_nPj() As Integer
    Public mod_nVd() As Double
    Public mod_nSf() As Double
    Public mod_nMt() As Double
    Public oStiff(,) As Double
    Public mod_Delta() As Double
    Public mod_vTh(,) As Double
    Public mod_f() As Double
    Public mod_L() As Double
    Public mod_Span As Double
    Public mod_nEqn As Integer
    Public TimeTotal As Double
    Public mod_sM As Long
    Public mod_sG As Long
    Public DT As Integer
    Public nSup As Integer
    Public nLoad As Integer
    Public f_App(,) As Double
    Public SupReact(,) As Double
    Public Dis() As Double
    Public nElp() As Double

    ''' <summary>
    ''' Counts for the 1-based arrays below. Each array is redimmed to its count before it is
    ''' filled.
    ''' </summary>
    Public pLn, uLn, tLn, utLn, mLn As Integer
    Public sPn, sSn, fDn, eVn, iVn As Integer

    Public sType() As PlotSupportModule.SupportType
    Public sDis() As Double

    Public pLoad(), pDis() As Double
    Public uLoad() As Double, uDisa() As Double, uDisb() As Double
    Public tLoadw1() As Double, tLoadw2() As Double, tDisa() As Double, tDisb() As Double
    Public mLoad(), mDis() As Double
    Public vSs(), rSs(), ssDis() As Double
    Public fDis(), vfD(), rFd() As Double
    Public eConstVal(), eValA(), eValB() As Double
    Public eExp() As String
    Public eDisa(), eDisb(), eType() As Double

    Public iConstVal(), iValA(), iValB() As Double
    Public iExp() As String
    Public iDisa(), iDisb(), iType() As Double

    ''' <summary>
    ''' Zeroes every count and shrinks the result arrays to one element so results of a prior run do
    ''' not carry over. Point and moment loads are emptied too, since BW_Reactions reads them whatever
    ''' their counts; the other load and property arrays keep their contents, only their counts are
    ''' zeroed, and Zentarel_PerformAnalysis redims each one before filling it.
    ''' </summary>
    Sub Variable_Reset()
        pLn = 0 : uLn = 0 : tLn = 0 : utLn = 0 : mLn = 0
        mod_nNp = 0
        mod_nEl = 0
        mod_Span = 0.0
        mod_nEqn = 0
        sPn = 0
        sSn = 0
        fDn = 0
        eVn = 0
        iVn = 0
        mod_sM = 0
        mod_sG = 0
        DT = 0
        nSup = 0
        nLoad = 0
        ReDim mod_nRest(0)
        ReDim mod_nSsn(0)
        ReDim mod_X(0)
        ReDim mod_nPi(0)
        ReDim mod_nPj(0)
        ReDim mod_nVd(0)
        ReDim mod_nSf(0)
        ReDim mod_nMt(0)
        ReDim oStiff(0, 0)
        ReDim mod_Delta(0)
        ReDim mod_sMa(0)
        ReDim mod_yMe(0)
        ReDim mod_vTh(0, 0)
        ReDim mod_f(0)
        ReDim mod_L(0)
        ' Dis keeps two elements, indices 0 and 1.
        ReDim Dis(1)
        ReDim nElp(0)
        ReDim pLoad(0), pDis(0), mLoad(0), mDis(0)
        ReDim vfD(0)
        ReDim rFd(0)
    End Sub

End Module
