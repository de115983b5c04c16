''' <summary>
''' Declares a store of workbook locations keyed by MMElements: full addresses as strings, the
''' ranges themselves and named ranges, written through StoreNewLocation, UpdateLocation and
''' UpdateLocations. Item, NamedRange and ContainsLocation take an exactMatch flag for the element
''' lookup.
''' </summary>
Public Interface ISpreadsheetLocations
    ReadOnly Property ExcelFullAddress As NullableDictionary(Of MMElements, String)
    ReadOnly Property AllLocations As IEnumerable(Of SpreadsheetGear.IRange)

#Region "Subroutines"
    Sub UpdateLocations(newBook As SpreadsheetGear.IWorkbook)
    ''' <summary>
    ''' Each stored range is given with the node name, its elements, whether the name is visible, a
    ''' LocationType and a TimeAxis.
    ''' </summary>
    Sub StoreNewLocation(location As SpreadsheetGear.IRange, nodeName As String, elements As MMElements, visibleName As Boolean, LocType As LocationType, axis As TimeAxis)

    Sub UpdateLocation(location As SpreadsheetGear.IRange, elements As MMElements)

#End Region

#Region "Functions"
    Function ContainsLocation(elements As MMElements, exactMatch As Boolean) As Boolean
    Function FirstRow() As Integer
    Function FormulaMatch(formula1 As String, formula2 As String) As Boolean
    Function Item(index As MMElements, exactMatch As Boolean) As SpreadsheetGear.IRange
    Function LastRow() As Integer
    Function Worksheet() As SpreadsheetGear.IWorksheet
    Function VisibleNamedRange(elements As MMElements) As String
    Function NamedRange(index As MMElements, exactMatch As Boolean) As SpreadsheetGear.IName

    Sub ExtendVisibleNamedRanges(noOfPeriods As Integer)
#End Region

End Interface
