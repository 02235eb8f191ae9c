''' <summary>
''' Holds the program-wide state of the beam analysis: the load, span and pier arrays, the stiffness
''' matrix and result vectors, the plotted output lists, the analysis option and numeric tolerances.
''' CleanUpPublicDeclarations releases the model and matrix data between runs.
''' </summary>
Module ralmefenPublicDeclarations

    Public SpanLoadsD As New List(Of clsSpanLoad_D)()

    Public Loads As clsLoad()
    Public Spans As clsSpan()
    Public Piers As clsPier()

    Public StiffnessMatrix(,) As Double
    Public ReactionVector() As Double
    Public JointDisplVector() As Double

    Public isSway As Boolean

    Public Const SMALL_LENGTH As Double = 0.000001
    Public Const SMALL_VALUE As Double = 0.000000001
    Public Const LARGE_VALUE As Integer = 1000000000
    Public Const MAX_NSPANS As Integer = 100
    ''' <summary>
    ''' These are the values AnalysisOption takes; SETTLEMENTS also backs
    ''' AnalysisOptions.Foundation.
    ''' </summary>
    Public Const STATICANALYSIS As Integer = 1
    Public Const INFLUENCELINE As Integer = 2
    Public Const SETTLEMENTS As Integer = 3
    'how many decimal places to use when creating Arr_X array
    Public Const LENGTH_PRECISION As Integer = 6

    Public XList As Double()
    Public MList As Double()
    Public VList As Double()
    Public DisplList As Double()
    Public RotList As Double()
    Public R As Double()
    Public AnalysisOption As Integer
    ''' <summary>
    ''' Beam is 0, the value of the never-assigned AnalysisOption; Foundation is the settlement run.
    ''' </summary>
    Public Enum AnalysisOptions
        Beam = 0
        Foundation = SETTLEMENTS
    End Enum

    Public DOF As Integer
    Public Indx() As Integer

    Sub CleanUpPublicDeclarations()

        Loads = Nothing
        Spans = Nothing
        Piers = Nothing

        StiffnessMatrix = Nothing
        ReactionVector = Nothing
        JointDisplVector = Nothing
        Indx = Nothing
        ' SpanLoadsD is set to Nothing rather than emptied, so it must get a new list before any
        ' Add. XList and the other result lists keep their values, and so does DOF.
        SpanLoadsD = Nothing

    End Sub


End Module
