Partial Module ralmefen_ZentarelAddedDeclaration

#Region "Constants"

#Region "Plot"
    Public Const Linear As Integer = 1
    Public Const MinNpointsSpan As Integer = 100
#End Region

#Region "Data Input Methods"
    ''' <summary>
    ''' MOMENT and POINT reuse the numbers of HINGE and FIXED, so codes are distinct only within one
    ''' group.
    ''' </summary>
    Public Const MOMENT As Integer = 2
    Public Const POINT As Integer = 3
    Public Const Rotation As Integer = 4
    Public Const DISPLACEMENT As Integer = 5

#End Region

#Region "Support Type"
    ''' <summary>
    ''' CountHinge compares against HINGE. NodeData uses PlotSupportModule.SupportType instead of
    ''' these integers.
    ''' </summary>
    Public Const ROLLER As Integer = 10
    Public Const PINNED As Integer = 1
    Public Const HINGE As Integer = 2
    Public Const FIXED As Integer = 3
    Public Const FreeEND As Integer = 4

#End Region

#End Region

#Region "UDT"
    ''' <summary>
    ''' A segment runs from Wa at La to Wb at Lb. Uniform readers set Wb = Wa, and the stiffness
    ''' lists store their property in Wa.
    ''' </summary>
    Public Structure uData
        Dim Wa As Double
        Dim La As Double
        Dim Wb As Double
        Dim Lb As Double
    End Structure
    ''' <summary>
    ''' Wa at position La, for point loads and moments.
    ''' </summary>
    Public Structure mpData
        Dim Wa As Double
        Dim La As Double
    End Structure
    Public Structure NodeData
        Dim NodeType As PlotSupportModule.SupportType
        Dim NodeLocation As Double
    End Structure
#End Region

End Module
