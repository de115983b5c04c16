Imports SpreadsheetGear

''' <summary>
''' Represents an address for a model variable.
''' </summary>
''' All of these are stored against a variable, and against a subscript (or not it could be an empty string for non-subscripted variables).
''' 
Friend Class SpreadsheetLocations
    Implements ISpreadsheetLocations
    ''' <summary>
    ''' Holds the address of the variables.
    ''' </summary>
    Private _storedLocations As Dictionary(Of String, SpreadsheetLocation) ' The string literal is a string comprising the node name and all the elemental strings separated by dots.
    ''' <summary>
    ''' Its dimensions decide how element lists are turned into keys of _storedLocations.
    ''' </summary>
    Private _baseFunction As ISourceModelVariable
    ''' <summary>
    ''' This is for inspection purposes
    ''' </summary>
    Private _worksheet As IWorksheet
    ''' <summary>
    ''' Should be fixed once calc is complete. This speeds Excel
    ''' up concerning sheet structure and formatting.
    ''' </summary>
    Private _firstRow As Integer = Integer.MaxValue
    ''' <summary>
    ''' Should be fixed once calc is complete. This speeds Excel
    ''' up concerning sheet structure and formatting.
    ''' </summary>
    Private _lastRow As Integer = 0


    ''' <summary>
    ''' Keyed by element list. A Nothing key holds an unsubscripted variable. The value is
    ''' "'Sheet'!address" as captured when stored, and it is refreshed only through
    ''' UpdateLocation.
    ''' </summary>
    Private _excelFullAddress As New NullableDictionary(Of MMElements, String)

    ''' <summary>
    ''' property <c>VisibleNamedRange</c> Returns the name of an Excel VisibleNamedRange pointing at the cell where this
    ''' elements is stored, if it exists. If it doesn't exist, it returns an empty string.
    ''' </summary>
    Public Function VisibleNamedRange(elements As MMElements) As String Implements ISpreadsheetLocations.VisibleNamedRange
        ' The key needs every dimension here. Both an unknown location and a hidden name give
        ' "".
        Dim aText As String = TextualiseElementList(elements, baseDimensions, True)
        If _storedLocations.ContainsKey(aText) Then
            Dim isVisible As IName = _storedLocations(aText).NamedRange
            If isVisible.Visible Then
                Return isVisible.Name
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    Public Sub UpdateLocations(newBook As IWorkbook) Implements ISpreadsheetLocations.UpdateLocations
        ' Each location looks up its own name in newBook, so every stored name must exist
        ' there.
        For Each aSpreadSheetLocation As SpreadsheetLocation In _storedLocations.Values
            aSpreadSheetLocation.UpdateLocation(newBook)
        Next

    End Sub

    ''' <summary>
    ''' property <c>AllLocations</c> Returns a read-only collection of the locations stored.
    ''' </summary>
    Public ReadOnly Property AllLocations As IEnumerable(Of IRange) Implements ISpreadsheetLocations.AllLocations
        Get
            ' A new list is built on each call, so changing it does not affect the stored
            ' locations.
            Dim aColl As New List(Of IRange)
            For Each kvp As KeyValuePair(Of String, SpreadsheetLocation) In _storedLocations
                aColl.Add(kvp.Value.Range)
            Next
            Return aColl
        End Get
    End Property


    ''' <summary>
    ''' property <c>FormulaConsistentAcrossRange</c>
    ''' </summary>
    ''' <param name="subscripts">The subscripts of the array required. If a full set of subscripts
    ''' for the variable is passed, the it returns the range for that cell. If the subscripts 
    ''' represent a single variable out of several dimensions, it returns the range along
    ''' ALL dimensions apart from the ones that are specified whilst fixing those
    ''' that are specified by only one index.</param>
    ''' <returns>True if all the formulae in the requested range are the same. The formulae are compared
    ''' in Excel R1C1 notation. If the variable is unsubscripted, then subscripts should be passed as nothing
    ''' </returns>
    ''' <remarks>Defaults to False if the variable hasn't been located yet.</remarks>
    Public ReadOnly Property FormulaConsistentAcrossRange(subscripts As MMElements) As Boolean
        Get
            ' Convert to a range address
            Dim aRange As IRange = Item(subscripts, True)

            ' exactMatch is True, so subscripts that do not cover every dimension find no
            ' range and give False.
            If aRange Is Nothing Then Return False

            Return consistentAcrossRange(aRange)
        End Get
    End Property

    ''' <summary>
    ''' property <c>FormulaConsistentAcrossRange</c> Returns True if the formula in the variable
    ''' is consistent across all locations.
    ''' </summary>
    Public ReadOnly Property FormulaConsistentAcrossRange As Boolean
        Get
            ' With no stored locations this returns True.
            For Each kvp As SpreadsheetLocation In _storedLocations.Values
                If Not consistentAcrossRange(kvp.Range) Then Return False
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Method <c>consistentAcrossRange</c> compares every formula in a <c>IRange</c> to the one in the
    ''' top left hand cell ($A$1). This is a bit brutal because a more lenient consideration would not mind
    ''' if a formula were derived from another one by incrementing or decrementing all the addresses in it,
    ''' so that it referred to the same cells in the other array.
    ''' </summary>
    ''' <param name="pRange">A range to test for consistency.</param>
    ''' <returns>True if all are the same as that in the first cell.</returns>
    Private Function consistentAcrossRange(pRange As IRange) As Boolean

        ' R1C1 text is compared, so relative references that shift with position match. For
        ' example, =R[-1]C in every cell counts as consistent even though the A1 text differs.
        ' A single cell is always consistent.
        Dim aFormRC As String = pRange.Cells(0, 0).FormulaR1C1
        Dim aCellRange As IRange

        For Each aCellRange In pRange.Cells
            If aCellRange.FormulaR1C1 <> aFormRC Then Return False
        Next
        Return True

    End Function
    ''' <summary>
    ''' Spaces and apostrophes are ignored, so "= 'Sheet1'!A1" matches "=Sheet1!A1". Spaces
    ''' inside string literals are ignored too.
    ''' </summary>
    Public Function FormulaMatch(formula1 As String, formula2 As String) As Boolean Implements ISpreadsheetLocations.FormulaMatch
        If formula1 = formula2 Then Return True
        Dim f1 As String = formula1.Replace(" ", "").Replace("'", "")
        Dim f2 As String = formula2.Replace(" ", "").Replace("'", "")
        Return f1 = f2
    End Function

    ''' <summary>
    ''' This is Integer.MaxValue until a location is stored, and LastRow is 0.
    ''' </summary>
    Public Function FirstRow() As Integer Implements ISpreadsheetLocations.FirstRow
        Return _firstRow
    End Function

    Public Function LastRow() As Integer Implements ISpreadsheetLocations.LastRow
        Return _lastRow
    End Function

    Public Function Worksheet() As IWorksheet Implements ISpreadsheetLocations.Worksheet
        Return _worksheet
    End Function

    Private ReadOnly Property baseDimensions As MMDimensions
        Get
            Return _baseFunction.Dimensions
        End Get
    End Property

    Private ReadOnly Property numberOfBaseDimensions As Integer
        Get
            If baseDimensions Is Nothing Then Return 0
            Return baseDimensions.Count
        End Get
    End Property

    Sub New(ByVal BaseFunction As ISourceModelVariable)
        _storedLocations = New Dictionary(Of String, SpreadsheetLocation)
        _baseFunction = BaseFunction
    End Sub

    Public Function Item(index As MMElements, exactMatch As Boolean) As IRange Implements ISpreadsheetLocations.Item
        Dim aNamedRange As SpreadsheetLocation = getLocationByName(index, exactMatch)
        If aNamedRange Is Nothing Then Return Nothing
        ' Gives Nothing unless the name is a formula that resolves to a range.
        If Not aNamedRange.NamedRange.RefersTo.StartsWith("=") Then Return Nothing
        If aNamedRange.NamedRange.RefersToRange Is Nothing Then Return Nothing
        Return aNamedRange.Range
    End Function

    Private Function getLocationByName(index As MMElements, exactMatch As Boolean) As SpreadsheetLocation
        ' The key is "" when there is no match, "~" for an empty or missing element list, and
        ' otherwise element names in dimension-name order, each followed by "|".
        Dim aNmeOfRange As String = storedKey(index, exactMatch)

        ' c.f. Excel Range object, which disallows getting Entire. Always return the whole range.
        If aNmeOfRange = "" Then
            Return Nothing
        ElseIf aNmeOfRange = "~" Then
            ' Asked for an unsubscripted variable, so they will get the first value.
            If _storedLocations.Count = 0 Then Return Nothing
            ' An unsubscripted variable can only store the "~" key, so this is its single
            ' location.
            Return _storedLocations.First.Value
        ElseIf _storedLocations.ContainsKey(aNmeOfRange) Then
            Return _storedLocations(aNmeOfRange)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Method <c>ContainsLocation</c> Says whether a result exists for this result in this period. Elements can still be nothing.
    ''' </summary>
    ''' <param name="elements">The element list for which a range is sought.</param>
    ''' <param name="exactMatch">It True, every dimension of the variable must be specified. If False, then only one
    ''' dimension has to be specified, even if the variable has multiple dimensions.</param>
    ''' <returns>False if the location is not in the location list yet.</returns>
    Public Function ContainsLocation(elements As MMElements, exactMatch As Boolean) As Boolean Implements ISpreadsheetLocations.ContainsLocation
        If _storedLocations Is Nothing Then Return False
        Return _storedLocations.ContainsKey(storedKey(elements, exactMatch))
    End Function

    Private Function storedKey(elements As MMElements, exactMatch As Boolean) As String
        Dim aText As String = TextualiseElementList(elements, baseDimensions, exactMatch)
        If exactMatch OrElse aText = "" OrElse aText = "~" OrElse _storedLocations.ContainsKey(aText) Then Return aText
        ' A part of the subscript gives the key of the first stored location holding all of its elements.
        Dim ownElements = elements.Where(Function(x) baseDimensions.Contains(x.Parent.Name))
        For Each storedElements As MMElements In _excelFullAddress.Keys
            If ownElements.All(Function(x) storedElements.Contains(x)) Then Return TextualiseElementList(storedElements, baseDimensions, True)
        Next
        Return aText
    End Function

    Public Sub UpdateLocation(location As IRange, elements As MMElements) Implements ISpreadsheetLocations.UpdateLocation
        ' The stored visible name still exists in the workbook. Storing again moves it aside
        ' to a hidden name and gives the new range the visible one. A hidden location gets a
        ' fresh GUID name.
        If Not ContainsLocation(elements, True) Then Throw New ArgumentException("That location has not been stored yet")
        Dim aNmeOfRange As String = TextualiseElementList(elements, baseDimensions, True)
        Dim aSpreadsheetLocation As SpreadsheetLocation = _storedLocations(aNmeOfRange)
        Dim visibleName As Boolean = aSpreadsheetLocation.HasVisibleNamedRange
        Dim nodeName As String = aSpreadsheetLocation.NodeName

        ' The entry must be removed first, because StoreNewLocation throws on an existing key.
        _storedLocations.Remove(aNmeOfRange)
        _excelFullAddress.Remove(elements)
        StoreNewLocation(location, nodeName, elements, visibleName, aSpreadsheetLocation.LocationType, aSpreadsheetLocation.Axis)
    End Sub
    ''' <summary>
    ''' Method <c>StoreNewLocation</c> stores the location and make the Excel VisibleNamed Range if requested.
    ''' </summary>
    ''' <param name="location">The range being stored.</param>
    ''' <param name="nodeName">Only used for error messages, if the attempt to add
    ''' location is duplicated.</param>
    ''' <param name="elements">If nothing, this IS permitted, then we assume the variable is singular and the key will be a tilde.</param>
    ''' <param name="visibleName">If True, Creates a Named Range in Excel and makes it visible</param>
    Public Sub StoreNewLocation(location As IRange, nodeName As String, elements As MMElements, visibleName As Boolean, locType As LocationType, axis As TimeAxis) Implements ISpreadsheetLocations.StoreNewLocation

        If location Is Nothing Then Throw New ArgumentNullException(NameOf(location))

        ' Is the location already stored
        If ContainsLocation(elements, True) Then
            If elements Is Nothing Then
                Throw New ArgumentException("The location for " & nodeName & " has already been stored")
            Else
                Throw New ArgumentException("The location for " & nodeName & "(" & TextualiseElementList(elements, baseDimensions, True) & ") has already been stored")
            End If

        End If

        ' Some variables have a nothing key. I'm guessing unsubscripted variables.
        Dim aNmeOfRange As String = TextualiseElementList(elements, baseDimensions, True)
        ' An element list that does not cover every dimension gives "", which cannot be
        ' stored.
        If aNmeOfRange = "" Then Throw New InvalidOperationException()

        If _storedLocations Is Nothing Then
            Telemetry.SubmitIssue("Stored Locations was not initialised", Nothing)
            _storedLocations = New Dictionary(Of String, SpreadsheetLocation)
        End If
        Try
            _storedLocations.Add(aNmeOfRange, New SpreadsheetLocation(location, nodeName, elements, visibleName, locType, axis))
        Catch ex As Exception
            Throw
        End Try

        ' The worksheet comes from the first stored location only. Rows from locations on
        ' other sheets still count in FirstRow and LastRow.
        If _worksheet Is Nothing Then _worksheet = location.Worksheet
        Dim aFirstRow As Integer = Integer.MaxValue
        Dim aLastRow As Integer = 0
        ' Recomputed over every location on each store. A row of -1 from a rejected name is
        ' reported and then becomes _firstRow.
        For Each aSpreadsheetLocation As SpreadsheetLocation In _storedLocations.Values
            Dim aRow As Integer = aSpreadsheetLocation.Row
            If aRow < 0 Then Telemetry.SubmitIssue("Could not find the stored range", Nothing)
            If aRow < aFirstRow Then aFirstRow = aRow
            If aRow > aLastRow Then aLastRow = aRow
        Next

        _firstRow = aFirstRow
        _lastRow = aLastRow

        Try
            If _excelFullAddress Is Nothing Then
                Telemetry.SubmitIssue("Had to initialise the _excelFullAddress dictionary", Nothing)
                _excelFullAddress = New NullableDictionary(Of MMElements, String)
            End If

            ' The sheet name is quoted so names with spaces stay valid. The address is a
            ' snapshot and does not follow later moves.
            _excelFullAddress.Add(elements, "'" & location.Worksheet.Name & "'!" & location.Address)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public ReadOnly Property ExcelFullAddress As NullableDictionary(Of MMElements, String) Implements ISpreadsheetLocations.ExcelFullAddress
        Get
            Return _excelFullAddress
        End Get
    End Property

    ''' <summary>
    ''' Method <c>TextualiseElementList</c> There are some problems with the indexing used in the Location part of the function storage structure, however calcs should be fast and this was how it was designed to work.
    ''' There could be an instance in which two FunctionST shared elements in a variable but that clashes with an Element that is not located. I don't mind this taking maybe a second at the first calc of the workbook
    ''' If returnEmptyIfNoExactMatch=False, then we return the tilde substitution pattern if the index passed (elements) does not map onto the whole index for this variable.
    ''' This returns the empty string if either no exact match (on the full set of elements) does not map unto elementlist.
    ''' </summary>
    Private Shared Function TextualiseElementList(elements As MMElements, baseDims As MMDimensions, ByVal returnEmptyIfNoExactMatch As Boolean) As String
        ' Nothing and an empty list both map to the unsubscripted key "~".
        If elements Is Nothing OrElse elements.Count = 0 Then Return "~"

        ' First sort the elements into their respective Dimension to sort out issues.
        Dim aDimensionValueDict As New SortedList
        Dim aBuiltRangeName As String = ""
        ' SortedList orders by dimension name, so the key does not depend on element order.
        ' For example, {North (Region), Cash (Account)} gives "Cash|North|" either way. Only
        ' the count is compared with the dimensions.
        If elements.Count = If(baseDims Is Nothing, 0, baseDims.Count) Then ' All of the baseDimensions are represented in the elements passed. It could have mote than the base dimension positions.
            For Each aMMElement As MMElement In elements
                If aDimensionValueDict.ContainsKey(aMMElement.Parent.Name) Then Throw New InvalidOperationException("Tried to add this dimension twice: " & aMMElement.Parent.Name)
                aDimensionValueDict.Add(aMMElement.Parent.Name, aMMElement.Name)
            Next
        Else
            ' Only elements whose dimension belongs to the variable are kept. For example,
            ' {North} on a two-dimension variable gives "North|". Two elements of one
            ' dimension make SortedList.Add throw.
            If returnEmptyIfNoExactMatch Then Return ""

            ' Potentially  for every element on the dimension, BUT they are used as group names A~
            ' Check for mis-matches of lengths, but use the elements passed first for the sake of efficiency of what comes next.
            If baseDims Is Nothing Then Return "~"
            For Each aMMElement As MMElement In elements
                If baseDims.Contains(aMMElement.Parent.Name) Then aDimensionValueDict.Add(aMMElement.Parent.Name, aMMElement.Name)
            Next
        End If
        For i As Integer = 0 To aDimensionValueDict.Count - 1
            aBuiltRangeName = aBuiltRangeName & aDimensionValueDict.GetByIndex(i) & "|"
        Next
        Return aBuiltRangeName
    End Function

    ''' <summary>
    ''' Method <c>NamedRange</c> gets a <c>IName</c> corresponding to element.
    ''' </summary>
    ''' <param name="index">The elements to find.</param>
    ''' <param name="exactMatch">True unless you want a match on part of the subscript. See UnitTest
    ''' <c>Location_Test</c> for an example. This refers to the situation in which a variable has mult
    '''iple dimensions.</param>
    ''' <returns></returns>
    Public Function NamedRange(index As MMElements, exactMatch As Boolean) As IName Implements ISpreadsheetLocations.NamedRange
        ' This is Nothing when no location matches the index.
        Return getLocationByName(index, exactMatch)?.NamedRange
    End Function

    ''' <summary>
    ''' Method <c>ExtendVisibleNamedRanges</c> so that all visible named ranges are far
    ''' enough to the right to cover all the data. This makes it easier to inspect the model,
    ''' and is necessary for checking model accuracy (test). It doesn't help in itself, but is
    ''' very useful for calc unit-tests and model comparison.
    ''' </summary>
    ''' <param name="noOfPeriods">The period spanned by all variables and nodes.</param>
    Public Sub ExtendVisibleNamedRanges(noOfPeriods As Integer) Implements ISpreadsheetLocations.ExtendVisibleNamedRanges

        If _storedLocations IsNot Nothing Then
            For Each aSpreadSheetLocation In _storedLocations.Values
                ' Locations with hidden names are left unchanged.
                aSpreadSheetLocation.ExtendVisibleNamedRanges(noOfPeriods)
            Next
        End If
    End Sub
End Class
