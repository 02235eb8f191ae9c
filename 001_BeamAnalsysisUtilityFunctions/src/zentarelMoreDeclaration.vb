''' <summary>
''' Project-wide constants: an "N/A" text marker, integer mode codes, counts and a small precision
''' value.
''' </summary>
Module zentarelMoreDeclaration
    Public Const NA As String = "N/A"
    Public Const None As Integer = 1
    Public Const mod_Linear As Integer = 2
    Public Const Curve As Integer = 3
    Public Const MaxApps As Integer = 20
    Public Const ModMeshDF As Integer = 10      '--> divided span length per 10 to find Min. N-points
    Public Const Constant_E As Integer = 1
    Public Const Linear_E As Integer = 2
    Public Const Exponential_E As Integer = 3
    Public Const Constant_I As Integer = 1
    Public Const Linear_I As Integer = 2
    Public Const Exponential_I As Integer = 3
    Public Const mod_PREC As Double = 0.001
End Module
