Option Explicit On
Imports System.IO
Imports System.Text.RegularExpressions
Imports ExcelApi
Imports SpreadsheetGear
Imports DocumentFormat.OpenXml.Packaging
Imports System.Collections.ObjectModel
Imports CustomSort = ModelMaker.SortAscendingIncomparables
Imports ModelMaker.Undo
Imports System.Linq.Enumerable
Imports System.IO.Compression

Public Class SheetHeader
    'Maintain a list of which _vars we've already put headers in and which row and column it's located at.
    Public ReadOnly Property HeaderVars As New Dictionary(Of ISourceModelVariable, IRange)
    Private _numberOfHeaders As Integer
    Private _worksheet As IWorksheet
    Private _firstRow As Integer
    Private _firstCol As Integer
    Private _compressionFactor As TimeCompressionFactorPair
    Public ReadOnly Property NumberOfHeaders As Integer
        Get
            Return If(HeaderVars Is Nothing,
                      0,
                      HeaderVars.Count)
        End Get
    End Property
    Private _fastSpacing As Boolean
    Private _numberOfPeriods As Dictionary(Of TimeAxis, Integer)
    Public ReadOnly Property FirstTimeColumn As Integer
        Get
            Return _firstCol
        End Get
    End Property
    Public ReadOnly Property Worksheet As IWorksheet
        Get
            Return _worksheet
        End Get
    End Property
    Public Sub New(TimeRow As Integer,
                   TimeColumn As Integer,
                   fastSpacing As Boolean,
                   numberOfPeriods As Dictionary(Of TimeAxis, Integer),
                   WorkSheet As IWorksheet)
        _firstRow = TimeRow
        _firstCol = TimeColumn
        _fastSpacing = fastSpacing
        _numberOfPeriods = numberOfPeriods
        _numberOfHeaders = 0
        _worksheet = WorkSheet
    End Sub
    Public Sub New(TimeRow As Integer,
                   TimeColumn As Integer,
                   fastSpacing As Boolean,
                   numberOfPeriods As Dictionary(Of TimeAxis, Integer),
                   compressionFactorPair As TimeCompressionFactorPair,
                   WorkSheet As IWorksheet)
        _firstRow = TimeRow
        _firstCol = TimeColumn
        _fastSpacing = fastSpacing
        _numberOfPeriods = numberOfPeriods
        _compressionFactor = compressionFactorPair
        _numberOfHeaders = 0
        _worksheet = WorkSheet
    End Sub
    Public Function AddCrossRefInHeader(ByVal varToCrossRef As ISourceModelVariable, ByVal onReport As Boolean) As IRange
        ' On a report with a compression factor, the converted period count and the Primary axis
        ' are used whatever the variable's own axis. Otherwise _numberOfPeriods must hold the
        ' variable's MainAxis or the lookup throws KeyNotFoundException.
        If onReport _
            AndAlso _compressionFactor IsNot Nothing Then
            Return AddCrossRefInHeader(varToCrossRef, _compressionFactor.ConvertTo.NumberOfPeriods, TimeAxis.Primary)
        Else
            Return AddCrossRefInHeader(varToCrossRef, _numberOfPeriods(varToCrossRef.MainAxis), varToCrossRef.MainAxis)
        End If
    End Function
    Public Function AddCrossRefInHeader(ByVal varToCrossRef As ISourceModelVariable, ByVal columnsToCopyAcross As Integer, axis As TimeAxis) As IRange
        ' A variable that already has a header returns its existing cell, and the count does not
        ' change and nothing is written again.
        If HeaderVars.ContainsKey(varToCrossRef) Then
            Return HeaderVars(varToCrossRef)
        Else
            ' The count goes up before the row is worked out, so the first header lands one row
            ' above the time row and each later one a row lower: with _firstRow 5, headers go to
            ' rows 4, 5, 6 in column _firstCol - 1.
            _numberOfHeaders += 1
            'Put the variable name into the header and a reference to the variable itself in the buried column
            'Get the location and do some code to modify it if it's vertical, then find the referenced variable!
            Dim lRowForCrossRefHeader As Integer = _firstRow + _numberOfHeaders - 2
            Dim lColumnForCrossRefHeader As Integer = _firstCol - 1
            ' Cells indexes are zero-based, so a header above row 0 or left of column 0 cannot be
            ' placed.
            If lRowForCrossRefHeader < 0 _
                OrElse lColumnForCrossRefHeader < 0 Then
                Throw New CalmetoFormulaException(Nothing _
                                                  , "Could not insert a header because " &
                                                    "the first row was " & _firstRow &
                                                    " and the header number was " & _numberOfHeaders &
                                                    " and the first column was " & _firstCol)
            End If
            Dim lCellForCrossRefHeader As IRange = _worksheet.Cells(lRowForCrossRefHeader, lColumnForCrossRefHeader)

            Dim lWhereInExcel As String = If(_fastSpacing, "= ", "=")

            ' Dimensioned and balance variables get this literal text instead of a formula
            ' pointing at one location.
            If varToCrossRef.HasDimensions _
                OrElse varToCrossRef.IsBalance Then
                lWhereInExcel = "<multiple values>"
            Else
                lWhereInExcel &=
                    ExcelLocationHelper.WorkbookLevelAddress(
                        varToCrossRef.GetWhereInExcel(Nothing, True, axis), lCellForCrossRefHeader, True, varToCrossRef.IsConstant)
            End If

            FormulaPutter.SetFormula(lCellForCrossRefHeader, lWhereInExcel)
            If varToCrossRef.NumberFormatOverride _
                IsNot Nothing _
                AndAlso varToCrossRef.NumberFormatOverride _
                    IsNot String.Empty Then
                lCellForCrossRefHeader.NumberFormat = varToCrossRef.NumberFormatOverride
            End If
            ' Range(0, 1, 0, n - 1) is relative to the header cell, so with 12 periods the cell is
            ' copied into the 11 cells to its right on the same row.
            If columnsToCopyAcross > 1 Then
                lCellForCrossRefHeader.Copy(
                    lCellForCrossRefHeader.Range(0,
                                                 1,
                                                 0,
                                                 columnsToCopyAcross - 1))
            End If
            ' Only the first cell of the row is recorded for the variable.
            HeaderVars.Add(varToCrossRef, lCellForCrossRefHeader)
            Return lCellForCrossRefHeader
        End If
    End Function
