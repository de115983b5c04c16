Imports SpreadsheetGear


''' <summary>
'''  Holds a named range that points at the stored location of a model node.
''' </summary>
Class SpreadsheetLocation
    ''' <summary>
    ''' Stays -1 when Names.Add rejects the name, because the constructor then returns before
    ''' setting the row. StoreNewLocation reports a negative row.
    ''' </summary>
    Private _row As Integer = -1
    Private _namePointer As IName
    Private _NodeName As String
    Private _LocationType As LocationType
    Private _Axis As TimeAxis
    Friend ReadOnly Property Row As Integer
        Get
            Return _row
        End Get
    End Property
    ''' <summary>
    ''' Instantiation
    ''' </summary>
    ''' <param name="Range"></param>
    ''' <param name="NodeName"></param>
    ''' <param name="elems">Could be Nothing if this node is not subscripted.
    ''' </param>
    ''' <param name="visibleName">If True, create an Excel Range Name and change the node name to an invisible name. Put the node name against this in the list in the SpreadsheetLocations class.</param>
    ''' <param name="locType">for naming the range.</param>
    ''' <param name="axis">Primary usually.</param>
    Friend Sub New(Range As IRange, ByVal NodeName As String, elems As MMElements, visibleName As Boolean, locType As LocationType, axis As TimeAxis)
        If Range Is Nothing Then Throw New ArgumentNullException(NameOf(Range))
        If String.IsNullOrEmpty(NodeName) Then Throw New ArgumentException($"'{NameOf(NodeName)}' cannot be null or empty.", NameOf(NodeName))
        Dim aBook As IWorkbook = Range.Worksheet.Workbook

        Dim aNmeOfRange As String = Nothing
        Dim aRange As IName = Nothing

        If visibleName Then
            ' False makes a taken name come back instead of "". The current holder is then
            ' renamed to a hidden unique name, so this location can take over the visible
            ' name. The renamed name keeps its own reference.
            aNmeOfRange = namedRangeHelper.GenerateNameForExcelNamedRange(aBook.Names, NodeName, elems, locType, axis, False)
            Try
                ' If the name already exists, rename the existing one to something unique and hide it.
                Dim existingName As IName = aBook.Names.Item(aNmeOfRange)
                Dim tempUniqueName As String = namedRangeHelper.UniqueName()
                If existingName IsNot Nothing Then
                    existingName.Name = tempUniqueName
                    existingName.Visible = False
                End If

            Catch ex As ArgumentException
                ' The exception would mean the lookup failed. So we don't need to rename and hide anything.
            End Try
        Else
            ' A hidden location gets a GUID-based name, so NodeName and elems do not affect
            ' it.
            aNmeOfRange = namedRangeHelper.UniqueName
        End If
        Try
            Dim aAddress As String = addressFormula(Range)
            aRange = aBook.Names.Add(aNmeOfRange, aAddress)
        Catch ex As ArgumentException
            Telemetry.SubmitException(ex, Nothing)
            If elems Is Nothing Then
                Telemetry.SubmitIssue($"Failed for name {NodeName}", Nothing)
            Else
                Telemetry.SubmitIssue($"Failed for name {NodeName}.{elems.ToString}", Nothing)
            End If
            Return
        Catch ex As Exception
            Telemetry.SubmitException(ex, Nothing)
            Throw
        End Try

        aRange.Visible = visibleName
        _namePointer = aRange
        _row = Range.Row
        _NodeName = NodeName
        _LocationType = locType
        _Axis = axis
    End Sub
    ' Get a reference to the new name.

    Public ReadOnly Property NamedRange As IName
        Get
            Return _namePointer
        End Get
    End Property

    ''' <summary>
    ''' The space after "=" is part of the formula text. Item only checks that RefersTo starts
    ''' with "=".
    ''' </summary>
    Private Function addressFormula(range As IRange) As String
        ' Use Worrkbook-level formula to ensure that the name always finds the ranges, even if sheets are moved.
        Return "= " & ExcelLocationHelper.WorkbookLevelAddress(range, Nothing, True, True)
    End Function

    Public ReadOnly Property Range As IRange
        Get
            Return _namePointer.RefersToRange
        End Get
    End Property

    Public ReadOnly Property HasVisibleNamedRange As Boolean
        Get
            Return _namePointer.Visible
        End Get
    End Property

    Public ReadOnly Property NodeName As String
        Get
            Return _NodeName
        End Get
    End Property

    Public ReadOnly Property LocationType As LocationType
        Get
            Return _LocationType
        End Get
    End Property

    Public ReadOnly Property Axis As TimeAxis
        Get
            Return _Axis
        End Get
    End Property

    ''' <summary>
    ''' Rebinds by name to the same-named entry in newBook, for example a copy of the workbook.
    ''' Row is then re-read from there, so newBook must contain that name.
    ''' </summary>
    Friend Sub UpdateLocation(newBook As IWorkbook)
        If newBook Is Nothing Then Throw New ArgumentNullException("newBook")
        If _namePointer Is Nothing Then Throw New NullReferenceException("_namePointer")
        Dim aNmeOfRange As String = _namePointer.Name
        _namePointer = newBook.Names(aNmeOfRange)
        _row = _namePointer.RefersToRange.Row
    End Sub

    Friend Sub ExtendVisibleNamedRanges(noOfPeriods As Integer)
        ' This may not work https://stackoverflow.com/questions/14936246/extending-named-range-programmatically
        If _namePointer Is Nothing Then Return
        If Not _namePointer.Visible Then Return
        ' Cells(0, 0, 0, n - 1) is one row starting at the current top-left cell, n columns
        ' wide. For example, 12 periods covers the first cell and the 11 to its right.
        ' noOfPeriods must be at least 1.
        Dim aNewRange As IRange = _namePointer.RefersToRange.Cells(0, 0, 0, noOfPeriods - 1)
        _namePointer.RefersTo = "=" & ExcelLocationHelper.WorkbookLevelAddress(aNewRange, Nothing, True, True)
        _row = aNewRange.Row
    End Sub

End Class
