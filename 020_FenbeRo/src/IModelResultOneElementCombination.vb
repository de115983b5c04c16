''' <summary>
''' Results arrive as needed for the specified element combination
''' The combination can be retrieved with "elemComb"
''' </summary>
Public Interface IModelResultOneElementCombination

    'If this is a constant, returns the constant value.
    ReadOnly Property ConstantValue() As Double
    ''' <summary>
    ''' Per-period values. When IsConstant is True, read ConstantValue instead.
    ''' </summary>
    ReadOnly Property TimeValue() As Double()

    'Tests whether this element combination is constant.
    ReadOnly Property IsConstant() As Boolean

    ''' <summary>
    ''' Exports results specific to this element combination to excel.
    ''' </summary>
    ''' <param name="startCell">Where to export results.  Headers are exported starting here.
    ''' values are exported starting one row below this.</param>
    ''' <param name="leftHandColumns">Columns to the left of time columns, matching the column headers.</param>
    Function ExportToPowerBITable(ByVal startCell As SpreadsheetGear.IRange, ByVal leftHandColumns As List(Of String)) As SpreadsheetGear.IRange

End Interface
