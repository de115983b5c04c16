' Base for inserters that turn equation nodes into model variables and place them in a workbook.
' Derived classes supply parsing and insertion, and this base class parses any precedent whose
' name is not yet in ExistingVars.
Imports SpreadsheetGear

Public MustInherit Class SingleFormulaInserter

    Public Property Parser() As IModelParser
    Friend Property Options As ModelMakerOptions
    Friend Property FormatHelper As Formatter
    Friend Property DestinationBook As WorkbookExtended
    Friend Property TitleHandler As TitleAdder
    Friend Property NoOfPeriods As Dictionary(Of TimeAxis, Integer)
    Friend Property ExistingVars As SourceModelVariables
    Friend Property ModelPeriodVariable As ISourceModelVariable

    Public MustOverride Function InsertFormula(ByVal newFormula As ISourceModelVariable, ByVal destRange As IRange, ByVal useNamedRangesIfExist As Boolean, ByVal sheetRepeatElements As List(Of MMElements)) As IRange
    Public MustOverride Function ParseEqnNode(ByVal newFormula As IEquationNode) As ISourceModelVariable

    ''' <summary>
    ''' A Nothing list is ignored; each precedent is checked by name on its own.
    ''' </summary>
    Public Sub AddToExistingVarsIfNeeded(ByVal precedents As List(Of IEquationNode))
        If precedents IsNot Nothing Then
            For Each precedent In precedents
                AddToExistingVarsIfNeeded(precedent)
            Next
        End If
    End Sub
    Public Sub AddToExistingVarsIfNeeded(ByVal precedent As IEquationNode)
        ' The parsed variable is discarded here, so whether it joins ExistingVars is up to
        ' ParseEqnNode; ExistingVars must be set before this is called.
        If Not ExistingVars.ContainsVariableOfName(precedent.Name) Then ParseEqnNode(precedent)
    End Sub
End Class
