''' <summary>
''' The plot-data functions, called through the host's evaluation as a worksheet calls them.
''' </summary>
Public Class PlotDataTests
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets a fresh sheet, while
    ''' NewSheet registers the plug-in's functions only on its first call.
    ''' </summary>
    Private ReadOnly sheet As SMath.Math.Store = NewSheet()

    <Fact>
    Public Sub ParseBeamGivesTheOutline()
        ' L is 40 ft, so the closed outline runs from x=0 to x=40 in feet and back to its first
        ' point, giving five rows of a 5-by-2 matrix.
        Assert.Equal("sys(mat(0,-1,0,0,40,0,40,-1,0,-1,5,2),mat(0,0,0,0,2,2),2,1)", Text(sheet, "ParseBeam(L,1)"))
    End Sub

    <Fact>
    Public Sub ParseSupportGivesSymbolsLabelsAndSpans()
        Dim result As String = Text(sheet, "ParseSupport(Sup,L,""R"",1,2)")
        ' Sup places supports at 0, 20 and 40 ft, so R1 to R3 sit at those x values, all at
        ' y=-3.5.
        Assert.Contains("mat(0,-3.5,""R1"",10,""blue"",20,-3.5,""R2"",10,""blue"",40,-3.5,""R3"",10,""blue"",3,5)", result)
        ' Each span label sits at its span's midpoint, so the two 20 ft spans put theirs at x=10
        ' and x=30.
        Assert.Contains("mat(10,-1,""(L1=20'-0)"",8.5,""blue"",30,-1,""(L2=20'-0)"",8.5,""blue"",2,5)", result)
        Assert.EndsWith(",6,1)", result)
        ' 19.999 ft rounds up to a whole foot, not to 19'-12.
        Assert.Contains("""(L=20'-0)""", Text(sheet, "ParseSupport(mat(""Pinned"",""Roller"",0*'ft,19.999*'ft,2,2),19.999*'ft,""R"",1,2)"))
    End Sub

    <Fact>
    Public Sub ParsePLoadGivesArrowLabelAndId()
        ' P is 10 kip at 10 ft, so the arrow's tip is at (10,0), and its tail and label sit at
        ' height 3, the third argument.
        Assert.Equal("sys(mat(10,3,10,0.6,9.85,0.6,10,0,10.15,0.6,10,0.6,6,2),mat(10,3,""P1"",10,""blue"",1,5),mat(1,1,1,1,2,2),3,1)",
                     Text(sheet, "ParsePLoad(P,""P"",3)"))
    End Sub

    <Fact>
    Public Sub ParseQLoadGivesOutlineLabelAndId()
        Dim result As String = Text(sheet, "ParseQLoad(W,""W"",1)")
        ' W covers 0 to 40 ft, and the last argument 1 sets the outline's top edge at y=1.
        Assert.StartsWith("sys(mat(0,0,0.0666666666666667,0.2,0,0.2,0,1,40,1,40,0.2,", result)
        Assert.EndsWith("mat(20,1,""W1"",10,""blue"",1,5),mat(3,3,3,3,2,2),3,1)", result)
        ' A span shorter than one arrow spacing still gets its two end arrows.
        Assert.StartsWith("sys(mat(0,0,0.0666666666666667,0.2,0,0.2,0,1,0.2,1,", Text(sheet, "ParseQLoad(mat(1*'kip/'ft,0*'ft,0.2*'ft,3,1),""W"",1)"))
    End Sub

    <Fact>
    Public Sub ParseTLoadGivesOutlineLabelsAndId()
        Dim result As String = Text(sheet, "ParseTLoad(mat(0.5*'kip/'ft,1*'kip/'ft,20*'ft,40*'ft,4,1),""T"",1)")
        ' The outline starts at 20 ft with height 1 and ends at 40 ft with height 1.5, at its
        ' larger end.
        Assert.StartsWith("sys(mat(20,0,20.0666666666667,0.2,20,0.2,20,1,40,1.5,", result)
        Assert.EndsWith("mat(20,1,""Ta1"",10,""blue"",40,1,""Tb1"",10,""blue"",2,5),mat(4,4,4,4,2,2),3,1)", result)
        ' The 0.2 ft span still yields a 23-row point matrix.
        Assert.Contains(",23,2)", Text(sheet, "ParseTLoad(mat(0.5*'kip/'ft,1*'kip/'ft,0*'ft,0.2*'ft,4,1),""T"",1)"))
        ' A downward load whose start is the larger is drawn taller at its start.
        Assert.StartsWith("sys(mat(20,0,20.0666666666667,-0.2,20,-0.2,20,-1.5,40,-1,",
                          Text(sheet, "ParseTLoad(mat(-1*'kip/'ft,-0.5*'kip/'ft,20*'ft,40*'ft,4,1),""T"",1)"))
    End Sub

    <Fact>
    Public Sub ParseMLoadGivesArcLabelAndId()
        ' The 5 kip-ft moment at 30 ft with size 2 draws its arc between x=29 and x=31 and between
        ' y=-2 and y=2.
        Assert.Equal("sys(mat(29,2,29,1.5,28.5,2,29,2.5,29,2,30,2,30,-2,31,-2,31,-2.5,31.5,-2,31,-1.5,31,-2,12,2),mat(30,0,""M1"",10,""blue"",1,5),mat(2,2,2,2,2,2),3,1)",
                     Text(sheet, "ParseMLoad(mat(5*'kip*'ft,30*'ft,2,1),""M"",2)"))
    End Sub

    <Fact>
    Public Sub PlotBeamJoinsParsedDataWithoutPointLoads()
        Dim result As String = Text(sheet, "PlotBeam(ParseBeam(L,1),ParseSupport(Sup,L,""R"",1,2),ParseMLoad(mat(5*'kip*'ft,30*'ft,2,1),""M"",2))")
        Assert.StartsWith("sys(mat(0,-1,0,0,40,0,40,-1,0,-1,5,2),mat(0,0,0,0,2,2),mat(-2,-3,", result)
        Assert.EndsWith(",11,1)", result)
    End Sub

    <Fact>
    Public Sub PlotBeamLiftsPointLoadsOverDistributedLoadsAndCountsItsItems()
        Dim result As String = Text(sheet, "PlotBeam(ParseBeam(L,1),ParseQLoad(W,""W"",1),ParsePLoad(mat(10*'kip,5*'kip,10*'ft,30*'ft,2,2),""P"",3))")
        ' Compared with ParsePLoad alone, the arrow is raised by the distributed load's height of
        ' 1, so the tip moves from y=0 to y=1 and the tail from y=3 to y=4.
        Assert.Contains("mat(10,4,10,1.6,9.85,1.6,10,1,10.15,1.6,10,1.6,6,2)", result)
        Assert.EndsWith("mat(10,4,""P1"",10,""blue"",30,4,""P2"",10,""blue"",2,5),8,1)", result)
        ' Eight point loads make a ten-item system, which the lifting cuts to nine.
        Dim loads As String = String.Join(",", Enumerable.Repeat("1*'kip", 8)) & "," &
                              String.Join(",", Enumerable.Range(1, 8).Select(Function(i) (2 * i) & "*'ft"))
        ' The eight loads sit at 2, 4, ... 16 ft.
        Assert.EndsWith("""P8"",10,""blue"",8,5),14,1)", Text(sheet, "PlotBeam(ParseBeam(L,1),ParseQLoad(W,""W"",1),ParsePLoad(mat(" & loads & ",2,8),""P"",3))"))
    End Sub

    <Fact>
    Public Sub GetInfoGivesTheHostText()
        ' The host holds lengths in metres, so 40 ft comes back as 40 × 0.3048 = 12.192 m.
        Assert.Equal("""12.192*'m""", Text(sheet, "GetInfo(L)"))
    End Sub

    <Fact>
    Public Sub ParseFunctionsReportBadUnitsAsText()
        ' A bad unit comes back as a text result rather than failing the evaluation; here 3 kip is
        ' not a length.
        Assert.Equal("""Invalid Beam Span Input!""", Text(sheet, "ParseBeam(3*'kip,1)"))
        Assert.Equal(""" │Invalid Length Unit!""", Text(sheet, "ParseQLoad(mat(1*'kip/'ft,0*'ft,40*'kip,3,1),""W"",1)"))
        Assert.Equal(""" │Invalid Length Unit!""", Text(sheet, "ParseTLoad(mat(1*'kip/'ft,1*'kip/'ft,0*'ft,40*'kip,4,1),""T"",1)"))
    End Sub
End Class
