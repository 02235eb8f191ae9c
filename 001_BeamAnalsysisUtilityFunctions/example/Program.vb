Imports SMath.Manager
Imports SMath.Math

''' <summary>
''' Does the host's part for the beam plug-in: registers its functions, then reads a worksheet text
''' file line by line. "name := expression" defines a variable, "expression =" prints the value in SI
''' units, and "expression = 'unit" prints it in that unit.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim plugin As New BeamAnalsysisUtilityFunctions.BeamAnalsysisUtilityFunctions()
        plugin.Initialize()
        Computation.RegisterFunctions(plugin, plugin.GetTermsHandled(New SessionProfile()))
        Dim store As New Store()
        Dim failed As Integer = 0
        For Each line As String In IO.File.ReadAllLines(args(0))
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Try
                Dim at As Integer = line.IndexOf(":=")
                If at > 0 Then
                    store.AddDefinition(New Entry(line.Substring(0, at)), New Entry(line.Substring(at + 2)))
                    Continue For
                End If
                at = line.LastIndexOf("=")
                Dim value = Computation.NumericCalculation(New Entry(line.Substring(0, at)), store).obj
                Dim unit As String = line.Substring(at + 1).Trim()
                If unit = "" Then
                    Console.WriteLine(line & " " & value.ToString())
                Else
                    Dim inUnit As Double = value.ToDouble() / Computation.NumericCalculation(New Entry(unit), store).obj.ToDouble()
                    Console.WriteLine(line.Substring(0, at + 1) & " " & inUnit.ToString("R", Globalization.CultureInfo.InvariantCulture) & " " & unit)
                End If
            Catch ex As Exception
                Console.WriteLine(line & "  error: " & ex.Message)
                failed += 1
            End Try
        Next
        Return If(failed = 0, 0, 1)
    End Function
End Module
