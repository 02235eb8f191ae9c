Imports SMath.Math
Imports SMath.Manager

Module ralmefen_ZentarelAddedDeclaration

    Public Structure uData
        Public Wa, Wb, La, Lb As Double
    End Structure

    ''' <summary>
    ''' Wa at position La, for point loads and moments.
    ''' </summary>
    Public Structure mpData
        Public Wa, La As Double
    End Structure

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
