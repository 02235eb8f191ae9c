Imports SMath.Math
Imports SMath.Manager

Partial Module ralmefen_ZentarelAddedDeclaration

    'Global UV resolution
    Public Deg_Res As Double = 1.0
    Public NpointsSpan As Integer = 100
    Public NpointsCirc As Integer = 100

    'Moment and Shear sign convention 
    Public Structure SIGN_CONV
        Public UPIsPOSITIVE As Boolean
        Public CounterClockWiseIsPOSITIVE As Boolean
    End Structure


    ''' <summary>
    ''' Zentarel_PerformAnalysis sets both flags to True at the start of every run.
    ''' </summary>
    Public UPIsPOSITIVE As Boolean    'for display purpose
    Public CounterClockWiseIsPOSITIVE As Boolean    'for display purpose


End Module
