''' <summary>
''' Keeps a list of WorksheetExtended wrappers over a SpreadsheetGear worksheet collection and adds
''' lookups from groups, time axes and reports to the sheets that serve them. The constructor wraps
''' each underlying sheet as Undefined. Add creates a sheet in the underlying collection and wraps
''' it, while AddExisting only appends to the list. checkSetSheetGroupLists builds the group lookup
''' tables from each sheet's Type when SheetAssociatedWithGroup is called, and Remove discards them
''' so the next call rebuilds them. Name lookups scan the list, and GetShortNameEquiv hands out
''' unique shortened sheet names and records each one.
''' </summary>
Public Class WorksheetsExtended
    Implements SpreadsheetGear.IWorksheets

    ''' <summary>
    ''' Membership and order live here rather than in the underlying collection: Count, both
    ''' indexers, Contains and enumeration all read this list.
    ''' </summary>
    Private _sheets As New List(Of WorksheetExtended)
    'lists of sheets and groups, used to find input/calculation areas
    Private _sheetGroupTableInputs As Dictionary(Of GroupAxis, WorksheetExtended)
    Private _sheetGroupTableCalculations As Dictionary(Of GroupAxis, WorksheetExtended)
    ''' <summary>
    ''' Maps each report to the first results sheet, in list order, that names it in
    ''' AssociatedReports.
    ''' </summary>
    Private _sheetReportTableResults As Dictionary(Of IReport, WorksheetExtended)
    ''' <summary>
    ''' Secondary time base sheets, keyed by group together with the sheet's own time axis, so one
    ''' group can have a sheet per axis.
    ''' </summary>
    Private _sheetGroupTableAlternateTimeBaseSheets As Dictionary(Of GroupAxis, WorksheetExtended)

    ''' <summary>
    ''' Captured from the parent workbook in the constructor; Add creates its new sheets in this
    ''' collection.
    ''' </summary>
    Dim _underlyingSSGearSheets As SpreadsheetGear.IWorksheets
    Private _firstRow As Integer
    ''' <summary>
    ''' Maps each long name given to GetShortNameEquiv to the short name it received. It is created
    ''' on the first call, and its values are checked case-insensitively for uniqueness.
    ''' </summary>
    Private _shortenedSheetNames As Dictionary(Of String, String)

    ''' <summary>
    ''' Set only while the group tables are built, when an input sheet named exactly "InpC" is
    ''' found; it is Nothing before the first build.
    ''' </summary>
    Private _constantInputSheet As WorksheetExtended
    Private _tableInputSheet As WorksheetExtended
    Private _parent As IWorkbookExtended
    Public ReadOnly Property Parent As IWorkbookExtended
        Get
            Return _parent
        End Get
    End Property

    ''' <summary>
    ''' Adds one key for the sheet's top-level group and one for each subordinate group, all
    ''' carrying the sheet's time axis and elements and all pointing at the same sheet.
    ''' Dictionary.Add throws if an equal key is already present, so two sheets claiming the same
    ''' group, axis and elements stop the build.
    ''' </summary>
    Private Sub addAllAssociatedSheets(pTable As Dictionary(Of GroupAxis, WorksheetExtended), psheet As WorksheetExtended)
        pTable.Add(New GroupAxis(psheet.AssociatedTopLevelGroup,  psheet.TimeAxis, psheet.Elements), psheet)
        ' With no subordinate groups only the top-level key is added.
        If psheet.AssociatedSubordinateGroups Is Nothing = False Then
            For Each grp In psheet.AssociatedSubordinateGroups
                pTable.Add(New GroupAxis(grp, psheet.TimeAxis,psheet.Elements), psheet)
            Next
        End If
    End Sub

    Friend ReadOnly Property ConstantInputSheet As WorksheetExtended
        Get
            Return _constantInputSheet
        End Get
    End Property

    ''' <summary>
    ''' The lookup tables are built on the first call and again after a Remove, while
    ''' _sheetGroupTableCalculations is Nothing. Sheets added or retyped in between are not
    ''' reflected in them.
    ''' </summary>
    Private Sub checkSetSheetGroupLists(groups As MMGroups)
        With groups
            Dim tInputGroup = .InputsGroup
            Dim tCalcGroup = .DefaultGroup
            Dim tTimeGroup = .TimeGroup

            ' Only this table is tested, because all four tables are rebuilt together and Remove
            ' resets only this one to force a rebuild.
            If _sheetGroupTableCalculations Is Nothing Then
                _sheetGroupTableCalculations = New Dictionary(Of GroupAxis, WorksheetExtended)
                _sheetGroupTableInputs = New Dictionary(Of GroupAxis, WorksheetExtended)
                _sheetReportTableResults = New Dictionary(Of IReport, WorksheetExtended)
                _sheetGroupTableAlternateTimeBaseSheets = New Dictionary(Of GroupAxis, WorksheetExtended)
                'check all
                For Each pwks In _sheets

                    ' The sheet's Type picks the table it goes into. Undefined sheets are skipped
                    ' and any type not listed throws.
                    Select Case pwks.Type

                        Case MMSheetType.InputSheet
                            ' The name test is case-sensitive, so a sheet named "inpc" is handled
                            ' like any other input sheet.
                            If pwks.Name = "InpC" Then 'this is the constants input sheet!
                                _constantInputSheet = pwks
                            Else
                                If pwks.HasAssociatedTopLevelGroup = True Then
                                    addAllAssociatedSheets(_sheetGroupTableInputs, pwks)
                                Else
                                    ' All ungrouped input sheets share one key (the inputs group,
                                    ' primary axis, no elements). Only the first in list order is
                                    ' stored: with ungrouped Inp1 then Inp2, lookups return Inp1
                                    ' and Inp2 is ignored.
                                    If _sheetGroupTableInputs.ContainsKey(New GroupAxis(tInputGroup, TimeAxis.Primary, Nothing)) = False Then
                                        _sheetGroupTableInputs.Add(New GroupAxis(tInputGroup, TimeAxis.Primary, Nothing), pwks)
                                    End If
                                End If
                            End If

                        ' The same rules as plain input sheets, with "InpT" marking the table
                        ' input sheet instead.
                        Case MMSheetType.InputSheetTable
                            If pwks.Name = "InpT" Then 'this is the table input sheet!
                                _tableInputSheet = pwks
                            Else
                                If pwks.HasAssociatedTopLevelGroup = True Then
                                    addAllAssociatedSheets(_sheetGroupTableInputs, pwks)
                                Else
                                    If _sheetGroupTableInputs.ContainsKey(New GroupAxis(tInputGroup, TimeAxis.Primary, Nothing)) = False Then
                                        _sheetGroupTableInputs.Add(New GroupAxis(tInputGroup, TimeAxis.Primary, Nothing), pwks)
                                    End If
                                End If
                            End If

                        Case MMSheetType.CalculationSheet, MMSheetType.CalculationSheetTable
                            If pwks.HasAssociatedTopLevelGroup = True Then
                                addAllAssociatedSheets(_sheetGroupTableCalculations, pwks)
                            Else
                                ' In the one-sheet layout a calculation sheet with no group serves
                                ' every top-level group. A second such sheet therefore throws on
                                ' the duplicate key.
                                If ModelMakerOptions.Instance.CalcSheetLayout = LayoutOption.OneSheet Then
                                    For Each mmgrp In groups
                                        ' Only groups with no parent get a key, so subgroups reach
                                        ' this sheet through the UltimateParent fallback in
                                        ' SheetAssociatedWithGroup.
                                        If mmgrp.Parent Is Nothing Then _sheetGroupTableCalculations.Add(New GroupAxis(mmgrp, Nothing), pwks)
                                    Next
                                Else
                                        ' In other layouts an ungrouped calculation sheet is keyed
                                        ' on the default group, so a second ungrouped calculation
                                        ' sheet throws on the duplicate key.
                                        _sheetGroupTableCalculations.Add(New GroupAxis(tCalcGroup, Nothing), pwks)
                                End If
                            End If

                        Case MMSheetType.ResultsSheet
                            ' The ContainsKey test lets a report listed by several results sheets
                            ' keep its first sheet instead of throwing.
                            If pwks.AssociatedReports.Count > 0 Then
                                For Each rep In pwks.AssociatedReports
                                    If _sheetReportTableResults.ContainsKey(rep) = False Then
                                        _sheetReportTableResults.Add(rep, pwks)
                                    End If
                                Next
                            End If
                        Case MMSheetType.SecondaryTimeBaseSheet 

                            If pwks.HasAssociatedTopLevelGroup = True Then
                                addAllAssociatedSheets(_sheetGroupTableAlternateTimeBaseSheets, pwks)
                            Else
                                ' An ungrouped secondary sheet is keyed by the default group and
                                ' its own axis, so two ungrouped sheets on the same axis throw.
                                _sheetGroupTableAlternateTimeBaseSheets.Add(New GroupAxis(tCalcGroup,pwks.TimeAxis, Nothing) , pwks)
                            End If

                        Case MMSheetType.Undefined

                        Case Else
                            Throw New InvalidOperationException
                    End Select
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Matches FullName only, case-insensitively, and removes just the first match. A name matching
    ''' no sheet throws.
    ''' </summary>
    Public Sub Remove(FullSheetName As String)
        Dim pUpperName As String = FullSheetName.ToUpper
        For Each sht In _sheets
            If sht.FullName.ToUpper = pUpperName Then
                Remove(sht)
                Exit Sub
            End If
        Next
        Throw New ArgumentOutOfRangeException("Sheet not found")
    End Sub
    ''' <summary>
    ''' Deletes the sheet, drops its wrapper from the list and discards the calculation table, which
    ''' makes the next SheetAssociatedWithGroup call rebuild all the group lookup tables.
    ''' </summary>
    Public Sub Remove(SheetToRemove As WorksheetExtended)
        SheetToRemove.Delete()
        _sheets.Remove(SheetToRemove)
        _sheetGroupTableCalculations = Nothing
    End Sub

    Public ReadOnly Property Count As Integer Implements SpreadsheetGear.IWorksheets.Count
        Get
            Return _sheets.Count
        End Get
    End Property

    Public ReadOnly Property WorkbookSet As SpreadsheetGear.IWorkbookSet Implements SpreadsheetGear.IWorksheets.WorkbookSet
        Get
            Return _parent.WorkbookSet
        End Get
    End Property

    ''' <summary>
    ''' Each existing underlying sheet is wrapped with the given first input row, the parent's
    ''' default first input column and type Undefined, in the underlying collection's order.
    ''' </summary>
    Friend Sub New(Parent As WorkbookExtended, FirstInputRow As Integer)
        _underlyingSSGearSheets = Parent.UnderlyingBook.Worksheets
        For Each sht As SpreadsheetGear.IWorksheet In Parent.UnderlyingBook.Worksheets
            _sheets.Add(New WorksheetExtended(sht, FirstInputRow, Parent.FirstInputColumnDefault, Parent, MMSheetType.Undefined))
        Next
        _parent = Parent
        _firstRow = FirstInputRow
    End Sub
    ''' <summary>
    ''' Strips illegal characters, cuts the name to 30 characters and, while that result is already
    ''' in use ignoring case, appends "_n" with n counting up from 2. Passing "Sales" three times
    ''' under different long names gives "Sales", "Sales_2" and "Sales_3". Each long name can be
    ''' registered once, because a repeat throws on Add.
    ''' </summary>
    Public Function GetShortNameEquiv(longName As String) As String
        Dim pName As String
        Dim pSN As Integer
        Dim pstring As String
        Dim pCleanName As String = removeIllegalChars(longName)
        If Len(pCleanName) < 30 Then
            pName = pCleanName
        Else
            pName = Left(pCleanName, 30)
        End If
        pSN = 1
        If _shortenedSheetNames Is Nothing Then _shortenedSheetNames = New Dictionary(Of String, String)
        Do While containsName(_shortenedSheetNames, pName, False)
            pSN = pSN + 1
            ' The number is converted to a string only so that its digit count can be measured.
            pstring = pSN
            ' The prefix is shortened by the suffix length, so with pSN = 10 it is cut to
            ' GMaxSheetNameLength - 3 characters to make room for "_10".
            pName = Left(pCleanName, GlobalConstants.GMaxSheetNameLength - (Len(pstring) + 1)) & "_" & pSN
        Loop
        _shortenedSheetNames.Add(longName, pName)
        Return pName
    End Function

    ''' <summary>
    ''' When caseSens is True the check is an exact ContainsValue; otherwise each value is compared
    ''' with OrdinalIgnoreCase. This class only calls it with False.
    ''' </summary>
    Private Function containsName(shortenedSheetNames As Dictionary(Of String, String), shortenedSheetName As String, caseSens As Boolean) As Boolean

        If caseSens = True Then Return shortenedSheetNames.ContainsValue(shortenedSheetName)

        For Each s In shortenedSheetNames.Values
            If String.Equals(s, shortenedSheetName, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes [ ] * / : ? and \, then trims whitespace and then apostrophes from both ends.
    ''' Because of that order, "' abc'" becomes " abc". A name left empty becomes "Invalid name".
    ''' </summary>
    Private Shared Function removeIllegalChars(pString As String) As String
        Dim pNewString As String = pString


        Dim illegalCharacters() As String = {"[", "]", "*", "/", ":", "?", "\"}

        ' Process each illegal string in the array
        For Each chr As String In illegalCharacters
            pNewString = pNewString.Replace(chr, "")
        Next


        pNewString = pNewString.Trim.Trim("'"c)
        If String.IsNullOrEmpty(pNewString) Then
            Return "Invalid name"
        Else
            Return pNewString
        End If
    End Function

    ''' <summary>
    ''' The new sheet is appended to the end of the list with type Undefined, so it does not enter
    ''' the group tables until its type changes and the tables are rebuilt.
    ''' </summary>
    Public Function Add() As SpreadsheetGear.IWorksheet Implements SpreadsheetGear.IWorksheets.Add
        Dim wks As New WorksheetExtended(_underlyingSSGearSheets.Add, _firstRow, _parent.FirstInputColumnDefault, _parent, MMSheetType.Undefined)
        _sheets.Add(wks)
        Return wks
    End Function

    ''' <summary>
    ''' Only the list changes: the underlying workbook is not touched, and group tables that are
    ''' already built do not see the sheet.
    ''' </summary>
    Public Sub AddExisting(existingSheet As WorksheetExtended)
        _sheets.Add(existingSheet)
    End Sub

    ''' <summary>
    ''' The interface call is case-insensitive and ignores sheet type.
    ''' </summary>
    Public Function Contains(worksheetName As String) As Boolean Implements SpreadsheetGear.IWorksheets.Contains
        Return Contains(worksheetName, False)
    End Function
    ''' <summary>
    ''' A sheet matches only if its Type equals worksheetType and either its FullName or its Name
    ''' matches.
    ''' </summary>
    Public Function Contains(worksheetName As String, caseSensitive As Boolean, worksheetType As MMSheetType) As Boolean
        Dim vString As String
        ' The search term is upper-cased once, and each sheet's names are upper-cased inside the
        ' loop.
        If caseSensitive Then vString = worksheetName Else vString = worksheetName.ToUpper
        For Each pWks In _sheets
            If pWks.Type = worksheetType Then
                If caseSensitive Then
                    If pWks.FullName = vString OrElse pWks.Name = vString Then Return True
                Else
                    If pWks.FullName.ToUpper = vString OrElse pWks.Name.ToUpper = vString Then Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Function Contains(worksheetName As String, caseSensitive As Boolean) As Boolean
        Dim vString As String
        If caseSensitive Then vString = worksheetName Else vString = worksheetName.ToUpper
        For Each pWks In _sheets
            If caseSensitive Then
                If pWks.FullName = vString OrElse pWks.Name = vString Then Return True
            Else
                If pWks.FullName.ToUpper = vString OrElse pWks.Name.ToUpper = vString Then Return True
            End If
        Next
        Return False
    End Function

    Public Function Contains(ByVal workSht As SpreadsheetGear.IWorksheet) As Boolean Implements SpreadsheetGear.IWorksheets.Contains
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Zero-based index into the list; an out-of-range index throws from List.
    ''' </summary>
    Default Public ReadOnly Property ItemExtended(index As Integer) As WorksheetExtended
        Get
            Return _sheets.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' Two passes make a FullName match on any sheet win over a Name match on an earlier sheet.
    ''' Both comparisons are case-sensitive, and no match throws.
    ''' </summary>
    Default Public ReadOnly Property ItemExtended(name As String) As WorksheetExtended
        Get
            For Each pw In _sheets
                If pw.FullName = name Then
                    Return pw
                End If
            Next
            For Each pw In _sheets
                If pw.Name = name Then
                    Return pw
                End If
            Next
            Throw New ArgumentOutOfRangeException("Sheet " & name & " was not found")
        End Get
    End Property

    ''' <summary>
    ''' The same lookup as the string ItemExtended, typed for the SpreadsheetGear interface.
    ''' </summary>
    Public ReadOnly Property Item(name As String) As SpreadsheetGear.IWorksheet Implements SpreadsheetGear.IWorksheets.Item
        Get
            For Each pw In _sheets
                If pw.FullName = name Then
                    Return pw
                End If
            Next
            For Each pw In _sheets
                If pw.Name = name Then
                    Return pw
                End If
            Next
            Throw New ArgumentOutOfRangeException("Sheet " & name & " was not found")
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As SpreadsheetGear.IWorksheet Implements SpreadsheetGear.IWorksheets.Item
        Get
            Return _sheets.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' While the cache is Nothing, each Get looks up "InpT" by name and swallows the not-found
    ''' exception, so it returns Nothing until such a sheet exists.
    ''' </summary>
    Public Property TableInputSheet As WorksheetExtended
        Get
            If _tableInputSheet Is Nothing Then
                Try
                    _tableInputSheet = ItemExtended("InpT")
                Catch ex As Exception
                End Try
            End If
            Return _tableInputSheet
        End Get
        Private Set(value As WorksheetExtended)
            _tableInputSheet = value
        End Set
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements SpreadsheetGear.IWorksheets.GetEnumerator
        Return _sheets.GetEnumerator
    End Function

    Public Function AddAfter(ByVal sheet As SpreadsheetGear.ISheet) As SpreadsheetGear.IWorksheet Implements SpreadsheetGear.IWorksheets.AddAfter
        Throw New NotSupportedException()
    End Function

    Public Function AddBefore(ByVal sheet As SpreadsheetGear.ISheet) As SpreadsheetGear.IWorksheet Implements SpreadsheetGear.IWorksheets.AddBefore
        Throw New NotSupportedException()
    End Function


    ''' <summary>
    ''' Builds the lookup tables if needed, then tries the exact group key. If that fails, it tries
    ''' a key for the group's UltimateParent. A Nothing group is reported to Telemetry and replaced
    ''' by the default group.
    ''' </summary>
    Friend Function SheetAssociatedWithGroup(tGroup As GroupAxis, sheetType As MMSheetType, groups As MMGroups) As WorksheetExtended

        checkSetSheetGroupLists(groups)

        If tGroup Is Nothing Then
            Telemetry.SubmitIssue("Passed nothing to the 'sheet associated with group' function", Nothing)
            tGroup = New GroupAxis(groups.DefaultGroup, Nothing)
        End If
        Select Case sheetType

            Case MMSheetType.InputSheet, MMSheetType.InputSheetTable
                SheetAssociatedWithGroup = sheetOfGroupFromList(_sheetGroupTableInputs, tGroup)
                ' The fallback key uses the two-argument GroupAxis constructor, so the caller's
                ' axis and elements are dropped.
                If SheetAssociatedWithGroup Is Nothing then _
                    SheetAssociatedWithGroup = sheetOfGroupFromList(_sheetGroupTableInputs, New GroupAxis(tGroup.Group.UltimateParent, Nothing))
                Case MMSheetType.CalculationSheet, MMSheetType.CalculationSheetTable
                ' For table x-axis groups the key is rebuilt with TimeAxis.Unknown and the
                ' caller's elements, so the caller's axis plays no part in the match.
                If tGroup.Group.GroupXAxisType = SheetXAxisType.Table then
                    'check to find the group - element pairing
                    dim pTest =  new GroupAxis(tGroup.Group,TimeAxis.Unknown,tGroup.Elements)
                    SheetAssociatedWithGroup = sheetOfGroupFromList(_sheetGroupTableCalculations, pTest)
                    If SheetAssociatedWithGroup Is Nothing then
                        SheetAssociatedWithGroup = sheetOfGroupFromList(_sheetGroupTableCalculations, New GroupAxis(pTest.Group.UltimateParent,pTest.Axis,pTest.Elements))
                    End If
                Else
                    SheetAssociatedWithGroup = sheetOfGroupFromList(_sheetGroupTableCalculations, tGroup)
                    If SheetAssociatedWithGroup Is Nothing then
                        SheetAssociatedWithGroup = sheetOfGroupFromList(_sheetGroupTableCalculations, New GroupAxis(tGroup.Group.UltimateParent,tGroup.Axis, tGroup.Elements ))
                    End If
                End If
            Case MMSheetType.SecondaryTimeBaseSheet
                SheetAssociatedWithGroup = sheetOfGroupFromList(_sheetGroupTableAlternateTimeBaseSheets, tGroup)
                ' The fallback uses the two-argument constructor, so the caller's axis and
                ' elements play no part in the match.
                If SheetAssociatedWithGroup Is Nothing then _
                    SheetAssociatedWithGroup = sheetOfGroupFromList(_sheetGroupTableAlternateTimeBaseSheets, new GroupAxis(tGroup.Group.UltimateParent, Nothing))
            Case Else
                ' Results and Undefined types have no group table.
                Throw New ArgumentOutOfRangeException("Only inputs or calculations can be associated with a group")
        End Select
    End Function


    ''' <summary>
    ''' Returns Nothing on a miss so callers can chain the UltimateParent fallback.
    ''' </summary>
    Private Function sheetOfGroupFromList(sheetGroupList As Dictionary(Of GroupAxis, WorksheetExtended), groupToFind As GroupAxis) As WorksheetExtended
        If sheetGroupList.ContainsKey(groupToFind) Then
            Return sheetGroupList(GroupToFind)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Scans the live list rather than _sheetReportTableResults. A Nothing report selects every
    ''' results sheet. A sheet is returned only when exactly one matches; none or several give
    ''' Nothing.
    ''' </summary>
    Friend Function SheetAssociatedWithReport(rep As IReport) As WorksheetExtended
        Dim SheetList As IEnumerable(Of WorksheetExtended)
        If rep is nothing then
            SheetList = _sheets.Where(Function(x) x.Type = MMSheetType.ResultsSheet)
        Else
            SheetList = _sheets.Where(Function(x) x.AssociatedReports.Contains(rep))
        End If
        ' Count runs the filter over the whole list, so with several results sheets and a Nothing
        ' report the result is Nothing.
        If SheetList Is Nothing OrElse SheetList.Count <> 1 Then
            Return Nothing
        Else
            Return SheetList.First
        End If
    End Function

    ''' <summary>
    ''' Uses the same filter but returns every match. The query is lazy and runs against _sheets
    ''' each time it is enumerated, so it reflects adds and removes made after the call.
    ''' </summary>
    Friend Function SheetsAssociatedWithReport(rep As IReport) As IEnumerable(Of WorksheetExtended)
        Dim SheetList As IEnumerable(Of WorksheetExtended)
        if rep is Nothing then
            SheetList = _sheets.Where(Function(x) x.Type = MMSheetType.ResultsSheet)
        Else
            SheetList = _sheets.Where(Function(x) x.AssociatedReports.Contains(rep) )
        End If
        If SheetList Is Nothing Then
            Return Nothing
        Else
            Return SheetList
        End If
    End Function
End Class
