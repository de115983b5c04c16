''' <summary>
''' Results are held for each variable
''' Dictionary of variable name, results of one variable
''' For a single account compressed into annual time steps, the following structure is created
'''    Results(TimeStep.Annual).Variables(VariableName).Scenario(Scenario).Element(Element Name)
''' </summary>
''' <remarks></remarks>
Public Interface IResultsOfOneModel
    Inherits IDictionary(Of String, IModelResultsOneVariable)

    ''' <summary>
    ''' The scenario name is passed in because this dictionary is keyed only by variable name.
    ''' Writing starts at startCell.
    ''' </summary>
    Function ExportToPowerBITable(startCell As SpreadsheetGear.IRange, scenarioName As String) As SpreadsheetGear.IRange

End Interface
