''' <summary>
''' Results that can be retrieved by element combination for a given model variable.
''' Returned from RetrieveResults method in IRetrieveResultsHelper interface.
''' </summary>
Public Interface IModelResultsOneVariable
    Inherits IDictionary(Of MMElements, IModelResultOneElementCombination)


    'If the results are constant across all element combinations.
    'Constant results are either expressed as a constant number, or as a set of
    'single constant numbers with element combinations.
    ReadOnly Property IsConstant() As Boolean

    ''' <summary>
    ''' Exports results to excel. Exports all element combinations all at once with the time values in the first column
    ''' and subsequent columns containing the element combination values.
    ''' </summary>
    ''' <param name="startCell">Where to export results.  Headers are exported starting here.
    ''' values are exported starting one row below this.</param>
    ''' <param name="leftHandColumns">Columns to the left of time columns, matching the column headers.</param>
    Function ExportToPowerBITable(ByVal startCell As SpreadsheetGear.IRange, ByVal leftHandColumns As List(Of String)) As SpreadsheetGear.IRange

End Interface
