' Registers a family of beam-analysis functions with SMath and evaluates them when a worksheet
' calls one by name. GetTermsHandled declares each function's name, help text and argument kinds.
' ExpressionEvaluation dispatches on the same name plus an argument count, so the two lists must
' change together. Every branch hands the real work to a helper module, then turns the returned
' text or number into SMath terms; when the helper reports invalid data, the branch instead
' returns a single text term carrying its error message. Per the help text, the parse functions
' feed PlotBeam, and the two analysis functions produce the result matrix that the diagram,
' point-query and maximum functions take as their first argument.
Imports SMath.Math
Imports SMath.Manager

''' <summary>
''' A stateless plugin class: it declares no fields, so each evaluation depends only on the term,
''' its arguments and the context SMath passes in.
''' </summary>
Public Class BeamAnalsysisUtilityFunctions
    Implements SMath.Manager.IPluginHandleEvaluation
    Implements SMath.Math.IPluginLowLevelEvaluation


    ''' <summary>
    ''' Left empty because the class holds no state that needs preparing before SMath asks for terms
    ''' or evaluations.
    ''' </summary>
    Public Sub Initialize() Implements SMath.Manager.IPluginHandleEvaluation.Initialize

    End Sub

    ''' <summary>
    ''' Builds the catalogue SMath uses to recognise this plugin's functions. Each TermInfo pairs a
    ''' function name with its help text and one ArgumentInfo per expected argument. The number of
    ''' ArgumentInfo entries must equal the ArgsCount tested for that name in ExpressionEvaluation,
    ''' or the declared function will never reach its branch. PlotBeam is the exception: it declares
    ''' no arguments and its branch accepts any count.
    ''' </summary>
    Public Function GetTermsHandled(ByVal sessionProfile As SessionProfile) As TermInfo() Implements SMath.Manager.IPluginHandleEvaluation.GetTermsHandled

        ' Each of these strings becomes the description of one TermInfo below, and it is the only
        ' place where the meaning and order of each argument is spelled out for worksheet users.
        Dim parseBeamInfo As String = "Parses and returns beam's Matrix Data for Graphics Output.  Where '1:number'= Length of Beam,  '2:number' = Beam Apparent Depth or Thickness"
        Dim plotBeamInfo As String = "Used in conjunction with Smath Studio 2D plot, this command plots Beam and Beam's Supports & Loadings. It takes infinite number of 'PARSED DATA' returned by 'Parse...' commands."
        Dim parseSupportInfo As String = "Parses and returns supports' Matrix Data for Graphics Output.  Where '1:matrix'= Support Data Matrix,  '2:number' = Beam Span,  '3:string' = Support Label Prefix,  '4:number' = Beam Apparent Depth or Thickness,  '5:number' = Support Graphic Scale"
        Dim parseQLoadInfo As String = "Parses and returns Uniform Load Matrix Data for Graphics Output.  Where '1:matrix'= Uniform Load Data Matrix,  '2:string' = Load Label Prefix,  '3:number' = Uniform Load Graphic Scale"
        Dim parseTLoadInfo As String = "Parses and returns Trapezoidal Load Matrix Data for Graphics Output.  Where '1:matrix'= Trapezoidal Load Data Matrix,  '2:string' = Load Label Prefix,  '3:number' = Uniform Load Graphic Scale"
        Dim parseMLoadInfo As String = "Parses and returns Moment Load Matrix Data for Graphics Output.  Where '1:matrix'= Moment Load Data Matrix,  '2:string' = Load Label Prefix,  '3:number' = Moment Load Graphic Scale"
        Dim analyzeZentarelInfo As String = "Peforms FINITE ELEMENT ANALYSIS based on Dr. Colin Zentarel's work and returns the result in Matrix Format.  Where '1:number'= Beam Span,  '2:matrix' = Support Matrix,  '3:matrix' = Concentrated Load Matrix,  '4:matrix' = Moment Load Matrix,  '5:matrix' = Trapezoidal Load Matrix,  '6:matrix' = Uniform Load Matrix,  '7:matrix' = Modulus of Elasticity Matrix,  '8:matrix' = Moment of Inertia Matrix"
        Dim analyzeRalmefenInfo As String = "Peforms FINITE ELEMENT ANALYSIS based on Yakov Polyakov's work and returns the result in Matrix Format.  Where '1:number'= Beam Span,  '2:matrix' = Support Matrix,  '3:matrix' = Concentrated Load Matrix,  '4:matrix' = Moment Load Matrix,  '5:matrix' = Trapezoidal Load Matrix,  '6:matrix' = Uniform Load Matrix,  '7:number' = Modulus of Elasticity,  '8:number' = Moment of Inertia"
        Dim parsePLoadInfo As String = "Parses and returns Concentrated Load Matrix Data for Graphics Output.  Where '1:matrix'= Concentrated Load Data Matrix,  '2:string' = Load Label Prefix,  '3:number' = Concentrated Load Graphic Scale"
        Dim plotShearDiagramInfo As String = "Plots Beam Shear Diagram onto SMath Studio 2D Chart.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim plotMomentDiagramInfo As String = "Plots Beam Moment Diagram onto SMath Studio 2D Chart.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim plotDeflectionDiagramInfo As String = "Plots Beam Deflection Diagram onto SMath Studio 2D Chart.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim getShearInfo As String = "Calculates and returns the Shear at specified location on the beam span.  Where '1:matrix'= FEM Analysis Result Matrix,  '2:number' = Distance taken from the left end of Beam"
        Dim getMomentInfo As String = "Calculates and returns the Bending Moment at specified location on the beam span.  Where '1:matrix'= FEM Analysis Result Matrix,  '2:number' = Distance taken from the left end of Beam"
        Dim getDeflectionInfo As String = "Calculates and returns the Deflection at specified location on the beam span.  Where '1:matrix'= FEM Analysis Result Matrix,  '2:number' = Distance taken from the left end of Beam"
        Dim supportReactInfo As String = "Calculates and returns the Reaction at specified support location.  Where '1:matrix'= FEM Analysis Result Matrix,  '2:number' = Distance taken from the left end of Beam"
        Dim supportMoment As String = "Calculates and returns the Moment at specified support location.  Where '1:matrix'= FEM Analysis Result Matrix,  '2:number' = Distance taken from the left end of Beam"
        Dim maxMomentInfo As String = "Calculates and returns beam's Maximum Bending Moment.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxMomentLocInfo As String = "Calculates and returns the location of beam's Maximum Bending Moment.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxPosMomentInfo As String = "Calculates and returns beam's Maximum Positive Bending Moment.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxPosMomentLocInfo As String = "Calculates and returns the location of beam's Maximum Positive Bending Moment.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxNegMomentInfo As String = "Calculates and returns beam's Maximum Negative Bending Moment.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxNegMomentLocInfo As String = "Calculates and returns the location of beam's Maximum Negative Bending Moment.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxShearInfo As String = "Calculates and returns beam's Maximum Shear.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxPosShearInfo As String = "Calculates and returns beam's Maximum Positive Shear.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxNegShearInfo As String = "Calculates and returns beam's Maximum Negative Shear.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxDeflectInfo As String = "Calculates and returns beam's Maximum Deflection.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxDeflectLocInfo As String = "Calculates and returns the location of beam's Maximum Deflection.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxPosDeflectInfo As String = "Calculates and returns beam's Maximum Positive Deflection.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxPosDeflectLocInfo As String = "Calculates and returns the location of beam's Maximum Positive Deflection.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxNegDeflectInfo As String = "Calculates and returns beam's Maximum Negative Deflection.  Where 'matrix'= FEM Analysis Result Matrix"
        Dim maxNegDeflectLocInfo As String = "Calculates and returns the location of beam's Maximum Negative Deflection.  Where 'matrix'= FEM Analysis Result Matrix"


        Dim getInfoInfo As String = "Marlo's Test Function"
        ' The TermInfo arguments are, in order: the name matched against root.Text, the term type,
        ' the help text, the function section, a flag, and then the argument kinds. ParseBeam
        ' declares two scalars, which is why its branch tests ArgsCount = 2.
        Dim parseBeam As New TermInfo("ParseBeam", TermType.Function, parseBeamInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Scalar), New ArgumentInfo(ArgumentSections.Scalar))
        ' No ArgumentInfo is given, matching the help text's promise of any number of parsed
        ' inputs; its branch in ExpressionEvaluation accordingly has no ArgsCount test.
        Dim plotBeam As New TermInfo("PlotBeam", TermType.Function, plotBeamInfo, FunctionSections.None, True)
        ' Five arguments (matrix, scalar, string, scalar, scalar) in the order the help text lists
        ' them; the evaluation branch forwards args(0) to args(4) in this same order.
        Dim parseSupport As New TermInfo("ParseSupport", TermType.Function, parseSupportInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Scalar), New ArgumentInfo(ArgumentSections.String), New ArgumentInfo(ArgumentSections.Scalar), New ArgumentInfo(ArgumentSections.Scalar))
        ' The uniform, trapezoidal, moment and concentrated load parsers all share one shape (data
        ' matrix, label prefix string, scale scalar), and each branch checks for exactly three
        ' arguments.
        Dim parseQLoad As New TermInfo("ParseQLoad", TermType.Function, parseQLoadInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.String), New ArgumentInfo(ArgumentSections.Scalar))
        Dim parseTLoad As New TermInfo("ParseTLoad", TermType.Function, parseTLoadInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.String), New ArgumentInfo(ArgumentSections.Scalar))
        Dim parseMLoad As New TermInfo("ParseMLoad", TermType.Function, parseMLoadInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.String), New ArgumentInfo(ArgumentSections.Scalar))
        ' Both analysis terms take eight arguments and are dispatched on ArgsCount = 8; only the
        ' kinds of the last two differ between them.
        Dim analyzeZentarel As New TermInfo("AnalyzeBeamZentarel", TermType.Function, analyzeZentarelInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Scalar), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Matrix))
        ' Unlike AnalyzeBeamZentarel, the last two arguments here are scalars, matching the single
        ' modulus and inertia values named in the help text.
        Dim analyzeRalmefen As New TermInfo("AnalyzeBeamRalmefen", TermType.Function, analyzeRalmefenInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Scalar), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Scalar), New ArgumentInfo(ArgumentSections.Scalar))
        Dim parsePLoad As New TermInfo("ParsePLoad", TermType.Function, parsePLoadInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.String), New ArgumentInfo(ArgumentSections.Scalar))
        ' The three diagram terms each take one matrix; their branches differ only in the selector
        ' (2, 3 or 4) passed to PostAnalysisPlots.ParseMatrixData.
        Dim plotShearDiagram As New TermInfo("PlotShearDiagram", TermType.Function, plotShearDiagramInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim plotMomentDiagram As New TermInfo("PlotMomentDiagram", TermType.Function, plotMomentDiagramInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim plotDeflection As New TermInfo("PlotDeflection", TermType.Function, plotDeflectionDiagramInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        ' The point queries take the result matrix plus a distance scalar; the branches for shear,
        ' moment and deflection pass selectors 2, 3 and 4 to QueryFunctions.GetBeamForces.
        Dim getShear As New TermInfo("GetShear", TermType.Function, getShearInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Scalar))
        Dim getBendingMoment As New TermInfo("GetBendingMoment", TermType.Function, getMomentInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Scalar))
        Dim getDeflection As New TermInfo("GetDeflection", TermType.Function, getDeflectionInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Scalar))
        ' The support queries share the matrix-plus-distance shape, but their branches call
        ' QueryFunctions.GetReaction with 0 for the reaction and 1 for the moment.
        Dim getReaction As New TermInfo("SupportReaction", TermType.Function, supportReactInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Scalar))
        Dim getMoment As New TermInfo("SupportMoment", TermType.Function, supportMoment, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix), New ArgumentInfo(ArgumentSections.Scalar))
        ' Each maximum term and its Location twin take the same single matrix and make the same
        ' GetMaximumForces call; they differ only in whether the Y or the X of the returned point
        ' is reported.
        Dim maxMoment As New TermInfo("MaxBendingMoment", TermType.Function, maxMomentInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxMomentLoc As New TermInfo("MaxBendingMomentLocation", TermType.Function, maxMomentLocInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxPosMoment As New TermInfo("MaxPositiveBendingMoment", TermType.Function, maxPosMomentInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxPosMomentLoc As New TermInfo("MaxPositiveBendingMomentLocation", TermType.Function, maxPosMomentLocInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxNegMoment As New TermInfo("MaxNegativeBendingMoment", TermType.Function, maxNegMomentInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxNegMomentLoc As New TermInfo("MaxNegativeBendingMomentLocation", TermType.Function, maxNegMomentLocInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        ' Shear gets maximum, positive and negative variants but, unlike moment and deflection, no
        ' Location variants.
        Dim maxShear As New TermInfo("MaxShear", TermType.Function, maxShearInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxPosShear As New TermInfo("MaxPositiveShear", TermType.Function, maxPosShearInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxNegShear As New TermInfo("MaxNegativeShear", TermType.Function, maxNegShearInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxDeflection As New TermInfo("MaxDeflection", TermType.Function, maxDeflectInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxDeflectionLoc As New TermInfo("MaxDeflectionLocation", TermType.Function, maxDeflectLocInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxPosDeflection As New TermInfo("MaxPositiveDeflection", TermType.Function, maxPosDeflectInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxPosDeflectionLoc As New TermInfo("MaxPositiveDeflectionLocation", TermType.Function, maxPosDeflectLocInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxNegDeflection As New TermInfo("MaxNegativeDeflection", TermType.Function, maxNegDeflectInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        Dim maxNegDeflectionLoc As New TermInfo("MaxNegativeDeflectionLocation", TermType.Function, maxNegDeflectLocInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))
        ' Takes one argument declared as a matrix; its branch evaluates it numerically and returns
        ' the text form of whatever comes out.
        Dim getInfo As New TermInfo("GetInfo", TermType.Function, getInfoInfo, FunctionSections.None, True, New ArgumentInfo(ArgumentSections.Matrix))

        ' The order of this array has no effect on dispatch, which matches by name. All 33
        ' declared terms have a matching branch in ExpressionEvaluation.
        Return New TermInfo() {parseBeam, plotBeam, parseSupport, parseQLoad, parseTLoad, parseMLoad, analyzeZentarel, analyzeRalmefen, parsePLoad, plotShearDiagram, plotMomentDiagram, plotDeflection, getShear, getBendingMoment, getDeflection, getReaction, getMoment, maxMoment, maxMomentLoc, maxPosMoment, maxPosMomentLoc, maxNegMoment, maxNegMomentLoc, maxShear, maxPosShear, maxNegShear, maxDeflection, maxDeflectionLoc, maxPosDeflection, maxPosDeflectionLoc, maxNegDeflection, maxNegDeflectionLoc, getInfo}
    End Function


    ''' <summary>
    ''' Empty for the same reason as Initialize: the class holds nothing to release.
    ''' </summary>
    Public Sub Dispose() Implements SMath.Manager.IPluginHandleEvaluation.Dispose

    End Sub


    ''' <summary>
    ''' Tries each known function name in turn, together with its expected argument count. On a
    ''' match it calls the helper, fills result and returns True. When no branch matches, result is
    ''' never assigned and False is returned, so SMath treats the call as not handled by this
    ''' plugin. All numeric branches share the number format built just below and append a fixed
    ''' unit.
    ''' </summary>
    Public Function ExpressionEvaluation(root As Term, args As Term()(), ByRef context As Store, ByRef result As Term()) As Boolean Implements SMath.Math.IPluginLowLevelEvaluation.ExpressionEvaluation
        ' Only a matching branch sets this flag; it is the method's single return value at the
        ' end.
        Dim handled = False

        ' Operators, variables and other non-function terms are rejected before any name
        ' comparison or format building is done.
        If root.Type <> TermType.Function Then Return False

        'for decimals
        Dim decimalStd As String = GlobalProfile.DecimalSymbolStandard.ToString()
        'Constructing a correct string for decimal separator
        'for decimal separator for this solution.
        Dim strCurrent As String = "0" & decimalStd & CString(15, "0")

        ' The branch matches only with exactly three arguments; a ParsePLoad call with another
        ' count falls through every test and returns False.
        If root.Text = "ParsePLoad" AndAlso root.ArgsCount = 3 Then
            ' The helper receives the raw argument terms and the evaluation context, and reports
            ' ValidData, Result and ErrMsg in one result object, so each parse branch needs no
            ' validation of its own.
            Dim parsePLoad As PlotPloadModule.PlotPLoadResult = PlotPloadModule.PlotPLoad(args(0), args(1), args(2), context)

            Dim results As New List(Of Term)

            If (parsePLoad.ValidData) Then
                ' Result is text that TermsConverter.ToTerms parses into a term sequence. AddRange
                ' is used because one expression such as a matrix yields several terms.
                results.AddRange(TermsConverter.ToTerms(parsePLoad.Result))

            Else
                ' On invalid data the error message is passed through SMathString and wrapped as
                ' one Text term, so the worksheet shows the message instead of failing the
                ' evaluation.
                results.Add(New Term(SMathString(parsePLoad.ErrMsg), TermType.Text, 0))
            End If

            ' The list is copied to the ByRef result array that SMath reads once True is returned.
            result = results.ToArray
            handled = True

            'for MLoad
        ElseIf root.Text = "ParseMLoad" AndAlso root.ArgsCount = 3 Then
            ' Follows the ParsePLoad pattern exactly; only the helper module and its result type
            ' change.
            Dim parseMLoad As PlotMLoadModule.PlotMLoadResult = PlotMLoadModule.PlotMLoad(args(0), args(1), args(2), context)

            Dim results As New List(Of Term)

            If (parseMLoad.ValidData) Then
                results.AddRange(TermsConverter.ToTerms(parseMLoad.Result))

            Else
                results.Add(New Term(SMathString(parseMLoad.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'for QLoad
        ElseIf root.Text = "ParseQLoad" AndAlso root.ArgsCount = 3 Then
            ' The same three-argument pattern, delegated to the uniform-load helper.
            Dim parseQLoad As PlotQLoadModule.PlotQLoadResult = PlotQLoadModule.PlotQLoad(args(0), args(1), args(2), context)


            Dim results As New List(Of Term)

            If (parseQLoad.ValidData) Then
                results.AddRange(TermsConverter.ToTerms(parseQLoad.Result))

            Else
                results.Add(New Term(SMathString(parseQLoad.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'for TLoad
        ElseIf root.Text = "ParseTLoad" AndAlso root.ArgsCount = 3 Then
            ' The same three-argument pattern, delegated to the trapezoidal-load helper.
            Dim parseTLoad As PlotTLoadModule.PlotTLoadResult = PlotTLoadModule.PlotTLoad(args(0), args(1), args(2), context)

            Dim results As New List(Of Term)

            If (parseTLoad.ValidData) Then
                results.AddRange(TermsConverter.ToTerms(parseTLoad.Result))

            Else
                results.Add(New Term(SMathString(parseTLoad.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

        ElseIf root.Text = "ParseSupport" AndAlso root.ArgsCount = 5 Then

            ' All five arguments are forwarded in declared order: data matrix, span, label prefix,
            ' depth and graphic scale, followed by the context.
            Dim parseSupport As PlotSupportModule.PlotSupportResult = PlotSupportModule.PlotSupport(args(0), args(1), args(2), args(3), args(4), context)

            Dim results As New List(Of Term)

            If (parseSupport.ValidData) Then
                results.AddRange(TermsConverter.ToTerms(parseSupport.Result))

            Else
                results.Add(New Term(SMathString(parseSupport.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

        ElseIf root.Text = "ParseBeam" AndAlso root.ArgsCount = 2 Then


            ' Length and depth are passed straight through; the helper decides validity and
            ' supplies any error text.
            Dim parseBeam As PlotBeamModule.PlotBeamResult = PlotBeamModule.PlotBeam(args(0), args(1), context)

            Dim results As New List(Of Term)

            If (parseBeam.ValidData) Then
                results.AddRange(TermsConverter.ToTerms(parseBeam.Result))

            Else
                results.Add(New Term(SMathString(parseBeam.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

        ElseIf root.Text = "PlotBeam" Then

            ' Receives root and the full args array instead of indexed arguments, so however many
            ' parsed outputs the user supplies all reach CombineMatrix. With no ArgsCount test,
            ' any argument count reaches this branch.
            Dim plotBeam As String = CombineMatrixModule.CombineMatrix(root, args, context)

            Dim results As New List(Of Term)

            ' The helper returns a plain string instead of a result object, so a non-empty string
            ' is the only signal that it can be parsed into terms.
            If plotBeam <> "" Then
                results.AddRange(TermsConverter.ToTerms(plotBeam))

            Else
                ' An empty return is not parsed; it is wrapped as a text term in the same way the
                ' error messages are.
                results.Add(New Term(SMathString(plotBeam), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'For Shear Diagram
        ElseIf root.Text = "PlotShearDiagram" AndAlso root.ArgsCount = 1 Then

            ' Selector 2 picks shear. The same number means shear in the GetBeamForces and
            ' GetMaximumForces calls further down, so the three numbering schemes must stay
            ' aligned.
            Dim plotBeam As String = PostAnalysisPlots.ParseMatrixData(args(0), 2, context)

            Dim results As New List(Of Term)

            If plotBeam <> "" Then
                results.AddRange(TermsConverter.ToTerms(plotBeam))

            Else
                results.Add(New Term(SMathString(plotBeam), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'for Moment Diagram
        ElseIf root.Text = "PlotMomentDiagram" AndAlso root.ArgsCount = 1 Then

            ' Selector 3 picks moment, consistent with the moment query and maximum branches.
            Dim plotBeam As String = PostAnalysisPlots.ParseMatrixData(args(0), 3, context)

            Dim results As New List(Of Term)

            If plotBeam <> "" Then
                results.AddRange(TermsConverter.ToTerms(plotBeam))

            Else
                results.Add(New Term(SMathString(plotBeam), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'for Deflection Diagram
        ElseIf root.Text = "PlotDeflection" AndAlso root.ArgsCount = 1 Then

            ' Selector 4 picks deflection, consistent with the deflection query and maximum
            ' branches.
            Dim plotBeam As String = PostAnalysisPlots.ParseMatrixData(args(0), 4, context)

            Dim results As New List(Of Term)

            If plotBeam <> "" Then
                results.AddRange(TermsConverter.ToTerms(plotBeam))

            Else
                results.Add(New Term(SMathString(plotBeam), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

        ElseIf root.Text = "GetShear" AndAlso root.ArgsCount = 2 Then

            ' Passes the result matrix, the distance from the left end and selector 2; the
            ' returned StressQueryResult carries Value, ValidData and ErrMsg.
            Dim gotShear As QueryFunctions.StressQueryResult = QueryFunctions.GetBeamForces(args(0), args(1), 2, context)

            Dim results As New List(Of Term)


            ' The value is formatted with the pattern made of "0", SMath's decimal symbol and
            ' CString(15, "0"). InvariantCulture keeps the machine's regional settings out of the
            ' result. Formatting happens before the validity check, so on invalid data the
            ' formatted text is built and then discarded.
            Dim beamShear As String = gotShear.Value.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotShear.ValidData Then
                ' The number becomes SMath expression text multiplied by a unit. If formatting
                ' yields f, the parsed text is f*'kip. The unit is fixed here and is never taken
                ' from the units of the inputs.
                results.AddRange(TermsConverter.ToTerms((beamShear & "*'kip")))

            Else
                ' A failed query produces one text term holding the helper's message instead of a
                ' quantity.
                results.Add(New Term(SMathString(gotShear.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True
            'MaxShear
        ElseIf root.Text = "MaxShear" AndAlso root.ArgsCount = 1 Then

            ' Mode 0 asks for the overall maximum; the positive and negative variants below pass 1
            ' and 2. The returned PointData holds the location in X and the value in Y.
            Dim gotShear As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 2, context, 0)

            Dim results As New List(Of Term)


            ' Only Y, the force value, is used here; the Location variants format X instead.
            Dim beamShear As String = gotShear.Y.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            ' PointData reports validity through IsDataValid, unlike the ValidData flag on
            ' StressQueryResult, so the two result types cannot be handled by shared code without
            ' adjustment.
            If gotShear.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((beamShear & "*'kip")))

            Else
                results.Add(New Term(SMathString(gotShear.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxPositiveShear
        ElseIf root.Text = "MaxPositiveShear" AndAlso root.ArgsCount = 1 Then

            ' Mode 1 is the positive extreme, following the mode pairing used across all the
            ' maximum terms.
            Dim gotShear As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 2, context, 1)

            Dim results As New List(Of Term)


            Dim beamShear As String = gotShear.Y.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotShear.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((beamShear & "*'kip")))

            Else
                results.Add(New Term(SMathString(gotShear.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxNegativeShear
        ElseIf root.Text = "MaxNegativeShear" AndAlso root.ArgsCount = 1 Then

            ' Mode 2 is the negative extreme.
            Dim gotShear As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 2, context, 2)

            Dim results As New List(Of Term)


            Dim beamShear As String = gotShear.Y.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotShear.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((beamShear & "*'kip")))

            Else
                results.Add(New Term(SMathString(gotShear.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

        ElseIf root.Text = "GetBendingMoment" AndAlso root.ArgsCount = 2 Then

            ' Selector 3 asks GetBeamForces for bending moment at the given distance.
            Dim gotMoment As QueryFunctions.StressQueryResult = QueryFunctions.GetBeamForces(args(0), args(1), 3, context)

            Dim results As New List(Of Term)


            Dim beamMoment As String = gotMoment.Value.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotMoment.ValidData Then
                ' Moments carry the compound unit kip*ft, written as two apostrophe-marked units
                ' joined by a multiplication.
                results.AddRange(TermsConverter.ToTerms((beamMoment & "*'kip*'ft")))

            Else
                results.Add(New Term(SMathString(gotMoment.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxBendingMoment
        ElseIf root.Text = "MaxBendingMoment" AndAlso root.ArgsCount = 1 Then

            ' The same call as MaxBendingMomentLocation makes; the two terms compute the same
            ' maximum independently and report different coordinates of it.
            Dim gotMoment As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 3, context, 0)

            Dim results As New List(Of Term)


            Dim beamMoment As String = gotMoment.Y.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotMoment.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((beamMoment & "*'kip*'ft")))

            Else
                results.Add(New Term(SMathString(gotMoment.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxBendingMomentLocation
        ElseIf root.Text = "MaxBendingMomentLocation" AndAlso root.ArgsCount = 1 Then

            ' Repeats the MaxBendingMoment query in full, because nothing is cached between
            ' evaluations.
            Dim gotMoment As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 3, context, 0)

            Dim results As New List(Of Term)


            ' X is the position along the span, reported in feet.
            Dim loc As String = gotMoment.X.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotMoment.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((loc & "*'ft")))

            Else
                results.Add(New Term(SMathString(gotMoment.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxPositiveBendingMoment
        ElseIf root.Text = "MaxPositiveBendingMoment" AndAlso root.ArgsCount = 1 Then

            ' Positive-moment extreme via mode 1; its Location twin below makes the identical
            ' call.
            Dim gotMoment As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 3, context, 1)

            Dim results As New List(Of Term)


            Dim beamMoment As String = gotMoment.Y.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotMoment.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((beamMoment & "*'kip*'ft")))

            Else
                results.Add(New Term(SMathString(gotMoment.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxPositiveBendingMomentLocation
        ElseIf root.Text = "MaxPositiveBendingMomentLocation" AndAlso root.ArgsCount = 1 Then

            ' Identical to the MaxPositiveBendingMoment call, but X is reported.
            Dim gotMoment As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 3, context, 1)

            Dim results As New List(Of Term)


            Dim loc As String = gotMoment.X.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotMoment.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((loc & "*'ft")))

            Else
                results.Add(New Term(SMathString(gotMoment.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxNegativeBendingMoment
        ElseIf root.Text = "MaxNegativeBendingMoment" AndAlso root.ArgsCount = 1 Then

            ' Negative-moment extreme via mode 2.
            Dim gotMoment As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 3, context, 2)

            Dim results As New List(Of Term)


            Dim beamMoment As String = gotMoment.Y.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotMoment.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((beamMoment & "*'kip*'ft")))

            Else
                results.Add(New Term(SMathString(gotMoment.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxNegativeBendingMomentLocation
        ElseIf root.Text = "MaxNegativeBendingMomentLocation" AndAlso root.ArgsCount = 1 Then

            ' Identical to the MaxNegativeBendingMoment call, but X is reported.
            Dim gotMoment As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 3, context, 2)

            Dim results As New List(Of Term)


            Dim loc As String = gotMoment.X.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotMoment.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((loc & "*'ft")))

            Else
                results.Add(New Term(SMathString(gotMoment.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

        ElseIf root.Text = "GetDeflection" AndAlso root.ArgsCount = 2 Then

            ' Selector 4 asks GetBeamForces for deflection at the given distance.
            Dim gotDef As QueryFunctions.StressQueryResult = QueryFunctions.GetBeamForces(args(0), args(1), 4, context)

            Dim results As New List(Of Term)


            ' Deflection values, unlike shear and moment, are divided by 100000 before formatting;
            ' a Value of 250000 becomes 2.5, which is then given the in unit.
            Dim beamDef As String = (gotDef.Value / 100000).ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotDef.ValidData Then
                results.AddRange(TermsConverter.ToTerms((beamDef & "*'in")))

            Else
                results.Add(New Term(SMathString(gotDef.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxDeflection
        ElseIf root.Text = "MaxDeflection" AndAlso root.ArgsCount = 1 Then

            ' Overall deflection extreme via mode 0; Y is scaled by the same 100000 divisor as
            ' GetDeflection.
            Dim gotDef As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 4, context, 0)

            Dim results As New List(Of Term)


            Dim beamDef As String = (gotDef.Y / 100000).ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotDef.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((beamDef & "*'in")))

            Else
                results.Add(New Term(SMathString(gotDef.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxDeflectionLocation
        ElseIf root.Text = "MaxDeflectionLocation" AndAlso root.ArgsCount = 1 Then

            ' The location is not scaled; only the deflection magnitude gets the 100000 divisor,
            ' so X stays in feet.
            Dim gotDef As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 4, context, 0)

            Dim results As New List(Of Term)


            Dim loc As String = gotDef.X.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotDef.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((loc & "*'ft")))

            Else
                results.Add(New Term(SMathString(gotDef.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxPositiveDeflection
        ElseIf root.Text = "MaxPositiveDeflection" AndAlso root.ArgsCount = 1 Then

            ' Positive deflection extreme via mode 1, scaled and given the in unit like the other
            ' deflection values.
            Dim gotDef As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 4, context, 1)

            Dim results As New List(Of Term)


            Dim beamDef As String = (gotDef.Y / 100000).ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotDef.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((beamDef & "*'in")))

            Else
                results.Add(New Term(SMathString(gotDef.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxPositiveDeflectionLocation
        ElseIf root.Text = "MaxPositiveDeflectionLocation" AndAlso root.ArgsCount = 1 Then

            ' Same query as MaxPositiveDeflection, reporting the unscaled X.
            Dim gotDef As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 4, context, 1)

            Dim results As New List(Of Term)


            Dim loc As String = gotDef.X.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotDef.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((loc & "*'ft")))

            Else
                results.Add(New Term(SMathString(gotDef.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxNegativeDeflection
        ElseIf root.Text = "MaxNegativeDeflection" AndAlso root.ArgsCount = 1 Then

            ' Negative deflection extreme via mode 2.
            Dim gotDef As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 4, context, 2)

            Dim results As New List(Of Term)


            Dim beamDef As String = (gotDef.Y / 100000).ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotDef.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((beamDef & "*'in")))

            Else
                results.Add(New Term(SMathString(gotDef.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

            'MaxNegativeDeflectionLocation
        ElseIf root.Text = "MaxNegativeDeflectionLocation" AndAlso root.ArgsCount = 1 Then

            ' Same query as MaxNegativeDeflection, reporting the unscaled X.
            Dim gotDef As QueryFunctions.PointData = QueryFunctions.GetMaximumForces(args(0), 4, context, 2)

            Dim results As New List(Of Term)


            Dim loc As String = gotDef.X.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotDef.IsDataValid Then
                results.AddRange(TermsConverter.ToTerms((loc & "*'ft")))

            Else
                results.Add(New Term(SMathString(gotDef.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

        ElseIf root.Text = "SupportReaction" AndAlso root.ArgsCount = 2 Then

            ' GetReaction takes the result matrix, the support's distance from the left end and
            ' selector 0 for the vertical reaction.
            Dim gotReaction As QueryFunctions.StressQueryResult = QueryFunctions.GetReaction(args(0), args(1), 0, context)

            Dim results As New List(Of Term)


            Dim beamReact As String = gotReaction.Value.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotReaction.ValidData Then
                results.AddRange(TermsConverter.ToTerms((beamReact & "*'kip")))

            Else
                results.Add(New Term(SMathString(gotReaction.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True


        ElseIf root.Text = "SupportMoment" AndAlso root.ArgsCount = 2 Then

            ' Selector 1 asks GetReaction for the support moment instead of the reaction.
            Dim gotMoment As QueryFunctions.StressQueryResult = QueryFunctions.GetReaction(args(0), args(1), 1, context)

            Dim results As New List(Of Term)


            Dim momentR As String = gotMoment.Value.ToString(strCurrent, System.Globalization.CultureInfo.InvariantCulture)

            If gotMoment.ValidData Then
                ' Support moments use kip*ft, the same unit as bending moments.
                results.AddRange(TermsConverter.ToTerms((momentR & "*'kip*'ft")))

            Else
                results.Add(New Term(SMathString(gotMoment.ErrMsg), TermType.Text, 0))
            End If

            result = results.ToArray
            handled = True

        ElseIf root.Text = "AnalyzeBeamZentarel" AndAlso root.ArgsCount = 8 Then


            ' The analysis output is converted to terms with no validity check, so whatever text
            ' the analysis returns becomes the result. Both analysis functions take eight
            ' arguments in the same order. Here the last two are matrices, while for
            ' AnalyzeBeamRalmefen they are scalars, as declared in GetTermsHandled.
            Dim zentarelResult As String = ZentarelDataProcessing.Zentarel_PerformAnalysis(context, args(0), args(1), args(2), args(3), args(4), args(5), args(6), args(7))

            Dim results As New List(Of Term)

            results.AddRange(TermsConverter.ToTerms(zentarelResult))

            result = results.ToArray
            handled = True

        ElseIf root.Text = "AnalyzeBeamRalmefen" AndAlso root.ArgsCount = 8 Then


            ' As with the Zentarel branch, the returned text is converted directly with no validity
            ' check. The last two arguments arrive as scalars rather than matrices.
            Dim ralmefenResult As String = ralmefenDataProcessing.Ralmefen_PerformAnalysis(context, args(0), args(1), args(2), args(3), args(4), args(5), args(6), args(7))

            Dim results As New List(Of Term)

            results.AddRange(TermsConverter.ToTerms(ralmefenResult))

            result = results.ToArray
            handled = True


        ElseIf root.Text = "GetInfo" AndAlso root.ArgsCount = 1 Then


            ' The argument is evaluated numerically in the current context. The object's ToString
            ' text, after SMathString, becomes the result, so the worksheet shows the raw text
            ' form of the evaluated value instead of a parsed expression.
            Dim info As String = SMathString(Computation.NumericCalculation(Entry.Create(args(0)), context).obj.ToString)


            Dim results As New List(Of Term)

            ' The text is wrapped as a Text term and not parsed, so GetInfo never fails on text
            ' that ToTerms could not read.
            results.Add(New Term(info, TermType.Text, 0))

            result = results.ToArray
            handled = True

        End If

        ' False here means none of the name and argument-count pairs matched, leaving result
        ' unassigned.
        Return handled

    End Function

End Class
