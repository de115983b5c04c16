' Wraps the SpreadsheetGear workbook opened from a model template so the model writer can treat it
' as both an IWorkbook and an IWorkbookExtended. Nearly every IWorkbook member forwards straight
' to the wrapped book. Worksheets and ActiveWorksheet instead return WorksheetExtended wrappers
' from a shared collection. Construction deletes the template's hidden Styles sheet, records the
' names of the sheets before it, builds that collection and switches calculation to manual. Later
' steps rewrite placeholder rows, hide or remove blank sheets, protect the book, and save it: the
' first save goes to the options' output file and later saves write in place.
Imports System.IO
Imports ExcelApi
Imports ICSharpCode.AvalonEdit.Utils
Imports OfficeApi
Imports SpreadsheetGear
Imports SpreadsheetGear.Calculation

''' <summary>
''' SpreadsheetGear members are plain pass-throughs to _underlyingBook; the extra behaviour lives in
''' the IWorkbookExtended members and in the sheet collection _mySheets.
''' </summary>
Friend Class WorkbookExtended
    Implements SpreadsheetGear.IWorkbook, IWorkbookExtended
    ''' <summary>
    ''' Options given to the constructor; they supply the column and row positions, the output file
    ''' name, the save format and the input-sheet layout.
    ''' </summary>
    Private _options As ModelMakerOptions
    ''' <summary>
    ''' Scans the extended sheets in collection order and returns the names of input and calculation
    ''' sheets whose time axis is Secondary; sheets of any other type are never examined.
    ''' </summary>
    Friend ReadOnly Property SecondarySheetNames As List(Of String) Implements IWorkbookExtended.SecondarySheetNames
        Get
            Dim result As New List(Of String)

            For Each objSheet As WorksheetExtended In WorksheetsExtended
                Select Case objSheet.Type
                    Case MMSheetType.InputSheet, MMSheetType.CalculationSheet
                        ' If reading TimeAxis throws for a sheet, that sheet is left out and the
                        ' scan carries on with the next one.
                        Try
                            If objSheet.TimeAxis = FenbeRo.TimeAxis.Secondary Then
                                result.Add(objSheet.Name)
                            End If
                        Catch ex As Exception

                        End Try
                End Select
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Whether the book's event handlers may run; the writer turns them off while it fills in
    ''' headers. The SpreadsheetGear book raises no events of its own, so this is only recorded.
    ''' </summary>
    Public Property EnableEvents As Boolean = True Implements IWorkbookExtended.EnableEvents
    ''' <summary>
    ''' Filled only by MarkRowForConversionToLocalPlaceholder; as a plain list it keeps duplicates
    ''' and insertion order.
    ''' </summary>
    Private _rowsToConvertToLocalPlaceholders As New List(Of ISourceModelVariable)
    Public Sub MarkRowForConversionToLocalPlaceholder(var As ISourceModelVariable) Implements IWorkbookExtended.MarkRowForConversionToLocalPlaceholder
        _rowsToConvertToLocalPlaceholders.Add(var)
    End Sub

    ''' <summary>
    ''' For each formula variable in fnTree (not input, placeholder or sum-of-above) that depends on
    ''' more than time, finds its locally used functions that are placeholder local clones. It
    ''' overwrites each clone's row with the row of the variable it was cloned from, then styles
    ''' that row as a placeholder.
    ''' </summary>
    Public Sub ConvertToLocalPlaceholders(fnTree As SourceModelVariables) Implements IWorkbookExtended.ConvertToLocalPlaceholders

        For Each vThis In fnTree.Values
            If Not vThis.IsInput AndAlso Not vThis.IsPlaceholder AndAlso Not vThis.IsSumOfAbove Then
                If vThis.HasPrecedentsOtherThanTime Then
                    ' vThis is a formula variable with precedents other than time

                    Dim svrLocal As SourceModelVariables = vThis.UsedFunctionsLocal

                    ' UsedFunctionsLocal can be Nothing, meaning the variable has no local
                    ' functions, so there is nothing to convert.
                    If svrLocal IsNot Nothing Then
                        ' look for local placeholder functions

                        For Each varLocalPlaceHolderClone As ISourceModelVariable In svrLocal.Values.Where(Function(x) x.IsLocalClone AndAlso x.IsPlaceholder)

                            ' Convert the found variable to a local placeholder variable

                            Dim varFound As ISourceModelVariable = varLocalPlaceHolderClone.OriginalVariableOfLocalClone

                            Dim rangeNeedConvert As IRange

                            ' has dimensions
                            If varFound.HasDimensions Then
                                ' One row per element combination; a variable with 2 by 3 elements
                                ' gives six clone rows, each filled from the original's row for
                                ' the same combination.
                                For Each elemCombEachSeries As MMElements In varFound.ElementCombinations(Nothing)
                                    ' do for each series
                                    rangeNeedConvert = varLocalPlaceHolderClone.GetWhereInExcel(elemCombEachSeries, False)
                                    Dim sheet As IWorksheet = rangeNeedConvert.Worksheet
                                    Dim rangeUsed As IRange = sheet.UsedRange
                                    ' Last used column = first used column + column count - 1; a
                                    ' used range starting at column 0 with 12 columns gives 11, so
                                    ' the style spans columns 0 to 11.
                                    Dim uLastCol As Integer = rangeUsed.Column + rangeUsed.ColumnCount - 1
                                    Dim r As Integer = rangeNeedConvert.Row
                                    pastePlaceholderAcross(varFound, rangeNeedConvert, elemCombEachSeries, _options)
                                    ' Styling runs after the paste, which brings only formulas and
                                    ' number formats, so the whole used width of the row ends up
                                    ' with the placeholder style.
                                    StyleApplier.ApplyPlaceholderStyle(sheet.Cells(r, 0, r, uLastCol))
                                Next
                            Else
                                ' A variable without dimensions has a single row, located with a
                                ' Nothing element combination.
                                rangeNeedConvert = varLocalPlaceHolderClone.GetWhereInExcel(Nothing, False)
                                Dim sheet As IWorksheet = rangeNeedConvert.Worksheet
                                Dim rangeUsed As IRange = sheet.UsedRange
                                Dim uLastCol As Integer = rangeUsed.Column + rangeUsed.ColumnCount - 1
                                Dim r As Integer = rangeNeedConvert.Row
                                pastePlaceholderAcross(varFound, rangeNeedConvert, Nothing, _options)
                                StyleApplier.ApplyPlaceholderStyle(sheet.Cells(r, 0, r, uLastCol))
                            End If

                        Next
                    End If


                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies formulas and number formats from the original variable's row onto destRange's row. A
    ''' constant copies only columns 0 through getLastCol. With constants column 5, units column 3
    ''' and name column 2, that is columns 0 to 5, and the rest of the row stays empty. Any other
    ''' variable copies its entire row.
    ''' </summary>
    Private Shared Sub pastePlaceholderAcross(whereOriginal As ISourceModelVariable, destRange As IRange, ByVal tElemComb As MMElements, options As ModelMakerOptions)
        If whereOriginal.IsConstant Then
            ' Clearing first stops old contents to the right of the copied columns from surviving
            ' on the destination row.
            destRange.EntireRow.ClearContents()
            whereOriginal.GetWhereInExcel(tElemComb, False).EntireRow.Cells(0, 0, 0, getLastCol(options)).Copy(destRange.EntireRow.Cells(0, 0), PasteType.FormulasAndNumberFormats, PasteOperation.None, False, False)
        Else
            whereOriginal.GetWhereInExcel(tElemComb, False).EntireRow.Copy(destRange.EntireRow, PasteType.FormulasAndNumberFormats, PasteOperation.None, False, False)
        End If
    End Sub

    ''' <summary>
    ''' The rightmost of the constants, input-units and input-name columns bounds the part of a
    ''' constant's row that is copied.
    ''' </summary>
    Private Shared Function getLastCol(options As ModelMakerOptions) As Integer
        Return Math.Max(Math.Max(options.ConstantsColumn, options.InputUnitsColumn), options.InputNameColumn)
    End Function

    ''' <summary>
    ''' Sheet lookup for a GroupAxis is handled entirely by the sheet collection.
    ''' </summary>
    Public Function SheetAssociatedWithGroup(tGroup As GroupAxis, shtType As MMSheetType, groups As MMGroups) As WorksheetExtended Implements IWorkbookExtended.SheetAssociatedWithGroup
        Return _mySheets.SheetAssociatedWithGroup(tGroup, shtType, groups)
    End Function

    ''' <summary>
    ''' Picks the sheet type from the group. An inputs group gets InputSheetTable for a Table x-axis
    ''' or InputSheet for a Time x-axis; other groups get the matching calculation types. Any other
    ''' x-axis type throws InvalidOperationException carrying its name.
    ''' </summary>
    Public Function SheetAssociatedWithGroup(tGroup As MMGroup, elems As MMElements, groups As MMGroups) As WorksheetExtended Implements IWorkbookExtended.SheetAssociatedWithGroup
        Dim optionXAxisstyle As SheetXAxisType = tGroup.GroupXAxisType
        If tGroup.IsInputsGroup Then
            Select Case optionXAxisstyle
                Case SheetXAxisType.Table
                    Return SheetAssociatedWithGroup(tGroup, MMSheetType.InputSheetTable, elems, groups)

                Case SheetXAxisType.Time
                    Return SheetAssociatedWithGroup(tGroup, MMSheetType.InputSheet, elems, groups)

                Case Else
                    Throw New InvalidOperationException(optionXAxisstyle.ToString)
            End Select
        Else
            Select Case optionXAxisstyle
                Case SheetXAxisType.Table
                    Return SheetAssociatedWithGroup(tGroup, MMSheetType.CalculationSheetTable, elems, groups)

                Case SheetXAxisType.Time
                    Return SheetAssociatedWithGroup(tGroup, MMSheetType.CalculationSheet, elems, groups)

                Case Else
                    Throw New InvalidOperationException(optionXAxisstyle.ToString)
            End Select
        End If
    End Function

    ''' <summary>
    ''' Wraps the group and elements in a GroupAxis so the collection's lookup can be reused.
    ''' </summary>
    Public Function SheetAssociatedWithGroup(tGroup As MMGroup, shtType As MMSheetType, elems As MMElements, groups As MMGroups) As WorksheetExtended Implements IWorkbookExtended.SheetAssociatedWithGroup
        Return _mySheets.SheetAssociatedWithGroup(New GroupAxis(tGroup, elems), shtType, groups)
    End Function

    ''' <summary>
    ''' The default first input column is the first time column from the constructor's options.
    ''' </summary>
    Public ReadOnly Property FirstInputColumnDefault As Integer Implements IWorkbookExtended.FirstInputColumnDefault
        Get
            Return _options.FirstTimeColumn
        End Get
    End Property

    Public ReadOnly Property FirstInputRow As Integer
        Get
            Return _options.FirstInputFunctionRow
        End Get
    End Property

    ''' <summary>
    ''' This is the same book object that was passed to the constructor, with its Styles sheet
    ''' already deleted.
    ''' </summary>
    Public ReadOnly Property UnderlyingBook As IWorkbook Implements IWorkbookExtended.UnderlyingBook
        Get
            Return _underlyingBook
        End Get
    End Property

    ''' <summary>
    ''' Returns the extended collection, not the wrapped book's, so callers going through IWorkbook
    ''' get WorksheetExtended wrappers.
    ''' </summary>
    Public ReadOnly Property Worksheets As IWorksheets Implements IWorkbook.Worksheets
        Get
            Return _mySheets
        End Get
    End Property

    Public ReadOnly Property WorksheetsExtended As WorksheetsExtended Implements IWorkbookExtended.WorksheetsExtended
        Get
            Return _mySheets
        End Get
    End Property

    ''' <summary>
    ''' This is the set whose calculation mode the constructor switched to manual.
    ''' </summary>
    Public ReadOnly Property WorkbookSet As IWorkbookSet Implements IWorkbook.WorkbookSet, IWorkbookExtended.WorkbookSet
        Get
            Return _underlyingBook.WorkbookSet
        End Get
    End Property


    ''' <summary>
    ''' Looks the style up by name in the wrapped book's styles.
    ''' </summary>
    Public Function Style(chosenStyle As String) As SpreadsheetGear.IStyle Implements IWorkbookExtended.Style
        Return _underlyingBook.Styles(chosenStyle)
    End Function

    Public ReadOnly Property Styles As IStyles Implements IWorkbook.Styles
        Get
            Return _underlyingBook.Styles
        End Get
    End Property

    Public ReadOnly Property Names As INames Implements IWorkbook.Names, IWorkbookExtended.Names
        Get
            Return _underlyingBook.Names
        End Get
    End Property

    ''' <summary>
    ''' Names of the template sheets that come before the Styles sheet, in template order.
    ''' </summary>
    Private _templateSheetNames As New List(Of String)
    ''' <summary>
    ''' The template's hidden styles sheet, which is removed from a new model.
    ''' </summary>
    Private Const _hiddenSheetName As String = "Styles"

    Public ReadOnly Property TemplateSheetNames As List(Of String)
        Get
            Return _templateSheetNames
        End Get
    End Property

    ''' <summary>
    ''' Both arguments are required; Nothing for either throws ArgumentNullException before any
    ''' state is set.
    ''' </summary>
    Public Sub New(modelTemplate As IWorkbook, UserOptions As ModelMakerOptions)

        If modelTemplate Is Nothing Then Throw New ArgumentNullException(NameOf(modelTemplate))
        If UserOptions Is Nothing Then Throw New ArgumentNullException(NameOf(UserOptions))
        _options = UserOptions

        makeNewBookFromTemplate(modelTemplate)
    End Sub

    Private Sub makeNewBookFromTemplate(templateBook As IWorkbook)
        ' The first row is read from the shared ModelMakerOptions.Instance, not from the options
        ' passed to the constructor.
        Dim intFirstRow As Integer = ModelMakerOptions.Instance.FirstInputFunctionRow
        ' The template book itself is used, not a copy, so the sheet deletion and settings below
        ' change the book the caller passed in.
        _underlyingBook = templateBook
        ' save the template sheet names
        ' remove the template sheet
        Dim doomedSheet As IWorksheet = Nothing
        ' The loop exits at the Styles sheet, so only sheets before it are recorded; with no
        ' Styles sheet, every name is recorded and nothing is deleted.
        For Each tSheet As IWorksheet In templateBook.Worksheets
            If tSheet.Name = _hiddenSheetName Then
                doomedSheet = tSheet
                Exit For
            Else
                _templateSheetNames.Add(tSheet.Name)
            End If

        Next
        ' The deletion runs after the enumeration has finished rather than inside the loop.
        If doomedSheet IsNot Nothing Then
            doomedSheet.Delete()
        End If

        ' now add sheets
        _mySheets = New WorksheetsExtended(Me, intFirstRow)
        Dim tWorkbookSet As IWorkbookSet = _underlyingBook.WorkbookSet
        ' Manual calculation stops recalculation while the model is being written, and
        ' CalculateBeforeSave means a saved file still holds calculated values.
        tWorkbookSet.Calculation = SpreadsheetGear.Calculation.Manual
        tWorkbookSet.CalculateBeforeSave = True
    End Sub

    ''' <summary>
    ''' Clears Locked on every style whose name contains INPUT in any letter case, such as "Input
    ''' Value" or "myinput", so cells using those styles stay editable once sheets are protected.
    ''' </summary>
    Private Sub unprotectInputStyles()
        For Each _tstyle As IStyle In _underlyingBook.Styles
            If _tstyle.Name.ToUpper.Contains("INPUT") Then
                _tstyle.Locked = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown name, whereas Worksheet throws.
    ''' </summary>
    Public Function WorksheetByFullName(FullName As String) As WorksheetExtended Implements IWorkbookExtended.WorksheetByFullName
        If _mySheets.Contains(FullName) Then
            Return _mySheets(FullName)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Input styles are unlocked before any sheet is protected, then every sheet in the wrapped
    ''' book is protected, and finally the workbook itself, with structure and windows protection
    ''' both on.
    ''' </summary>
    Public Sub ProtectBook(protectPassword As String) Implements IWorkbookExtended.ProtectBook
        ' unprotect input styles
        unprotectInputStyles()
        ' protect sheets
        For Each tWorksheet As IWorksheet In _underlyingBook.Worksheets
            tWorksheet.Protect(protectPassword, True, True, True, False, False, False, False, False, False, False, False, False, False, False, False)
        Next
        ' protect book
        _underlyingBook.Protect(protectPassword, True, True)
    End Sub


    ''' <summary>
    ''' Walks the sheets from last to first, so a removal does not shift the index of a sheet still
    ''' to be visited. Secondary-time-base and results sheets are never touched. Undefined sheets
    ''' are skipped unless they are InpC sheets. Of the blank sheets, some are removed and the rest
    ''' are hidden. Only hidden sheets are returned, in reverse sheet order.
    ''' </summary>
    Public Function HideBlankSheets(keepOptimisationSheet As Boolean) As List(Of String) Implements IWorkbookExtended.HideBlankSheets
        Dim resultCurrBlankSheets As New List(Of String)
        For indexX As Integer = Me.WorksheetsExtended.Count - 1 To 0 Step -1
            Dim tSheet As WorksheetExtended = Me.WorksheetsExtended(indexX)
            Dim tName As String = tSheet.Name
            If tSheet.Type <> MMSheetType.SecondaryTimeBaseSheet AndAlso tSheet.Type <> MMSheetType.ResultsSheet Then
                If tSheet.Type = MMSheetType.Undefined AndAlso Not tSheet.IsInpCSheet Then
                    Continue For
                End If
                If tSheet.IsBlank Then
                    ' Under OneSheetForConstantsOneForSeries a blank InpC sheet is not removed
                    ' here; it falls through to the checks below and is normally hidden.
                    If _options.InputSheetLayout <> FenbeRo.LayoutOption.OneSheetForConstantsOneForSeries Then
                        If tSheet.IsInpCSheet Then
                            tryToRemoveSheet(tSheet)
                            Continue For
                        End If
                    End If
                    If tSheet.IsStylesSheet Then
                        tryToRemoveSheet(tSheet)
                        Continue For
                    ElseIf keepOptimisationSheet = False AndAlso tSheet.IsOptimisationSheet Then
                        tryToRemoveSheet(tSheet)
                        Continue For
                    Else
                        tSheet.Visible = SheetVisibility.Hidden
                        resultCurrBlankSheets.Add(tSheet.Name)
                    End If
                End If
            End If
        Next
        Return resultCurrBlankSheets
    End Function

    ''' <summary>
    ''' Drops the wrapper from the collection first and then deletes the underlying sheet if it is
    ''' not already disposed. An exception from Delete is ignored, so the collection is updated
    ''' either way.
    ''' </summary>
    Private Sub tryToRemoveSheet(tSheet As WorksheetExtended)
        Me.WorksheetsExtended.Remove(tSheet)
        Try
            If Not tSheet.IsDisposed Then
                tSheet.Delete()
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Set only after the first successful SaveAs; it decides between saving to the output file
    ''' name and saving in place.
    ''' </summary>
    Private _savedBefore As Boolean = False
    ''' <summary>
    ''' Reports failure as False instead of throwing. The first call deletes any existing file at
    ''' the output path, then saves there in the options' format. Later calls save in place. If the
    ''' delete or SaveAs fails, the flag stays False and the next call repeats the whole first-save
    ''' path.
    ''' </summary>
    Public Function Save() As Boolean Implements IWorkbookExtended.Save

        If _savedBefore Then
            Try
                _underlyingBook.Save()
            Catch ex As Exception
                Return False
            End Try
        Else
            If My.Computer.FileSystem.FileExists(_options.OutputFileName) Then
                Try
                    My.Computer.FileSystem.DeleteFile(_options.OutputFileName)
                Catch ex As Exception
                    Return False
                End Try

            End If
            Try
                _underlyingBook.SaveAs(_options.OutputFileName, _options.SaveFormat)
            Catch ex As Exception
                Return False
            End Try
            _savedBefore = True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Copies existingSheet into a new sheet placed before it. The copy is wrapped with the
    ''' options' first row and column and the same sheet type, renamed to newSheetName and added to
    ''' the collection. An empty tabColor makes the copy inherit the existing sheet's tab colour.
    ''' </summary>
    Public Function AddSheet(existingSheet As WorksheetExtended, newSheetName As String, tabColor As SpreadsheetGear.Drawing.Color) As WorksheetExtended Implements IWorkbookExtended.AddSheet

        Dim newSheet As IWorksheet = DirectCast(existingSheet.UnderlyingSheet.CopyBefore(existingSheet.UnderlyingSheet), IWorksheet)

        Dim wsx As New WorksheetExtended(newSheet, _options.FirstInputFunctionRow, _options.FirstTimeColumn, Me, existingSheet.Type)
        wsx.FullName = newSheetName

        _mySheets.AddExisting(wsx)


        If tabColor.IsEmpty Then
            wsx.Tab.Color = existingSheet.Tab.Color
        Else
            wsx.Tab.Color = tabColor
        End If
        Return wsx
    End Function

    ''' <summary>
    ''' Each key is a sheet name looked up in the extended collection; that sheet receives the
    ''' paired header.
    ''' </summary>
    Friend Sub SetSheetHeaders(sheetHeaders As Dictionary(Of String, SheetHeader))
        For Each kvp As KeyValuePair(Of String, SheetHeader) In sheetHeaders
            _mySheets.ItemExtended(kvp.Key).AddHeader(kvp.Value)
        Next
    End Sub

    ''' <summary>
    ''' Climbs the group parent chain until a group's parent is Nothing or the general group and
    ''' returns that group's sheet. For group C under B under a general group, C's sheet leads to
    ''' B's sheet, which is returned. If no sheet belongs to an intermediate parent, it throws
    ''' InvalidOperationException.
    ''' </summary>
    Private Function ultimateParentSheet(baseSht As WorksheetExtended) As WorksheetExtended
        If baseSht.HasAssociatedTopLevelGroup Then
            Dim tGroup As MMGroup = baseSht.AssociatedTopLevelGroup

            If tGroup.Parent Is Nothing Then
                Return baseSht
            ElseIf tGroup.Parent.IsGeneralGroup Then
                Return baseSht
            Else
                For Each otherSht As WorksheetExtended In _mySheets
                    If otherSht.AssociatedWithGroup(tGroup.Parent) Then
                        Return ultimateParentSheet(otherSht)
                    End If
                Next
                Throw New InvalidOperationException
            End If
        Else
            Return baseSht
        End If
    End Function

    ''' <summary>
    ''' Only reports blank sheets, in reverse collection order, and changes nothing. Calculation,
    ''' results and secondary-time-base sheets count unless named FLAGS. Input sheets count unless
    ''' tied to the general group or named INPUTS. Names are compared in any letter case. Undefined
    ''' and cover sheets never count, and any other type throws InvalidOperationException.
    ''' </summary>
    Public Function FindNamesOfBlankSheets() As List(Of String) Implements IWorkbookExtended.FindNamesOfBlankSheets
        Dim resultsNames As New List(Of String)
        For indexX As Integer = _mySheets.Count - 1 To 0 Step -1
            Dim mySheet As WorksheetExtended = _mySheets(indexX)
            Dim WasBlank As Boolean
            Select Case mySheet.Type
                Case MMSheetType.CalculationSheet, MMSheetType.CalculationSheetTable, MMSheetType.ResultsSheet, MMSheetType.ResultsSheetTable, MMSheetType.SecondaryTimeBaseSheet


                    If mySheet.FullName.ToUpper = "FLAGS" Then
                        WasBlank = False
                    Else
                        WasBlank = mySheet.IsBlank
                    End If

                Case MMSheetType.Undefined, MMSheetType.CoverSheet
                    WasBlank = False
                Case MMSheetType.InputSheet, MMSheetType.InputSheetTable

                    If mySheet.AssociatedWithGeneralGroup OrElse mySheet.FullName.ToUpper = "INPUTS" Then
                        WasBlank = False
                    Else
                        WasBlank = mySheet.IsBlank
                    End If
                Case Else
                    Throw New InvalidOperationException
            End Select
            If WasBlank Then
                resultsNames.Add(mySheet.Name)
            End If
        Next
        Return resultsNames
    End Function

    Friend Function SheetAssociatedWithReport(rep As IReport) As WorksheetExtended
        Return _mySheets.SheetAssociatedWithReport(rep)
    End Function

    Friend Function SheetsAssociatedWithReport(rep As IReport) As IEnumerable(Of WorksheetExtended)
        Return _mySheets.SheetsAssociatedWithReport(rep)
    End Function

    ''' <summary>
    ''' Checks the wrapped book directly, so a sheet counts even if it is not in the extended
    ''' collection; an exception from the lookup is treated as not found.
    ''' </summary>
    Public Function ContainsSheet(SheetName As String) As Boolean Implements IWorkbookExtended.ContainsSheet
        Dim otherSht As IWorksheet

        Try
            otherSht = _underlyingBook.Worksheets(SheetName)
        Catch ex As Exception
            Return False
        End Try

        If otherSht Is Nothing Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Unlike WorksheetByFullName, a missing sheet throws InvalidOperationException naming the
    ''' sheet.
    ''' </summary>
    Public Function Worksheet(name As String) As WorksheetExtended Implements IWorkbookExtended.Worksheet
        Dim tSheet As WorksheetExtended = _mySheets(name)
        If tSheet Is Nothing Then
            Throw New InvalidOperationException(name & " sheet not found")
        End If
        Return tSheet
    End Function

    ''' <summary>
    ''' Only the collection's Remove is called here, whereas tryToRemoveSheet also deletes the
    ''' underlying sheet itself.
    ''' </summary>
    Public Sub DeleteWorksheet(FullSheetName As String) Implements IWorkbookExtended.DeleteWorksheet
        _mySheets.Remove(FullSheetName)
    End Sub

    ''' <summary>
    ''' Created in makeNewBookFromTemplate; AddSheet adds to it, and tryToRemoveSheet and
    ''' DeleteWorksheet take sheets out of it.
    ''' </summary>
    Private _mySheets As WorksheetsExtended

    ''' <summary>
    ''' Maps the wrapped book's active sheet to the wrapper with the same Name, or Nothing if the
    ''' collection has no such wrapper.
    ''' </summary>
    Public ReadOnly Property ActiveWorksheet As IWorksheet Implements IWorkbook.ActiveWorksheet
        Get
            Dim activeSheet As IWorksheet = _underlyingBook.ActiveWorksheet
            Dim activeName As String = activeSheet.Name
            For Each tSheet As WorksheetExtended In _mySheets
                If tSheet.Name = activeName Then Return tSheet
            Next
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Unlike ActiveWorksheet, this returns the wrapped book's sheet object without looking up a
    ''' wrapper.
    ''' </summary>
    Public ReadOnly Property ActiveSheet As ISheet Implements IWorkbook.ActiveSheet
        Get
            Return _underlyingBook.ActiveSheet
        End Get
    End Property

    Public Sub Close() Implements IWorkbook.Close, IWorkbookExtended.Close
        _underlyingBook.Close()
    End Sub

    Public ReadOnly Property Colors As IColors Implements IWorkbook.Colors
        Get
            Return _underlyingBook.Colors
        End Get
    End Property

    Public ReadOnly Property Date1904 As Boolean Implements IWorkbook.Date1904
        Get
            Return _underlyingBook.Date1904
        End Get
    End Property

    Public Function DateTimeToNumber(dateTime As Date) As Double Implements IWorkbook.DateTimeToNumber, IWorkbookExtended.DateTimeToNumber
        Return _underlyingBook.DateTimeToNumber(dateTime)
    End Function

    Public Property DisplayDrawingObjects As DisplayDrawingObjects Implements IWorkbook.DisplayDrawingObjects
        Get
            Return _underlyingBook.DisplayDrawingObjects
        End Get
        Set(value As DisplayDrawingObjects)
            _underlyingBook.DisplayDrawingObjects = value
        End Set
    End Property

    Public ReadOnly Property FileFormat As FileFormat Implements IWorkbook.FileFormat
        Get
            Return _underlyingBook.FileFormat
        End Get
    End Property

    Public Property FullName As String Implements IWorkbook.FullName
        Get
            Return _underlyingBook.FullName
        End Get
        Set(value As String)
            _underlyingBook.FullName = value
        End Set
    End Property

    Public Function GetDataSet(flags As SpreadsheetGear.Data.GetDataFlags) As DataSet Implements IWorkbook.GetDataSet, IWorkbookExtended.GetDataSet
        Return _underlyingBook.GetDataSet(flags)
    End Function

    Public Function GetDataSet(reference As String, flags As SpreadsheetGear.Data.GetDataFlags) As DataSet Implements IWorkbook.GetDataSet, IWorkbookExtended.GetDataSet
        Return _underlyingBook.GetDataSet(reference, flags)
    End Function

    Public Property IsModified As Boolean Implements IWorkbook.IsModified
        Get
            Return _underlyingBook.IsModified
        End Get
        Set(value As Boolean)
            _underlyingBook.IsModified = value
        End Set
    End Property

    Public ReadOnly Property Name As String Implements IWorkbook.Name
        Get
            Return _underlyingBook.Name
        End Get
    End Property

    Public Function NumberToDateTime(number As Double) As Date Implements IWorkbook.NumberToDateTime, IWorkbookExtended.NumberToDateTime
        Return _underlyingBook.NumberToDateTime(number)
    End Function

    Public Property PrecisionAsDisplayed As Boolean Implements IWorkbook.PrecisionAsDisplayed
        Get
            Return _underlyingBook.PrecisionAsDisplayed
        End Get
        Set(value As Boolean)
            _underlyingBook.PrecisionAsDisplayed = value
        End Set
    End Property

    Public Sub Protect(password As String, protectStructure As Boolean, protectWindows As Boolean) Implements IWorkbook.Protect, IWorkbookExtended.Protect
        _underlyingBook.Protect(password, protectStructure, protectWindows)
    End Sub

    Public Property ProtectStructure As Boolean Implements IWorkbook.ProtectStructure
        Get
            Return _underlyingBook.ProtectStructure
        End Get
        Set(value As Boolean)
            _underlyingBook.ProtectStructure = value
        End Set
    End Property

    Public Property ProtectWindows As Boolean Implements IWorkbook.ProtectWindows
        Get
            Return _underlyingBook.ProtectWindows
        End Get
        Set(value As Boolean)
            _underlyingBook.ProtectWindows = value
        End Set
    End Property

    Public Property ReadOnlyRecommended As Boolean Implements IWorkbook.ReadOnlyRecommended
        Get
            Return _underlyingBook.ReadOnlyRecommended
        End Get
        Set(value As Boolean)
            _underlyingBook.ReadOnlyRecommended = value
        End Set
    End Property

    ''' <summary>
    ''' Fills IWorkbook.Save, since the name Save is taken by the Boolean-returning extended Save;
    ''' it saves in place without reading or setting _savedBefore.
    ''' </summary>
    Public Sub SaveStandard() Implements IWorkbook.Save, IWorkbookExtended.SaveStandard
        _underlyingBook.Save()
    End Sub

    Public Sub SaveAs(filename As String, fileFormat As FileFormat) Implements IWorkbook.SaveAs, IWorkbookExtended.SaveAs
        _underlyingBook.SaveAs(filename, fileFormat)
    End Sub

    Public Sub SaveAs(filename As String, fileFormat As FileFormat, password As String) Implements IWorkbook.SaveAs, IWorkbookExtended.SaveAs
        _underlyingBook.SaveAs(filename, fileFormat, password)
    End Sub

    Public Property SaveLinkValues As Boolean Implements IWorkbook.SaveLinkValues
        Get
            Return _underlyingBook.SaveLinkValues
        End Get
        Set(value As Boolean)
            _underlyingBook.SaveLinkValues = value
        End Set
    End Property

    Public Function SaveToMemory(fileFormat As FileFormat) As Byte() Implements IWorkbook.SaveToMemory, IWorkbookExtended.SaveToMemory
        Return _underlyingBook.SaveToMemory(fileFormat)
    End Function

    Public Function SaveToMemory(fileFormat As FileFormat, password As String) As Byte() Implements IWorkbook.SaveToMemory, IWorkbookExtended.SaveToMemory
        Return _underlyingBook.SaveToMemory(fileFormat, password)
    End Function

    Public Function SaveToStream(fileFormat As FileFormat) As Stream Implements IWorkbook.SaveToStream, IWorkbookExtended.SaveToStream
        Return _underlyingBook.SaveToStream(fileFormat)
    End Function

    Public Sub SaveToStream(stream As Stream, fileFormat As FileFormat) Implements IWorkbook.SaveToStream, IWorkbookExtended.SaveToStream
        _underlyingBook.SaveToStream(stream, fileFormat)
    End Sub

    Public Sub SaveToStream(stream As Stream, fileFormat As FileFormat, password As String) Implements IWorkbook.SaveToStream, IWorkbookExtended.SaveToStream
        _underlyingBook.SaveToStream(stream, fileFormat, password)
    End Sub

    Public ReadOnly Property Sheets As ISheets Implements IWorkbook.Sheets
        Get
            Return _underlyingBook.Sheets
        End Get
    End Property

    Public ReadOnly Property Theme As Themes.ITheme Implements IWorkbook.Theme
        Get
            Return _underlyingBook.Theme
        End Get
    End Property

    Public Sub Unprotect(password As String) Implements IWorkbook.Unprotect, IWorkbookExtended.Unprotect
        _underlyingBook.Unprotect(password)
    End Sub

    Public Property UpdateLinks As UpdateLinks Implements IWorkbook.UpdateLinks
        Get
            Return _underlyingBook.UpdateLinks
        End Get
        Set(value As UpdateLinks)
            _underlyingBook.UpdateLinks = value
        End Set
    End Property

    Public ReadOnly Property WindowInfo As IWorkbookWindowInfo Implements IWorkbook.WindowInfo
        Get
            Return _underlyingBook.WindowInfo
        End Get
    End Property

    Public ReadOnly Property WriteReserved As Boolean Implements IWorkbook.WriteReserved
        Get
            Return _underlyingBook.WriteReserved
        End Get
    End Property

    Public ReadOnly Property WriteReservedBy As String Implements IWorkbook.WriteReservedBy
        Get
            Return _underlyingBook.WriteReservedBy
        End Get
    End Property

    Public ReadOnly Property IconSets As IIconSets Implements IWorkbook.IconSets
        Get
            Return _underlyingBook.IconSets
        End Get
    End Property

    Public ReadOnly Property WindowInfos As IWorkbookWindowInfos Implements IWorkbook.WindowInfos
        Get
            Return _underlyingBook.WindowInfos
        End Get
    End Property

    Public ReadOnly Property IsDisposed As Boolean Implements IWorkbook.IsDisposed
        Get
            Return _underlyingBook.IsDisposed
        End Get
    End Property

    Public ReadOnly Property ActiveChartSheet As IChartSheet Implements IWorkbook.ActiveChartSheet
        Get
            Return _underlyingBook.ActiveChartSheet
        End Get
    End Property

    Public ReadOnly Property ChartSheets As IChartSheets Implements IWorkbook.ChartSheets
        Get
            Return _underlyingBook.ChartSheets
        End Get
    End Property

    Public ReadOnly Property BuiltinDocumentProperties As IBuiltinDocumentProperties Implements IWorkbook.BuiltinDocumentProperties
        Get
            Return _underlyingBook.BuiltinDocumentProperties
        End Get
    End Property

    Public ReadOnly Property CustomDocumentProperties As IDocumentProperties Implements IWorkbook.CustomDocumentProperties
        Get
            Return _underlyingBook.CustomDocumentProperties
        End Get
    End Property

    Public ReadOnly Property Factory As IFactory Implements IFactoryChild.Factory
        Get
            Return _underlyingBook.Factory
        End Get
    End Property

    ''' <summary>
    ''' The template book passed to the constructor; every pass-through member reads or writes it.
    ''' </summary>
    Private _underlyingBook As IWorkbook

    ''' <summary>
    ''' Short-name lookup is handled entirely by the sheet collection.
    ''' </summary>
    Public Function GetShortNameEquiv(FullName As String) As String Implements IWorkbookExtended.GetShortNameEquiv
        Return _mySheets.GetShortNameEquiv(FullName)
    End Function

End Class