End Class
''' <summary>
''' Name Scrubber helps remove names from the workbook to delay formula calculation time.
''' </summary>
Public Class NameScrubber
    ''' <summary>
    ''' If the workbook contains more than 10,000 names, call ScrubInvisibleNamesFast.  Otherwise call ScrubInvisibleNames
    ''' </summary>
    ''' <param name="book">A book you wish to remove invisible names from</param>
    ''' <remarks></remarks>
    Public Shared Sub ScrubInvisibleNames(book As IWorkbook)
        Dim names As INames = book.Names
        ' Above 10,000 names the workbook is rewritten through Open XML instead.
        If names.Count > 10000 Then
            ScrubInvisibleNamesFast(book)
        Else
            Dim workbookSet As IWorkbookSet = book.WorkbookSet
            Dim oldCalculation As Calculation = workbookSet.Calculation
            Try
                workbookSet.GetLock()
                Dim calc As Calculation = workbookSet.Calculation
                ' Manual calculation keeps each deletion from starting a recalculation. The
                ' earlier mode is put back in Finally, and the lock is released there too.
                workbookSet.Calculation = Calculation.Manual
                ' Walks backwards because deleting a name shifts the indices of those after it.
                For i As Integer = names.Count - 1 To 0 Step -1
                    Dim aName As IName = names(i)
                    If aName.Visible Then Continue For
                    ' A name that fails to delete is left in place and the loop carries on.
                    Try
                        aName.Delete()
                    Catch ex As Exception
                    End Try
                Next
            Finally
                workbookSet.Calculation = oldCalculation
                workbookSet.ReleaseLock()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Scrub invisible names using OpenXML if you have a huge file.
    ''' </summary>
    ''' <param name="book">A book you wish to remove invisible names from</param>
    ''' <remarks></remarks>
    Public Shared Sub ScrubInvisibleNamesFast(book As IWorkbook)
        'Use the open XML formatting to get invisible names. OpenXML doesn't like it when visibility is not explicitly stated, which is common, This presents a problem of doing to much work when unnecessary
        Using lstream As New System.IO.MemoryStream
            book.SaveToStream(lstream, FileFormat.OpenXMLWorkbook)
            ' Rewind so the package is read from the start. It is rewound again before reopening.
            lstream.Position = 0
            Using doc As SpreadsheetDocument = SpreadsheetDocument.Open(lstream, True)
                Dim workbookpart2 As WorkbookPart = doc.WorkbookPart
                Dim definedNames As DocumentFormat.OpenXml.Spreadsheet.DefinedNames = workbookpart2.Workbook.DefinedNames
                ' With no definedNames element nothing is rewritten, but the stream is still
                ' reopened.
                If definedNames IsNot Nothing Then
                    ' Keeps names whose hidden attribute is absent or false, since an absent
                    ' attribute means visible. Copies are taken before the originals are removed,
                    ' then appended back in their original order.
                    Dim definedList As List(Of DocumentFormat.OpenXml.Spreadsheet.DefinedName) = definedNames.Elements(Of DocumentFormat.OpenXml.Spreadsheet.DefinedName)().
                                                                                                 Where(Function(dn) dn.Hidden Is Nothing OrElse dn.Hidden.Value = False).
                                                                                                 Select(Function(dn) DirectCast(dn.CloneNode(True), DocumentFormat.OpenXml.Spreadsheet.DefinedName)).
                                                                                                 ToList
                    definedNames.RemoveAllChildren()
                    For Each clonedNode In definedList
                        definedNames.AppendChild(clonedNode)
                    Next
                    workbookpart2.Workbook.Save()
                End If
            End Using
            lstream.Position = 0
            ' Opens the rewritten package as a new workbook in the same workbook set.
            book = book.WorkbookSet.Workbooks.OpenFromStream(lstream)
        End Using
    End Sub
    Public Shared Sub ScrubNamesWithErrors(pBook As IWorkbook)
        ' Names are gathered first and deleted afterwards so the Names collection is not changed
        ' while it is enumerated. Any name whose formula text contains #REF! counts.
        Dim badNames As List(Of IName) = namesContainingErrors(pBook)
        If badNames.Any Then
            For Each badName In badNames
                badName.Delete()
            Next
        End If
    End Sub
    Private Shared Function namesContainingErrors(pBook As IWorkbook) As List(Of IName)
        Dim badnames As New List(Of IName)
        For Each x As IName In pBook.Names
            If x.RefersTo.Contains("#REF!") Then
                badnames.Add(x)
            End If
        Next
        Return badnames
    End Function
End Class
<Serializable>
Public Class NameExistsException
    Inherits Exception
    Public Sub New(ByVal dupName As String)
        MyBase.New(dupName, Nothing)
    End Sub
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
''' <summary>
''' Nullable Dictionary allows the user to add a single key of nothing.  This should be treated as the argument list for changes to the default period
''' </summary>
''' <typeparam name="T">Key type.</typeparam>
''' <typeparam name="U">Value Type.</typeparam>
''' <remarks></remarks>
<Serializable>
Public Class NullableDictionary(Of T, U)
    Inherits Dictionary(Of T, U)
    Implements ICloneable
    ''' <summary>
    ''' Setting in ValueForNull switches hasValueForNull to true so it can always be read and accounted for.
    ''' When in client code this is set to true only when a value is supplied for the only null entry in this nullable dictionary.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Property valueForNull() As U
        Get
            If hasValueForNull Then Return _valueForNull
            Throw New KeyNotFoundException
        End Get
        Set(ByVal value As U)
            _valueForNull = value
            hasValueForNull = True
        End Set
    End Property
    ''' <summary>
    ''' The base Dictionary rejects a Nothing key, so that key's value is kept in these two fields
    ''' and never in the base table. The members below hide rather than override the base ones, so
    ''' code holding this object as a Dictionary(Of T, U) never sees the null entry.
    ''' </summary>
    Private _valueForNull As U
    Private hasValueForNull As Boolean
    ''' <summary>
    ''' Returns a default value, this is useful for copying values from period to period in code, without regard for it's key, just generically grabbing the value.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FirstValue As U
        Get
            ' Prefers the null-key value and otherwise takes the first base entry. An empty
            ' dictionary throws InvalidOperationException.
            Return If(hasValueForNull,
                      valueForNull,
                      Me.First.Value)
        End Get
    End Property
    Public Overloads Function ContainsKey(ByVal possibleKey As T) As Boolean
        Return If(possibleKey Is Nothing,
                  hasValueForNull,
                  MyBase.ContainsKey(possibleKey))
    End Function
    Default Public Overloads Property Item(ByVal key As T) As U
        Get
            If key Is Nothing Then
                If hasValueForNull Then Return valueForNull
                Throw New KeyNotFoundException
            Else
                Return MyBase.Item(key)
            End If
        End Get
        Set(ByVal value As U)
            If key Is Nothing Then
                valueForNull = value
            Else
                MyBase.Item(key) = value
            End If
        End Set
    End Property
    Overloads Sub Add(ByVal key As T, ByVal value As U)
        If key Is Nothing Then
            valueForNull = value
            hasValueForNull = True
        Else
            MyBase.Add(key, value)
        End If
    End Sub
    ''' <summary>
    ''' The null entry sits at position Count - 1, right after the base entries. Asking for that
    ''' position with no null value set throws KeyNotFoundException.
    ''' </summary>
    Overloads Function ElementAt(ByVal posn As Integer) As KeyValuePair(Of T, U)
        If posn = MyBase.Count Then
            Return New KeyValuePair(Of T, U)(Nothing, valueForNull)
        Else
            Return Enumerable.ElementAt(Of KeyValuePair(Of T, U))(Me, posn)
        End If
    End Function
    ''' <summary>
    ''' Counts the null entry, so two keys plus a null value gives 3.
    ''' </summary>
    ReadOnly Property Count() As Integer
        Get
            Return If(hasValueForNull,
                      MyBase.Count + 1,
                      MyBase.Count)
        End Get
    End Property
    Overloads Function Remove(ByVal key As T) As Boolean
        If key Is Nothing Then
            ' The setter marks the null value as present, so the flag must be cleared after it.
            ' Remove(Nothing) returns True even when no null value was set.
            valueForNull = Nothing
            hasValueForNull = False
            Return True
        Else : Return MyBase.Remove(key)
        End If
    End Function
    ''' <summary>
    ''' returns true if contains a value or a null
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overloads Function Any() As Boolean
        ' True even when only the null entry exists.
        Return hasValueForNull OrElse Enumerable.Any(Of KeyValuePair(Of T, U))(Me)
    End Function
    ''' <summary>
    ''' Adds with no exceptions or exception catching.
    ''' </summary>
    ''' <param name="key"></param>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Sub AddOrUpdate(key As T, value As U)
        ' A null key is simply overwritten. Other keys are removed first so Add cannot throw on a
        ' duplicate.
        If key Is Nothing Then
            valueForNull = value
            Exit Sub
        Else : If ContainsKey(key) Then Remove(key)
        End If
        Add(key, value)
    End Sub
    ''' <summary>
    ''' Keys and values go into the clone as they are and are not cloned themselves.
    ''' </summary>
    Function Clone() As Object Implements System.ICloneable.Clone
        Dim lClone As New NullableDictionary(Of T, U)
        If hasValueForNull Then
            lClone.Add(Nothing, valueForNull)
        End If
        If Enumerable.Any(Of KeyValuePair(Of T, U))(Me) Then
            For Each kvp As KeyValuePair(Of T, U) In Me
                lClone.Add(kvp.Key, kvp.Value)
            Next
        End If
        Return lClone
    End Function
End Class
Public Class RowAndColFromCellRef

    Private Const ascCapitalA As Integer = Asc("A"c)
    Private ReadOnly _cellRef As String
    Public ReadOnly Property CellRef As String
        Get
            ' Stored as passed in, and only this property upper-cases it.
            Return _cellRef.ToUpper
        End Get
    End Property
    Public ReadOnly Property AbsoluteColumn As Boolean
        Get
            Return Left(_cellRef, 1) = "$"
        End Get
    End Property
    Public ReadOnly Property AbsoluteRow As Boolean
        Get
            ' Any $ after the first character marks the row absolute, so "A$1" has an absolute row
            ' and "$A1" only an absolute column.
            Return Mid(_cellRef, 2).Contains("$")
        End Get
    End Property
    Public Sub New(ByVal cellRef As String)
        If String.IsNullOrEmpty(cellRef) Then Throw New ArgumentNullException
        ' Any parse failure is swallowed here, leaving Row and Column at 0, and a zero is the only
        ' sign the reference was not understood. Null or empty input still throws, since that
        ' check sits before the Try.
        Try
            'Split into row and column components
            Dim lColRef As String = ""
            Dim tchar As Integer = 1
            Dim lChar As String = Left(cellRef, 1)
            ' Collects letters, skipping $, until the first digit: for "$AB$12" the column part is
            ' "AB" and the row text starts at "12", giving Row 12 and Column 28.
            Do
                If Not lChar = "$" Then lColRef &= lChar
                tchar += 1
                lChar = Mid(cellRef, tchar, 1)
            Loop Until IsNumeric(lChar) OrElse tchar >= Len(cellRef)
            If tchar > Len(cellRef) Then Throw New ArgumentException
            _Row = Convert.ToInt32(Mid(cellRef, tchar))
            _Column = convertXLAlphaColReference(lColRef)
        Catch ex As Exception
        End Try
        _cellRef = cellRef
    End Sub

    Private ReadOnly _Row As Integer
    Public ReadOnly Property Row As Integer
        Get
            Return _Row
        End Get
    End Property

    Private ReadOnly _Column As Integer
    Public ReadOnly Property Column As Integer
        Get
            Return _Column
        End Get
    End Property
    Public Shared Function convertXLAlphaColReference(ByVal columnAlphaRef As String) As Integer
        'supports XFD column [solved]
        columnAlphaRef = columnAlphaRef.Replace("$", "")
        If Len(columnAlphaRef) < 1 OrElse Len(columnAlphaRef) > 3 Then Throw New ArgumentOutOfRangeException(columnAlphaRef & " is not a valid column reference")
        Dim lAlphaRef As String = columnAlphaRef.ToUpper
        Dim lAsc As Integer = Asc(Right(lAlphaRef, 1)) - ascCapitalA 'separate !determine ascii character values
        Dim lAscBase26 As Integer = 0
        Dim lAsc256 As Integer = 0
        ' Asc reads only the first character of its argument, so Right(..., 2) yields the
        ' second-to-last letter.
        If Len(lAlphaRef) > 1 Then lAscBase26 = Asc(Right(lAlphaRef, 2)) - ascCapitalA + 1 'For compatibility with xl2000 [xfd column max]
        If Len(columnAlphaRef) = 3 Then lAsc256 = Asc(Left(lAlphaRef, 1)) - ascCapitalA + 1
        If lAsc < 0 OrElse lAscBase26 < 0 OrElse lAsc256 < 0 _
            OrElse lAsc > 25 OrElse lAscBase26 > 26 OrElse lAsc256 > 26 _
            Then _
            Throw New ArgumentOutOfRangeException(columnAlphaRef & " is not a valid column")
        ' Letters are positional base 26 with A as 1: XFD gives 3 + 26*6 + 676*24 + 1 = 16384, AB
        ' gives 28, and ZZZ, the largest accepted, gives 18278.
        Return lAsc + 26 * lAscBase26 + 676 * lAsc256 + 1  'base 10 +1 column number
    End Function
End Class
''' <summary>
''' Stores the set of INodes that are currently selected in the user interface. We override Collection here because three things need to stay in sync: Project.Selection, Project.Model.????.IsSelected, UI.Selection
''' </summary>
''' <remarks></remarks>
Public Class Selection
    Inherits ObservableCollection(Of INode)

    Private clearRemoveGuard As Boolean

    Public Property Project As IProject

    ''' <summary>
    ''' When the ModelMaker sheet is updated from the tree or the tree is updated from the grid, it's easy to
    ''' get into an infinite loop, repeatedly updating a grid or tree which triggers the other. This property allows
    ''' us to turn off the notifications in such a situation. 
    ''' 
    ''' For instance, when setting IsSelected = True in the node, it sets the grid selection to it. This in turn
    ''' changes Projects.Selection and adds it, which changes node.IsSelected again, leading to an infinite loop.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal project As IProject)
        Me.Project = project
    End Sub
    Protected Overrides Sub InsertItem(Index As Integer, item As INode)
        ' Adding a node already present does nothing, so no event fires. A callback from the
        ' Selected setter that adds the node again cannot duplicate it.
        If Contains(item) Then Return
        MyBase.InsertItem(Index, item)
        If Not item.Selected Then item.Selected = True
    End Sub
    Public Sub DeselectAllItems(Optional ByVal notify As Boolean = True)
        ' notify False hides the collection-changed event for this clear. The earlier setting is
        ' restored even if clearing fails.
        Dim eventsOption As Boolean = Me.EventsEnabled
        Me.EventsEnabled = notify
        Try
            ClearItems()
        Finally
            Me.EventsEnabled = eventsOption
        End Try
    End Sub
    ''' <summary>
    ''' Set to false these events do not get handled.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property EventsEnabled As Boolean = True
    ''' <summary>
    ''' Only CollectionChanged is held back, and the property-change notifications
    ''' ObservableCollection raises still go out.
    ''' </summary>
    Protected Overrides Sub OnCollectionChanged(e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If EventsEnabled Then MyBase.OnCollectionChanged(e)
    End Sub
    ''' <summary>
    ''' While nodes are being deselected, any Clear or Remove they trigger on this collection
    ''' returns early. The items are dropped only once, by the base clear in Finally, which runs
    ''' even if a setter throws.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        If clearRemoveGuard Then Exit Sub
        clearRemoveGuard = True
        Try
            For Each x In Me.Items
                If x.Selected Then x.Selected = False
            Next
        Finally
            clearRemoveGuard = False
            MyBase.ClearItems()
        End Try
    End Sub
    Protected Overrides Sub RemoveItem(index As Integer)
        If clearRemoveGuard Then Exit Sub
        Dim linode As INode = Item(index)
        ' Removing before deselecting means a callback from the setter that removes the node again
        ' finds nothing to remove.
        MyBase.RemoveItem(index)
        If linode IsNot Nothing Then linode.Selected = False
    End Sub
    ''' <summary>
    ''' Delete all selected INodes
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Delete()
        ' Make copy, since we'll be removing from the list
        Dim nodeCopy = Items.ToList()
        ' Clear deselects every node before Project.Delete receives them.
        Clear()
        Project.Delete(nodeCopy)
    End Sub

    ''' <summary>
    ''' Create a deep copy of the selection. Because each of the selected objects may be contained by
    ''' another, first strip out any objects whose owner is another object.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ToSelectionCopy() As SelectionCopy
        ' Eliminate the children, for each selected group, so they don't get copied twice
        Dim selectedGroups = New HashSet(Of IGroupNode)(Items.OfType(Of IGroupNode))
        Dim selectedNodes = New List(Of INode)(Items.OfType(Of INode))
        Dim lClonesToOriginalsMap As New Dictionary(Of Object, Object)

        ' Only strict descendants are dropped, so a selected group keeps itself. A selected group
        ' inside another selected group is dropped too.
        For Each node In Items.OfType(Of INode)
            For Each group In selectedGroups
                If Not ReferenceEquals(node, group) AndAlso node.IsDescendantOf(group) Then
                    selectedNodes.Remove(node)
                    Exit For
                End If
            Next
        Next

        Dim clonedNodes As New List(Of Object)
        For Each node In selectedNodes
            Dim clone As INode = node.Clone(False)
            clonedNodes.Add(clone)
            lClonesToOriginalsMap.Add(clone, node)
        Next

        ' The user could have selected nothing!
        Dim copy As SelectionCopy = Nothing
        Try
            copy = New SelectionCopy(lClonesToOriginalsMap)
        Catch ex As Exception
            Telemetry.SubmitException(ex, Me)
        End Try

        ' With nothing selected the result is a copy with no items. Nothing comes back only if
        ' building the copy threw.
        Return copy
    End Function
End Class
''' <summary>
''' A copy of a selection, which maps the original INodes in a selection to the cloned INodes.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class SelectionCopy
    Private ReadOnly clonesToOriginalsMapping As Dictionary(Of Object, Object)
    Public Sub New(ByVal clonesToOriginalsMapping As Dictionary(Of Object, Object))
        Me.clonesToOriginalsMapping = clonesToOriginalsMapping
    End Sub
    Public Function GetOriginalOfClone(clone As Object) As Object
        ' An object that is not one of the clones throws KeyNotFoundException.
        Return clonesToOriginalsMapping(clone)
    End Function
    Public Function GetCloneOfOriginal(ByVal tCopiedNode As INode) As Object
        ' A linear search by value using the node's Equals, returning Nothing when the node was
        ' not copied.
        With clonesToOriginalsMapping.Where(Function(x) tCopiedNode.Equals(x.Value))
            If Not .Any Then Return Nothing
            Return .First.Key
        End With
    End Function
    ''' <summary>
    ''' The clones of the original objects
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Items As ICollection(Of Object)
        Get
            ' Keys and Values are live views of the same map, not snapshots.
            Return clonesToOriginalsMapping.Keys
        End Get
    End Property
    ''' <summary>
    ''' The original objects
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property OriginalItems As ICollection(Of Object)
        Get
            Return clonesToOriginalsMapping.Values
        End Get
    End Property
End Class
Public Class SheetAxisTypeHelper
    'Sheet level properties.
    ''' <summary>
    ''' Which axis is on columns or rows on a certain sheet.
    ''' </summary>
    ''' <param name="tSheet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getTimeAxis(tSheet As IWorksheet) As TimeAxis
        ' Reading the axis on a sheet without the flag name creates it with an empty value, which
        ' reads as Main.
        Dim lTimeAxisRefersTo As String = axisHiddenName(tSheet).RefersTo
        If String.IsNullOrEmpty(lTimeAxisRefersTo) Then Return TimeAxis.Main
        ' The stored text can come back with a leading = or surrounding quotes, and both are
        ' trimmed before it is parsed as a TimeAxis member name. An unknown name makes Enum.Parse
        ' throw ArgumentException.
        lTimeAxisRefersTo = lTimeAxisRefersTo.Trim("="c, """"c)
        If String.IsNullOrEmpty(lTimeAxisRefersTo) Then Return TimeAxis.Main
        Return [Enum].Parse(GetType(TimeAxis), lTimeAxisRefersTo)
    End Function
    Public Shared Sub setTimeAxis(tSheet As IWorksheet, tAxis As TimeAxis)
        ' Stores the member name, which getTimeAxis parses back.
        axisHiddenName(tSheet).RefersTo = tAxis.ToString
    End Sub
    Private Shared Function axisHiddenName(tSheet As IWorksheet) As IName
        Dim lNames As INames = tSheet.Names
        Dim lAxisFlagName As IName = Nothing
        Try
            ' A missing name is handled whether the lookup throws or returns Nothing.
            lAxisFlagName = lNames("__mmTimeAxis")
        Catch ex As Exception
        End Try
        If lAxisFlagName Is Nothing Then
            lAxisFlagName = lNames.Add("__mmTimeAxis", "")
        End If
        ' Kept hidden on every access. If the flag is removed, as NameScrubber does with hidden
        ' names it reaches, the sheet reads back as Main until the axis is set again.
        lAxisFlagName.Visible = False
        Return lAxisFlagName
    End Function
End Class
