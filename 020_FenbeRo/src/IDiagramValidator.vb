Imports System.Collections.Generic

Public Interface IDiagramValidator
    Function EquationConsistentWithDiagram(ByVal node As IEquationNode) As Boolean
    Function EquationConsistentWithDiagram(ByVal node As IEquationNode, ByVal eqnText As String) As Boolean

    ''' <summary>
    ''' Every option after options is a positional Boolean, so swapping two still compiles; named
    ''' arguments make calls safer.
    ''' </summary>
    Function ValidateDiagram(Diagram As IProject, ByVal diagramHandler As Object, options As ModelMakerOptions, ByVal ignoreLongTLGNames As Boolean, ByVal warnAboutUnused As Boolean, ByVal fixBlank As Boolean, ByVal moveFlagsToTime As Boolean, ByVal allowIgnoreCircularReference As Boolean, ByVal autoAddMissingStandardTimeNodes As Boolean, ByVal autoBreakCircularity As Boolean) As List(Of IProblem)
    ''' <summary>
    ''' This shorter overload has no warnAboutUnused, moveFlagsToTime or
    ''' allowIgnoreCircularReference arguments.
    ''' </summary>
    Function ValidateDiagram(Diagram As IProject, ByVal diagramHandler As Object, options As ModelMakerOptions, ByVal ignoreLongTLGNames As Boolean, ByVal fixBlank As Boolean, ByVal autoAddMissingStandardTimeNodes As Boolean, ByVal autoBreakCircularity As Boolean) As List(Of IProblem)

    ''' <summary>
    ''' Checks to see if the current equation is consistent with the arrows on the diagram.
    ''' Used when validating, before saving model and before running a calculation. If a user has changed an equation, the arrows are updated on saving.
    ''' </summary>
    ''' <param name="tNode"></param>
    ''' <param name="eqn">Text of equation for node (default - uses Equn property in node</param>
    ''' <param name="showAlert">True if any discrepency should be displayed to the user.</param>
    ''' <param name="addSpacesInFormula">True if the program is allowed to add spaces around variable names in the Formula.</param>
    ''' <param name="autoAddNewPrecedents">True if any new links that are added should be created automatically. False if the user should be asked.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ValidateNode(ByVal tNode As IEquationNode, ByVal eqn As String, ByVal showAlert As Boolean, ByVal addSpacesInFormula As Boolean, ByVal autoAddNewPrecedents As Boolean) As Boolean


    ''' <summary>
    ''' diag is typed Object, so the compiler does not check what is passed.
    ''' </summary>
    Function ValidateEquationAndConvertToInternal(ByVal eqnText As String, ByVal diag As Object, ByVal addSpaces As Boolean) As String

    Function ValidateUnitsNew(ByVal newUnitText As String, ByVal tNode As IEquationNode) As IUnit


End Interface
