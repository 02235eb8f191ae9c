Imports SMath.Manager
Imports SMath.Math

' The analyses keep their state in shared modules, as in the host, which runs one evaluation at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the host's part for the tests: registers the plug-in's functions once, and evaluates worksheet
''' text on a sheet that defines the two-span beam of the design notes.
''' </summary>
Module TestHost
    Private registered As Boolean

    Function NewSheet() As Store
        If Not registered Then
            Dim plugin As New BeamAnalsysisUtilityFunctions()
            plugin.Initialize()
            Computation.RegisterFunctions(plugin, plugin.GetTermsHandled(New SessionProfile()))
            registered = True
        End If
        Dim sheet As New Store()
        Define(sheet, "L", "40*'ft")
        Define(sheet, "Sup", "mat(""Pinned"",""Roller"",""Roller"",0*'ft,20*'ft,40*'ft,2,3)")
        Define(sheet, "P", "mat(10*'kip,10*'ft,2,1)")
        Define(sheet, "W", "mat(1*'kip/'ft,0*'ft,40*'ft,3,1)")
        Define(sheet, "Ez", "mat(29000*'ksi,0*'ft,40*'ft,3,1)")
        Define(sheet, "Iz", "mat(500*'in^4,0*'ft,40*'ft,3,1)")
        Define(sheet, "RZ", "AnalyzeBeamZentarel(L,Sup,P,0,0,W,Ez,Iz)")
        Define(sheet, "RR", "AnalyzeBeamRalmefen(L,Sup,P,0,0,W,29000*'ksi,500*'in^4)")
        Return sheet
    End Function

    Sub Define(sheet As Store, name As String, expression As String)
        sheet.AddDefinition(New Entry(name), New Entry(expression))
    End Sub

    Function Text(sheet As Store, expression As String) As String
        Return Computation.NumericCalculation(New Entry(expression), sheet).obj.ToString()
    End Function

    ''' <summary>Checks a value to 3 decimals, as the plug-in rounds its results.</summary>
    Sub Near(expected As Double, actual As Double)
        Assert.InRange(actual, expected - 0.001, expected + 0.001)
    End Sub

    Function InUnit(sheet As Store, expression As String, unit As String) As Double
        Return Computation.NumericCalculation(New Entry(expression), sheet).obj.ToDouble() /
               Computation.NumericCalculation(New Entry(unit), sheet).obj.ToDouble()
    End Function
End Module
