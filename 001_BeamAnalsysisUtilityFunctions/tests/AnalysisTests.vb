''' <summary>
''' Both analyses of the two-span beam (supports at 0, 20 and 40 ft; 10 kip at 10 ft; 1 kip/ft), their
''' diagrams and queries, against the values of statics and the three-moment equation.
''' </summary>
Public Class AnalysisTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from its own NewSheet store
    ''' and definitions such as T, RT or RO never leak between tests.
    ''' </summary>
    Private ReadOnly sheet As SMath.Math.Store = NewSheet()

    <Theory>
    <InlineData("RZ")>
    <InlineData("RR")>
    Public Sub AnalysesGiveTheExactReactionsAndMoments(result As String)
        ' Both analyses must give the same reactions, which sum to 50 kip: the 10 kip load plus 1
        ' kip/ft over 40 ft.
        Near(11.5625, InUnit(sheet, "SupportReaction(" & result & ",0*'ft)", "'kip"))
        Near(31.875, InUnit(sheet, "SupportReaction(" & result & ",20*'ft)", "'kip"))
        Near(6.5625, InUnit(sheet, "SupportReaction(" & result & ",40*'ft)", "'kip"))
        ' Three-moment equation with two 20 ft spans: 80*M = -(2000 + 2000 + 1500), so M = -68.75.
        ' The first reaction is then 10 + 5 - 68.75/20 = 11.5625.
        Near(-68.75, InUnit(sheet, "SupportMoment(" & result & ",20*'ft)", "'kip*'ft"))
        ' 11.5625*10 - 1*10*5 = 65.625 kip-ft under the point load.
        Near(65.625, InUnit(sheet, "GetBendingMoment(" & result & ",10*'ft)", "'kip*'ft"))
    End Sub

    <Fact>
    Public Sub DiagramsGiveLabelledValues()
        Dim shear As String = Text(sheet, "PlotShearDiagram(RR)")
        ' Just left of 20 ft the shear is 11.5625 - 10 - 20 = -18.4375, and just right it is
        ' -18.4375 + 31.875 = 13.4375. The labels show these to three decimals.
        Assert.Contains("20,-18.437,""-18.437k"",8.65,""black"",20,13.437,""13.437k""", shear)
        ' The sys(...) ends with its entry count 4 and its column count 1.
        Assert.EndsWith(",4,1)", shear)
        Assert.Contains("10,65.625,""65.625k-ft" & vbLf & "[x=10'-0]""", Text(sheet, "PlotMomentDiagram(RR)"))
        Assert.Contains("""-0.2421in" & vbLf & "[x=10'-0]""", Text(sheet, "PlotDeflection(RR)"))
    End Sub

    <Fact>
    Public Sub PointQueriesGiveShearMomentAndDeflection()
        ' 11.5625 - 1*5 = 6.5625, since the point load at 10 ft is not yet reached.
        Near(6.5625, InUnit(sheet, "GetShear(RR,5*'ft)", "'kip"))
        Near(65.625, InUnit(sheet, "GetBendingMoment(RR,10*'ft)", "'kip*'ft"))
        Near(-0.242, InUnit(sheet, "GetDeflection(RZ,10*'ft)", "'in"))
    End Sub

    <Fact>
    Public Sub ExtremesAndTheirLocations()
        ' The overall maximum is picked by magnitude, so the support moment -68.75 wins over
        ' 65.625. The same holds for shear, where -18.4375 wins over 13.4375.
        Near(-68.75, InUnit(sheet, "MaxBendingMoment(RR)", "'kip*'ft"))
        Near(20, InUnit(sheet, "MaxBendingMomentLocation(RR)", "'ft"))
        Near(65.625, InUnit(sheet, "MaxPositiveBendingMoment(RR)", "'kip*'ft"))
        Near(10, InUnit(sheet, "MaxPositiveBendingMomentLocation(RR)", "'ft"))
        Near(-68.75, InUnit(sheet, "MaxNegativeBendingMoment(RR)", "'kip*'ft"))
        Near(20, InUnit(sheet, "MaxNegativeBendingMomentLocation(RR)", "'ft"))
        Near(-18.4375, InUnit(sheet, "MaxShear(RR)", "'kip"))
        Near(13.4375, InUnit(sheet, "MaxPositiveShear(RR)", "'kip"))
        Near(-18.4375, InUnit(sheet, "MaxNegativeShear(RR)", "'kip"))
        ' Peak sag lies just left of the point load, so its location is checked as a range rather
        ' than an exact value.
        Near(-0.245, InUnit(sheet, "MaxDeflection(RR)", "'in"))
        Assert.InRange(InUnit(sheet, "MaxDeflectionLocation(RR)", "'ft"), 9.0, 9.2)
        Near(-0.245, InUnit(sheet, "MaxNegativeDeflection(RR)", "'in"))
        Assert.InRange(InUnit(sheet, "MaxNegativeDeflectionLocation(RR)", "'ft"), 9.0, 9.2)
        Near(0.0157, InUnit(sheet, "MaxPositiveDeflection(RR)", "'in"))
        Assert.InRange(InUnit(sheet, "MaxPositiveDeflectionLocation(RR)", "'ft"), 22.0, 22.5)
    End Sub

    <Fact>
    Public Sub QueriesReportBadInputAsText()
        ' Bad input comes back as a quoted string result, not as an exception: 50 ft lies past the
        ' 40 ft span, and 10 ft is not a support.
        Assert.Equal("""Specified distance EXCEEDS beam span.""", Text(sheet, "GetShear(RR,50*'ft)"))
        Assert.Equal("""Invalid Support Location !!!""", Text(sheet, "SupportReaction(RR,10*'ft)"))
        Assert.Equal("""Invalid Analysis Data !!!""", Text(sheet, "MaxShear(L)"))
    End Sub

    <Fact>
    Public Sub SupportQueriesDoNotReadTheTableSizeAsAPosition()
        ' With three supports, the support table's flattened form ends in a column count of 3, and
        ' 3 ft must still be rejected.
        Assert.Equal("""Invalid Support Location !!!""", Text(sheet, "SupportReaction(RR,3*'ft)"))
    End Sub

    <Theory>
    <InlineData("AnalyzeBeamRalmefen(L,Sup,0,0,T,0,29000*'ksi,500*'in^4)")>
    <InlineData("AnalyzeBeamZentarel(L,Sup,0,0,T,0,Ez,Iz)")>
    Public Sub AnalysesCarryTrapezoidalLoads(analysis As String)
        Define(sheet, "T", "mat(0.5*'kip/'ft,1*'kip/'ft,20*'ft,40*'ft,4,1)")
        Define(sheet, "RT", analysis)
        ' The reactions sum to 15 kip, the trapezoid's resultant of 0.75 kip/ft average over 20
        ' ft. The unloaded first span lifts off at 0 ft, and precision 3 allows rounding.
        Assert.Equal(-0.917, InUnit(sheet, "SupportReaction(RT,0*'ft)", "'kip"), 3)
        Assert.Equal(8.5, InUnit(sheet, "SupportReaction(RT,20*'ft)", "'kip"), 3)
        Assert.Equal(7.417, InUnit(sheet, "SupportReaction(RT,40*'ft)", "'kip"), 3)
    End Sub

    <Fact>
    Public Sub RalmefenCarriesLoadsWhoseResultantIsZero()
        ' 1 kip/ft falling to -1 kip/ft over the first 10 ft: a couple, with no resultant.
        Define(sheet, "RO", "AnalyzeBeamRalmefen(L,Sup,0,0,mat(1*'kip/'ft,-1*'kip/'ft,0*'ft,10*'ft,4,1),0,29000*'ksi,500*'in^4)")
        ' The other load arguments are zero, so these values come from the couple alone.
        Near(0.995, InUnit(sheet, "SupportReaction(RO,0*'ft)", "'kip"))
        Near(-1.156, InUnit(sheet, "SupportReaction(RO,20*'ft)", "'kip"))
        Near(3.229, InUnit(sheet, "SupportMoment(RO,20*'ft)", "'kip*'ft"))
        Near(-1.745, InUnit(sheet, "GetBendingMoment(RO,15*'ft)", "'kip*'ft"))
    End Sub

    <Fact>
    Public Sub ZentarelAddsEveryLoadAtASupportToItsReaction()
        Define(sheet, "RS", "AnalyzeBeamZentarel(L,Sup,mat(10*'kip,5*'kip,20*'ft,20*'ft,2,2),0,0,W,Ez,Iz)")
        ' Without point loads the 20 ft reaction is 25 kip, so the two loads placed on that
        ' support add their full 15 kip.
        Near(40, InUnit(sheet, "SupportReaction(RS,20*'ft)", "'kip"))
    End Sub

    <Fact>
    Public Sub ZentarelForgetsThePreviousCallsPointLoads()
        ' The result is discarded; if this call's 10 kip load were kept, the next reaction would
        ' read 35 instead of 25.
        Text(sheet, "AnalyzeBeamZentarel(L,Sup,mat(10*'kip,20*'ft,2,1),0,0,W,Ez,Iz)")
        Define(sheet, "RU", "AnalyzeBeamZentarel(L,Sup,0,0,0,W,Ez,Iz)")
        Near(25, InUnit(sheet, "SupportReaction(RU,20*'ft)", "'kip"))
    End Sub

    <Fact>
    Public Sub ZentarelDistributedLoadsGiveTheExactFixedEndMoments()
        Define(sheet, "RU", "AnalyzeBeamZentarel(L,Sup,0,0,0,W,Ez,Iz)")
        ' 3wL/8 and -wL²/8 for 1 kip/ft over two equal 20 ft spans.
        Near(7.5, InUnit(sheet, "SupportReaction(RU,0*'ft)", "'kip"))
        Near(-50, InUnit(sheet, "SupportMoment(RU,20*'ft)", "'kip*'ft"))
    End Sub

    <Fact>
    Public Sub LUCopiesRebaseZeroBasedArraysToIndexOne()
        Dim target(,) As Double = Nothing, vector() As Double = Nothing, order() As Integer = Nothing
        ralmefenLUDecomposition.Copy2dArray(New Double(,) {{1, 2}, {3, 4}}, target)
        ralmefenLUDecomposition.Copy1dArray(New Double() {5, 6}, vector)
        ralmefenLUDecomposition.Copy1dArrayInt(New Integer() {7, 8}, order)
        ' The 0-based 2x2 source lands at indices 1 to 2, and each 1-D copy gains an unused zero
        ' in element 0.
        Assert.Equal(New Double() {1, 2, 3, 4}, New Double() {target(1, 1), target(1, 2), target(2, 1), target(2, 2)})
        Assert.Equal(New Double() {0, 5, 6}, vector)
        Assert.Equal(New Integer() {0, 7, 8}, order)
    End Sub

    <Fact>
    Public Sub RalmefenSolvesBeamsOfManySupportsByLU()
        ' 55 supports 0.1 ft apart put the solver past 51 unknowns; 1 kip at the middle of the span from
        ' 2.5 to 2.6 ft gives 0.6005 kip at both its supports and -0.1274 kip at the next ones.
        Dim types As String = """Pinned""" & String.Concat(Enumerable.Repeat(",""Roller""", 54))
        ' Positions run 0 to 5.4 ft in 0.1 ft steps, and the beam length matches the last support.
        Dim places As String = String.Join(",", Enumerable.Range(0, 55).Select(Function(i) (i / 10).ToString(Globalization.CultureInfo.InvariantCulture) & "*'ft"))
        Define(sheet, "S55", "mat(" & types & "," & places & ",2,55)")
        Define(sheet, "R55", "AnalyzeBeamRalmefen(5.4*'ft,S55,mat(1*'kip,2.55*'ft,2,1),0,0,0,29000*'ksi,500*'in^4)")
        ' Ranges bracket the four-digit values given in the comment above.
        Assert.InRange(InUnit(sheet, "SupportReaction(R55,2.5*'ft)", "'kip"), 0.599, 0.602)
        Assert.InRange(InUnit(sheet, "SupportReaction(R55,2.4*'ft)", "'kip"), -0.129, -0.126)
    End Sub
End Class
