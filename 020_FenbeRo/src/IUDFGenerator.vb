''' <summary>
''' Declares UDF generation: an OBX formula, code equivalent to a list of equation nodes, and
''' read-only flags about the target and the loop.
''' </summary>
Public Interface IUDFGenerator

#Region "Functions"

    Function OBXFormulaUsingUDF() As String
    Function CodeEquivalent(ByVal CalculationLook As IList(Of IEquationNode)) As String

    ReadOnly Property TargetWasConstant() As Boolean
    ReadOnly Property LoopHasNoDependents() As Boolean
    ReadOnly Property UserWantsToBreakLoopWithNoDependents() As Boolean
#End Region


End Interface
