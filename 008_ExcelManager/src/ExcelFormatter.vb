' Wraps one Excel application and the workbook currently being built behind IExcelFormatter. It
' opens the book, with a shell fallback and optional conversion to binary XLSB. It unwraps
' N-function formulas on input sheets, formats sheets, adds VBA modules, cell comments, buttons
' and document info, and protects, saves and quits. The constructor must run first: it records
' whether Excel responds, switches an instance that has visible windows to manual calculation, and
' turns screen updating, alerts and interaction off. Save therefore forces a full recalculation
' before writing. The Workbook property, set by OpenedBookInExcel, is the shared target of most
' instance methods, and failures mostly go to Telemetry instead of being thrown.
Imports System.Runtime.InteropServices
Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums
Imports FenbeRo

Public Class ExcelFormatter
    Implements IExcelFormatter

    ''' <summary>
    ''' Backing store for the Workbook property; replaced by OpenedBookInExcel and cleared by
    ''' GetPathSaveAndQuit after the book is closed.
    ''' </summary>
    Private _workbook As Workbook
    ''' <summary>
    ''' The Excel instance passed to the constructor; Calculate, Show, setXLUpdate,
    ''' hideGridlinesOneSheet, tryOpen calls and quitting all act on it.
    ''' </summary>
    Private _xlAppRef As Application
    ''' <summary>
    ''' Calculation mode Excel had before tryOnceToSetExcelToManualCalc switched it to manual.
    ''' </summary>
    Private _oldCalc As XlCalculation
    ''' <summary>
    ''' Mirrors the last updating state successfully pushed to Excel by TrySetUpdatingOn; it starts
    ''' True because Excel is assumed to be updating before the constructor turns it off.
    ''' </summary>
    Private _updatingOn As Boolean
    ''' <summary>
    ''' Set to False in the constructor, so the close, release and quit branches of
    ''' GetPathSaveAndQuit run only if this value is changed there.
    ''' </summary>
    Private ReadOnly _closeExcel As Boolean

#Region "IExcelFormatter properties"
    ''' <summary>
    ''' Private implementation of the interface property, so callers reach the workbook only through
    ''' IExcelFormatter.
    ''' </summary>
    Private Property Workbook As Workbook Implements IExcelFormatter.Workbook
        Get
            Return _workbook
        End Get
        Set(value As Workbook)
            _workbook = value
        End Set
    End Property
#End Region ' IExcelFormatter.Workbook

#Region "Kill Excel"
    ''' <summary>
    ''' Win32 SendMessage from User32, used only by killExcelProcess to message Excel's main window
    ''' after Quit.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("User32", EntryPoint:="SendMessage", SetLastError:=True)>
    Private Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As Integer, lParam As IntPtr) As Integer

    End Function

    ''' <summary>
    ''' Takes the window handle as an Integer because that is how Application.Hwnd is read in
    ''' GetPathSaveAndQuit.
    ''' </summary>
    Private Shared Sub killExcelProcess(windowNumber As Integer)
        SendMessage(New IntPtr(windowNumber), &H10, 0, IntPtr.Zero)
    End Sub
#End Region ' KillExcel

#Region "IGBXFormatter functions"

#Region "ScrubNFunctionsFromInputs"
    ''' <summary>
    ''' Walks every sheet but acts only on worksheets classed as input sheets by SheetGroupLink,
    ''' plus the one named InpC. Chart sheets fail the TryCast and are skipped.
    ''' </summary>
    Public Sub ScrubNFunctionsFromInputs() Implements IExcelFormatter.ScrubNFunctionsFromInputs
        Dim tSheets As Sheets = ExcelTrier.tryGetworksheets(Workbook, False)
        If tSheets Is Nothing Then
            FenbeRo.Telemetry.SubmitIssue("Could Not scrub the N functions From inputs", Nothing)
            Return
        End If

        For Each sheetObject As Object In tSheets
            Dim tSheet = TryCast(sheetObject, Worksheet)
            If tSheet Is Nothing Then
                Continue For
            End If
            If (SheetGroupLink.ModelMakerSheetType(tSheet) = MMSheetType.InputSheet) OrElse (tSheet.Name = "InpC") Then
                stripNFormulaWrappers(tSheet)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Wraps any failure to assign the formula in a CalmetoReportException that carries the formula
    ''' text, so the message shows which formula Excel rejected.
    ''' </summary>
    Private Shared Sub setFormula(tCell As Range, newFormula As String)
        Try
            tCell.Formula = newFormula
        Catch ex As Exception
            Throw New CalmetoReportException("The formula " & newFormula & " is not valid")
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites each formula cell whose unwrapped form differs from what is stored. Leading and
    ''' trailing '=' characters and surrounding spaces are trimmed before FormulaInserter unwraps
    ''' the N function, pivot-table markers are replaced, and a single '=' is put back. Cells whose
    ''' text comes back unchanged are not written, which avoids needless COM writes and
    ''' recalculation.
    ''' </summary>
    Private Sub stripNFormulaWrappers(tSheetToStripFrom As Worksheet)
        If Not (tSheetToStripFrom Is Nothing) Then
            Dim tSourceRange As Range

            Try
                ' The wrapped inputs are formulas (=ExcelLink("...")). SpecialCells raises an error
                ' when the sheet has no formula cells. The sheet is then left as it is.
                tSourceRange = tSheetToStripFrom.Cells.SpecialCells(XlCellType.xlCellTypeFormulas)
            Catch ex As Exception
                Return
            End Try

            ' Using disposes the NetOffice wrapper of the formula-cell range once every cell has
            ' been visited.
            Using tSourceRange
                For Each tCell As Range In tSourceRange.Cells
                    Dim originalFormula As String = CStr(tCell.Formula)
                    Dim unwrappedFormula As String = ReplacePivotTableName(FormulaInserter.UnwrapFromNFunction(originalFormula.Trim(New Char() {"="c}).Trim))
                    If Not unwrappedFormula.StartsWith("=") Then
                        unwrappedFormula = "=" & unwrappedFormula
                    End If

                    ' Compares against the untrimmed original, so a formula already in final form
                    ' keeps its stored text.
                    If Not (originalFormula = unwrappedFormula) Then
                        setFormula(tCell, unwrappedFormula)
                    End If
                Next tCell

            End Using
        End If
    End Sub

    ''' <summary>
    ''' Replaces only the first quoted PIVOTTABLEAT( marker with the bare name inside it. InStr
    ''' positions are 1-based while Substring is 0-based, which is where the offsets come from. For
    ''' "PIVOTTABLEAT(Sales)" in quotes, the opening quote is at 1 and the closing quote at 21, so
    ''' pivotTableCharStart is 13. Substring(14, 5) gives Sales, and the result is Sales with the
    ''' quotes, marker and closing parenthesis removed. Input with no marker, or no closing quote,
    ''' is returned unchanged.
    ''' </summary>
    Private Shared Function ReplacePivotTableName(fn As String) As String
        Dim PivotTableAt As Integer = InStr(fn, """PIVOTTABLEAT(")

        If PivotTableAt <= 0 Then
            Return fn
        End If

        Dim firstMarkAfterPivotTableAt As Integer = InStr(PivotTableAt + 1, fn, """")

        If firstMarkAfterPivotTableAt <= 0 Then
            Return fn
        End If

        Dim pivotTableCharStart As Integer = PivotTableAt + Len("PIVOTTABLEAT")
        ' The length subtracts 3 rather than 2 so that the character just before the closing
        ' quote, the ')' of the marker, is left out of the name.
        Dim pivotTableName As String = fn.Substring(pivotTableCharStart + 1, firstMarkAfterPivotTableAt - pivotTableCharStart - 3)

        Return fn.Substring(0, PivotTableAt - 1) & pivotTableName & fn.Substring(firstMarkAfterPivotTableAt)

    End Function ' replacePivotTableName

#End Region ' ScrubNFunctionsFromInputs

#Region "Save Book"
    ''' <summary>
    ''' Convenience overload that saves the formatter's own workbook.
    ''' </summary>
    Private Function Save(setPassword As Boolean, password As String) As Boolean Implements IExcelFormatter.Save
        Return Save(Workbook, setPassword, password)
    End Function

    ''' <summary>
    ''' Recalculates fully before saving, because the constructor leaves Excel in manual calculation
    ''' and the saved values would otherwise be stale. Protects first when asked, then saves.
    ''' Returns False only when the save itself fails. Afterwards it tries to leave the first sheet
    ''' active with A1 selected; COM errors from that cosmetic step are ignored and still count as
    ''' success.
    ''' </summary>
    Private Function Save(fileToSave As Workbook, setPassword As Boolean, password As String) As Boolean Implements IExcelFormatter.Save
        If fileToSave Is Nothing Then
            Throw New ArgumentNullException("fileToSave")
        End If

        Calculate()

        If setPassword Then
            ProtectBook(password)
        End If

        If Not ExcelTrier.tryExcelAction(Sub() fileToSave.Save(), True, False) Then
            Return False
        End If

        Dim tSheets As Sheets = ExcelTrier.tryGetworksheets(fileToSave, False)
        If tSheets Is Nothing Then
            FenbeRo.Telemetry.SubmitIssue("Could not move to the first cell in the workbook", Nothing)
        Else
            Try
                ' Item(1) is the first sheet by index; a cast failure there would not be a
                ' COMException, so only Excel-side errors are absorbed below.
                Dim tsheet = DirectCast(tSheets.Item(1), Worksheet)
                tsheet.Select()
                tsheet.Activate()
                Dim selectCell = tsheet.Range("A1")
                selectCell.Select()
                selectCell.Activate()
                selectCell.Show()
            Catch ex As COMException
                ' do nothing - this is OK
            End Try
        End If
        Return True
    End Function
#End Region ' Save Book

#Region "Grouping"
    ''' <summary>
    ''' Applies the outline settings to every worksheet and reports through Telemetry if the helper
    ''' signals failure.
    ''' </summary>
    Public Sub GroupingButtonsAtTop() Implements IExcelFormatter.GroupingButtonsAtTop
        If Not ExcelTrier.applyActionToEachWorksheet(Workbook, True, AddressOf privGroupButtonsAtTop, False) Then
            FenbeRo.Telemetry.SubmitIssue("Cannot put the grouping buttons at the top", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Turning AutomaticStyles off and putting summaries above and to the left places the group
    ''' expand and collapse buttons at the top of row groups and at the left of column groups.
    ''' </summary>
    Private Shared Sub privGroupButtonsAtTop(tSheet As Worksheet)
        If Not (tSheet Is Nothing) Then
            With tSheet.Outline

                .AutomaticStyles = False
                .SummaryRow = XlSummaryRow.xlSummaryAbove
                .SummaryColumn = XlSummaryColumn.xlSummaryOnLeft

            End With
        End If
    End Sub

#End Region ' Grouping

#Region "Calculate"
    ''' <summary>
    ''' CalculateFullRebuild rebuilds the dependency tree and recalculates every open workbook, not
    ''' just this one. A COM error, such as Excel being busy, is swallowed, so the caller may save
    ''' without the recalculation having happened.
    ''' </summary>
    Public Sub Calculate() Implements IExcelFormatter.Calculate
        Try
            _xlAppRef.CalculateFullRebuild()
        Catch ex As COMException
            ' do nothing
        End Try
    End Sub

#End Region ' Calculate

#Region "Protect"

    ''' <summary>
    ''' Protects every worksheet with the password first; the workbook structure is protected with
    ''' the same password only when the per-sheet pass reports success.
    ''' </summary>
    Public Sub ProtectBook(pWord As String) Implements IExcelFormatter.ProtectBook

        If Not ExcelTrier.applyActionToEachWorksheet(Workbook, True, Sub(pSheet) pSheet.Protect(pWord), False) Then
            FenbeRo.Telemetry.SubmitIssue("Cannot protect the workbook", Nothing)
        Else
            Workbook.Protect(pWord)
        End If

    End Sub
#End Region '  Protect

#Region "ShowExcel"
    ''' <summary>
    ''' Visibility alone would still show a frozen window while ScreenUpdating is off, so both flags
    ''' are set.
    ''' </summary>
    Private Shared Sub tryShowExcel(xlApp As Application)
        xlApp.ScreenUpdating = True
        xlApp.Visible = True
    End Sub

    Public Sub Show(askUserIfCantShow As Boolean) Implements IExcelFormatter.Show

        ' The ExcelTrier result is discarded, so a failure to show Excel is not reported to the
        ' caller.
        ExcelTrier.tryExcelAction(Sub() tryShowExcel(_xlAppRef), askUserIfCantShow, False)
    End Sub


#End Region ' ShowExcel

#Region "Open Book"


    ''' <summary>
    ''' Opens the file in the given Excel instance. Any exception is reported to Telemetry with its
    ''' message and turned into Nothing, so OpenedBookInExcel can fall back to the shell. A missing
    ''' application is a programming error and throws instead.
    ''' </summary>
    Public Shared Function tryOpen(xlApp As Application, fileName As String) As Workbook
        If xlApp Is Nothing Then
            Throw New ArgumentNullException(NameOf(xlApp))
        End If

        Try
            Return xlApp.Workbooks.Open(fileName)
        Catch ex As Exception
            Telemetry.SubmitIssue("Could not open the book " & fileName & " because " & ex.Message, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a cloud URL from Workbook.FullName to a file under a local OneDrive folder. For each
    ''' OneDrive environment variable that names an existing folder, the URL path is split on '/'
    ''' and leading segments are dropped one at a time until root plus the remaining segments is a
    ''' real file. A path like /personal/x/Documents/Book.xlsx tries
    ''' \personal\x\Documents\Book.xlsx, then personal\x\Documents\Book.xlsx, and so on down to
    ''' Book.xlsx. A local file URI is returned as given, and a string that is not an absolute URI
    ''' throws inside the Try and is also returned as given.
    ''' </summary>
    Public Shared Function GetFileLocalPath(rawPath As String) As String
        Try
            Dim uri As Uri = New Uri(rawPath)
            If uri.IsFile Then
                Return rawPath
            End If

            ' If no candidate exists, the last path tried, or an empty string when no OneDrive
            ' root folder exists, is what the method returns.
            Dim localPath As String = String.Empty

            Dim OneDriveRootPaths As List(Of String) = New List(Of String) From {"OneDriveCommercial", "OneDrive", "onedrive"}
            For Each ODRoot In OneDriveRootPaths
                Dim oneDriveLocalRoot As String = Environment.GetEnvironmentVariable(ODRoot)
                If Not String.IsNullOrEmpty(oneDriveLocalRoot) AndAlso System.IO.Directory.Exists(oneDriveLocalRoot) Then
                    Dim parts As Queue(Of String) = New Queue(Of String)(uri.LocalPath.Split(New Char() {"/"c}))
                    Dim bf As Boolean
                    Do
                        Dim subPath As String = String.Join("\", parts)
                        ' The first joined path begins with '\' because the URL path begins with
                        ' '/', so no extra separator is added in that case.
                        If oneDriveLocalRoot.EndsWith("\") OrElse subPath.StartsWith("\") Then
                            localPath = String.Format("{0}{1}", oneDriveLocalRoot, subPath)
                        Else
                            localPath = oneDriveLocalRoot & "\" & subPath
                        End If

                        If System.IO.File.Exists(localPath) Then
                            Return localPath
                        End If

                        parts.Dequeue()
                        ' Stops once every segment has been dropped; the last path tried is root
                        ' plus the file name alone.
                        bf = (Not (parts Is Nothing) AndAlso parts.Count > 0)
                    Loop While bf
                End If
            Next

            Return localPath
        Catch ex As Exception
            Return rawPath
        End Try
    End Function

    ''' <summary>
    ''' Returns the name unchanged when it is free; otherwise it tries base_1.ext up to
    ''' base_100.ext. For example, Model.xlsb and Model_1.xlsb existing gives Model_2.xlsb. If all
    ''' hundred are taken, count reaches 101, the user is told, and the original name is returned.
    ''' </summary>
    Private Shared Function getUniqueName(originalName As String) As String
        If Not System.IO.File.Exists(originalName) Then
            Return originalName
        End If

        Dim count As Integer = 1
        Dim extension As String = System.IO.Path.GetExtension(originalName)
        Dim baseName As String = originalName.Substring(0, originalName.Length - extension.Length)
        Dim foundFreeName As Boolean = False
        Dim testName As String
        Do
            testName = baseName & "_" & CStr(count) & extension
            If System.IO.File.Exists(testName) Then
                count += 1
            Else
                foundFreeName = True
            End If
        Loop Until foundFreeName OrElse (count > 100)

        If Not foundFreeName Then
            MsgBox("There was a problem finding an unused name for the binary workbook.", vbCritical)
            Return originalName
        End If

        Return testName
    End Function

    ''' <summary>
    ''' Converts the book to binary XLSB: it resolves the local path, saves a copy under a free
    ''' .xlsb name, closes the original without saving, deletes the old file, and reopens the new
    ''' one. A book that already has the .xlsb extension is left alone and counts as success. The
    ''' reopen passes False for conversion, so it cannot recurse.
    ''' </summary>
    Private Function tryConvertToXLSB(pWorkbook As Workbook) As Boolean
        Dim ChangedName As String = ExcelTrier.tryExcelFunction(Function() pWorkbook.FullName, True, False)

        ' An empty FullName means Excel could not be reached, for instance while busy or syncing,
        ' so nothing is converted.
        If String.IsNullOrEmpty(ChangedName) Then
            MsgBox("There was a problem accessing Excel. It may be because Excel is busy or it may be because of OneDrive synchronisation. We recommend you wait a minute and then try again.", MsgBoxStyle.Exclamation)
            Return False
        End If

        Dim currentLocalPath As String = GetFileLocalPath(ChangedName)
        Dim newName As String = System.IO.Path.ChangeExtension(currentLocalPath, ".xlsb")

        If newName = currentLocalPath Then

            Return True
        End If

        newName = getUniqueName(newName)

        If Not tryToSaveAsXLSB(newName, pWorkbook) Then
            Return False
        End If

        ' The book must be closed before its file can be deleted, and False discards any unsaved
        ' changes because the XLSB copy has already been written.
        pWorkbook.Close(False)

        tryToDeleteFile(currentLocalPath)

        Return OpenedBookInExcel(newName, False)
    End Function

    ''' <summary>
    ''' A failed delete is only reported; the conversion still goes on to reopen the new file.
    ''' </summary>
    Private Shared Sub tryToDeleteFile(oldName As String)
        Try
            System.IO.File.Delete(oldName)
        Catch ex As Exception
            Telemetry.SubmitException(ex, oldName)
        End Try
    End Sub

    ''' <summary>
    ''' xlExcel12 is the binary XLSB format. On failure the problem goes to Telemetry and a message
    ''' box, and False stops the conversion before anything is closed or deleted.
    ''' </summary>
    Private Shared Function tryToSaveAsXLSB(newName As String, pWorkbook As Workbook) As Boolean

        If ExcelTrier.tryExcelAction(Sub() pWorkbook.SaveAs(newName, XlFileFormat.xlExcel12), True, False) Then
            Return True
        Else
            FenbeRo.Telemetry.SubmitIssue("Could not save the file " & newName, Nothing)
            MsgBox("There was a problem saving the model as an XLSB file. This may be because of file or directory permissions.", MsgBoxStyle.Exclamation, "Calmeto")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tries the shared Excel instance first, then a shell-based open. Workbook is set by whichever
    ''' succeeds, and it stays Nothing when both fail, so later instance calls have no target.
    ''' Returns the conversion result when conversion is requested.
    ''' </summary>
    Public Function OpenedBookInExcel(xlFile As String, convertToXLSB As Boolean) As Boolean Implements IExcelFormatter.OpenedBookInExcel
        Workbook = tryOpen(_xlAppRef, xlFile)

        If Workbook Is Nothing Then
            Workbook = openUsingShell(xlFile)
            If Workbook Is Nothing Then
                Return False
            End If
        End If

        If convertToXLSB Then
            Return tryConvertToXLSB(Workbook)
        End If

        Return True
    End Function

#End Region '  Open and Set Protection Level

#Region "UpdatingOff"
    Public ReadOnly Property UpdatingOn As Boolean Implements IExcelFormatter.UpdatingOn
        Get
            Return _updatingOn
        End Get
    End Property

    ''' <summary>
    ''' Pushes the three updating flags to Excel and records the new state only on success, so
    ''' UpdatingOn never reports a state Excel did not accept. Returns False at once when there is
    ''' no application.
    ''' </summary>
    Public Function TrySetUpdatingOn(value As Boolean, askUserIfExcelBusy As Boolean) As Boolean Implements IExcelFormatter.TrySetUpdatingOn
        If _xlAppRef Is Nothing Then
            Return False
        End If

        If ExcelTrier.tryExcelAction(Sub() setXLUpdate(value), askUserIfExcelBusy, False) Then
            _updatingOn = value
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Alerts and user interaction are toggled together with screen updating, so while off, Excel
    ''' neither redraws, shows prompts, nor accepts input.
    ''' </summary>
    Private Sub setXLUpdate(value As Boolean)
        With _xlAppRef
            .ScreenUpdating = value
            .DisplayAlerts = value
            .Interactive = value
        End With
    End Sub

#End Region ' updating off

#Region "formatting code that isalso in templates"
#Region "Hide gridlines"
    ''' <summary>
    ''' Failures are neither reported nor returned here, unlike the grouping and protection passes.
    ''' </summary>
    Public Sub HideGridlines() Implements IExcelFormatter.HideGridlines
        ExcelTrier.applyActionToEachWorksheet(Workbook, False, AddressOf hideGridlinesOneSheet, False)
    End Sub

    ''' <summary>
    ''' DisplayGridlines belongs to the window, not the sheet, so each sheet is activated first to
    ''' make ActiveWindow show it.
    ''' </summary>
    Private Sub hideGridlinesOneSheet(tSheet As Worksheet)
        If Not (tSheet Is Nothing) Then
            tSheet.Activate()
            ExcelTrier.tryExcelAction(Sub() _xlAppRef.ActiveWindow.DisplayGridlines = False, False, False)
        End If
    End Sub
#End Region 'hide gridlines
#Region "AddVBA code"
    ''' <summary>
    ''' Alias of AddVBACode for the optimisation module file.
    ''' </summary>
    Public Function AddOptimisationCode(OptimisationFile As String) As Boolean Implements IExcelFormatter.AddOptimisationCode
        Return AddVBACode(OptimisationFile)
    End Function

    ''' <summary>
    ''' Imports a VBA module file into the workbook's project and then makes sure the book is saved
    ''' in a format that keeps macros. Returns False when the file is missing or the import raises a
    ''' COM error, for example when access to the VBA project is not allowed. Once the import
    ''' succeeds it returns True even if the later save fails; that failure only produces a message
    ''' box.
    ''' </summary>
    Public Function AddVBACode(FileNameOfModuleToAdd As String) As Boolean Implements IExcelFormatter.AddVBACode

        If Not IO.File.Exists(FileNameOfModuleToAdd) Then
            Return False
        End If

        Dim vbaProj As NetOffice.VBIDEApi.VBProject
        Dim vbcoms As NetOffice.VBIDEApi.VBComponents

        Try
            vbaProj = Workbook.VBProject
            vbcoms = vbaProj.VBComponents
            vbcoms.Import(FileNameOfModuleToAdd)
        Catch ex As COMException
            Return False
        Finally
            ' The NetOffice wrappers are disposed even when the import fails, which releases the
            ' COM references to the VBA project.
            If vbaProj IsNot Nothing Then
                vbaProj.Dispose()
            End If

            If vbcoms IsNot Nothing Then
                vbcoms.Dispose()
            End If
        End Try

        Select Case (Workbook.FileFormat)
            ' Binary XLSB, macro-enabled XLSM and legacy XLS can already hold macros, so a plain
            ' Save is enough.
            Case XlFileFormat.xlExcel12, XlFileFormat.xlOpenXMLWorkbookMacroEnabled, XlFileFormat.xlExcel8
                If ExcelTrier.tryExcelAction(Sub() Workbook.Save(), False, False) Then
                    ' all OK
                Else
                    MsgBox("Could not save the file as an XLSM file", vbCritical, "Calmeto")
                End If
            Case Else
                ' Any other format, such as XLSX, would lose the module, so the book is saved as
                ' an .xlsm beside the original; Workbook then refers to the new file.
                Dim xlsmName As String = IO.Path.ChangeExtension(Workbook.FullName, ".xlsm")
                If Not ExcelTrier.tryExcelAction(Sub() Workbook.SaveAs(xlsmName, XlFileFormat.xlOpenXMLWorkbookMacroEnabled), False, False) Then
                    ' couldn't SaveAs
                    MsgBox("Could not save the file as an XLSM file", vbCritical, "Calmeto")
                End If
        End Select

        Return True
    End Function

#End Region ' AddVBA code

#Region "Format Range As Table"
    ''' <summary>
    ''' xlYes tells Excel the first row of the range holds the headers. The columns are autofitted
    ''' after the style is applied, so widths suit the styled table.
    ''' </summary>
    Public Sub FormatRangeAsTable(SourceRange As Range, TableName As String, TableStyleName As String) Implements IExcelFormatter.FormatRangeAsTable
        If SourceRange Is Nothing Then
            Throw New ArgumentNullException("SourceRange")
        End If

        Using newTable = SourceRange.Worksheet.ListObjects.Add(XlListObjectSourceType.xlSrcRange, SourceRange, Type.Missing, XlYesNoGuess.xlYes, Type.Missing)
            newTable.Name = TableName
            newTable.TableStyle = TableStyleName
            SourceRange.Columns.AutoFit()
        End Using
    End Sub
#End Region ' format range as table

#Region "MarkSheetAsPowerBISheetType"
    ''' <summary>
    ''' Tags the sheet that contains the range as a Power BI sheet; returns whether ExcelTrier
    ''' managed the action.
    ''' </summary>
    Public Function MarkSheetAsPowerBISheetType(SourceRange As Range) As Boolean Implements IExcelFormatter.MarkSheetAsPowerBISheetType
        Return ExcelTrier.tryExcelAction(Sub() tryOnceMarkSheetAsPowerBISheetType(SourceRange), True, False)
    End Function

    ''' <summary>
    ''' Stores the sheet type as a worksheet custom property named MMSheetType.
    ''' </summary>
    Private Shared Sub tryOnceMarkSheetAsPowerBISheetType(SourceRange As Range)
        Using tProps As CustomProperties = SourceRange.Worksheet.CustomProperties
            tProps.Add("MMSheetType", MMSheetType.PowerBISheet)
        End Using
    End Sub
#End Region ' MarkSheetAsPowerBISheetType

#Region "autofiting"
    Public Sub AutoFitColumns(columnsToAutoFit As List(Of Integer), minWidth As Double) Implements IExcelFormatter.AutoFitColumns
        privAutoFitColumns(Workbook, columnsToAutoFit, minWidth)
    End Sub

    ''' <summary>
    ''' Runs the per-sheet fit over every worksheet and reports to Telemetry if the helper signals
    ''' failure.
    ''' </summary>
    Private Shared Sub privAutoFitColumns(workbookToAutoFit As Workbook, columnsToAutoFit As List(Of Integer), minWidth As Double)
        If Not ExcelTrier.applyActionToEachWorksheet(workbookToAutoFit, False, Sub(pSheet As Worksheet) privAutoFitColumnsOneSheet(pSheet, columnsToAutoFit, minWidth), False) Then
            FenbeRo.Telemetry.SubmitIssue("Cannot auto fit the columns", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Only input, results and calculation sheets are resized; every other sheet type keeps its
    ''' widths.
    ''' </summary>
    Private Shared Sub privAutoFitColumnsOneSheet(tSheet As Worksheet, columnsToAutoFit As List(Of Integer), minWidth As Double)
        Select Case SheetGroupLink.ModelMakerSheetType(tSheet)
            Case MMSheetType.InputSheet, MMSheetType.ResultsSheet, MMSheetType.CalculationSheet
                autoFitSheet(tSheet, columnsToAutoFit, minWidth)
            Case Else
                ' not to be autofitted
        End Select
    End Sub

    ''' <summary>
    ''' Fits each requested column except column 1, then every column to the right of the rightmost
    ''' one requested, up to the sheet's last used column. With columns {1, 3, 5} and a last cell in
    ''' column 8, it fits 3 and 5, then 6 to 8. An empty list leaves rightmostColumn at 0, so every
    ''' column from 1 onward is fitted.
    ''' </summary>
    Private Shared Sub autoFitSheet(tSheet As Worksheet, columnsToAutoFit As List(Of Integer), minWidth As Double)
        Dim rightmostColumn As Integer
        For Each colNum As Integer In columnsToAutoFit
            If colNum <> 1 Then
                fitCol(tSheet, colNum, minWidth)
                If colNum > rightmostColumn Then
                    rightmostColumn = colNum
                End If
            End If
        Next

        autoFitColsToRight(tSheet, rightmostColumn + 1, minWidth)
    End Sub

    ''' <summary>
    ''' The last cell found by SpecialCells bounds the loop. When leftColumn lies beyond it, no
    ''' column is fitted, and when the lookup fails nothing is done.
    ''' </summary>
    Private Shared Sub autoFitColsToRight(tSheet As Worksheet, leftColumn As Integer, minWidth As Double)
        Dim finalColumnToAutoFit As Integer? = ExcelTrier.tryExcelFunction(Function() tSheet.Cells.SpecialCells(XlCellType.xlCellTypeLastCell).Column, False, False)
        If finalColumnToAutoFit.HasValue Then
            For colNumber = leftColumn To finalColumnToAutoFit.GetValueOrDefault
                fitCol(tSheet, colNumber, minWidth)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Autofits the whole column, then widens it to minWidth if the fitted width is smaller. A
    ''' width that cannot be converted to Double is ignored.
    ''' </summary>
    Private Shared Sub fitCol(tSheet As Worksheet, colToFit As Integer, minWidth As Double)
        Dim targetRange = tSheet.Cells(1, colToFit)
        ' Disposes the wrapper of the top cell used to reach the column.
        Using targetRange
            Dim tr As Range = TryCast(ExcelTrier.tryExcelFunction(Function() CObj(targetRange.EntireColumn), False, True), Range)
            If tr IsNot Nothing Then
                ExcelTrier.tryExcelAction(Sub() tr.AutoFit(), False, False)
                Dim rc = ExcelTrier.tryExcelFunction(Function() targetRange.EntireColumn.ColumnWidth, False, True)
                Try
                    If CDbl(rc) < minWidth Then
                        ExcelTrier.tryExcelAction(Sub() tr.ColumnWidth = minWidth, False, False)
                    End If
                Catch ex As InvalidCastException
                    ' do nothing
                End Try
            End If
        End Using
    End Sub

#End Region ' Auto Fitting

#End Region ' formatting code that is also in templates

#Region "Comments and Buttons "
#Region "Cell Comments"

    ''' <summary>
    ''' Adds each description as a comment on its range, keyed by sheet and address, appending to
    ''' any comment already there. When forReviewTool is True, the cells are also bracketed and
    ''' coloured. Null input throws, while unreachable sheets are reported and the method returns
    ''' without adding anything.
    ''' </summary>
    Public Sub AddCellComments(pDescriptions As Dictionary(Of FenbeRo.ISourceRange, String), forReviewTool As Boolean) Implements IExcelFormatter.AddCellComments
        If pDescriptions Is Nothing Then
            Throw New ArgumentNullException(NameOf(pDescriptions))
        End If

        Dim tSheets = ExcelTrier.tryGetworksheets(Workbook, True)
        If tSheets Is Nothing Then
            FenbeRo.Telemetry.SubmitIssue("Cannot get access to the sheets the workbook", Nothing)
            Return
        End If

        For Each pair In pDescriptions
            ' An unknown sheet name or a bad address makes this throw out of the loop, leaving the
            ' comments already added in place.
            insertComment(DirectCast(tSheets.Item(pair.Key.Worksheet), Worksheet).Range(pair.Key.RangeAddress), pair.Value, True, forReviewTool)
        Next pair

    End Sub

    ''' <summary>
    ''' With appendToExisting, the old comment text is kept, followed by a blank line and the new
    ''' text, because a cell can hold only one comment and it must be cleared before AddComment.
    ''' Without it, an existing comment is an error.
    ''' </summary>
    Private Shared Sub insertComment(pRange As Range, commentText As String, appendToExisting As Boolean, pForReviewTool As Boolean)
        If Not (pRange.Comment Is Nothing) Then
            If appendToExisting Then
                commentText = pRange.Comment.Text() & vbCrLf & vbCrLf & commentText
                pRange.ClearComments()
            Else
                Throw New Exception("You can't add a comment to a cell that already has one")
            End If
        End If

        Dim addedComment = pRange.AddComment(commentText)

        Using addedComment
            If pForReviewTool Then

                ' Writes the displayed text back wrapped in brackets; a cell showing 12.5 becomes
                ' [12.5], which replaces any formula in it with a constant.
                pRange.Value = "[" & CStr(pRange.Text) & "]"

                pRange.Interior.Color = ReviewInteriorColour
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Lime green used to flag cells marked for review.
    ''' </summary>
    Private Shared ReadOnly ReviewInteriorColour As Object = System.Drawing.Color.FromArgb(173, 230, 0)

#End Region ' cell comments

#Region "Buttons"
#Region "AddButton"
    ''' <summary>
    ''' Draws a rounded rectangle at the top-left corner of the given cell, sets its caption and
    ''' assigns the macro it runs when clicked. Falls back to the first worksheet when the named
    ''' sheet is absent. Returns Nothing when no sheets or worksheets are available.
    ''' </summary>
    Public Function AddButton(targetSheetName As String, topLeftAddress As String, width As Single, height As Single, macroName As String, buttonText As String) As Shape Implements IExcelFormatter.AddButton
        Dim tSheets = ExcelTrier.tryGetworksheets(Workbook, False)
        If tSheets Is Nothing Then
            Return Nothing
        End If

        Dim tSheet As Worksheet = getFirstWorksheet(tSheets, targetSheetName)

        If tSheet Is Nothing Then
            Return Nothing
        End If

        Dim whereTopLeft As Range = tSheet.Range(topLeftAddress)

        ' Left and Top are in points, as are width and height, so the button sits exactly on the
        ' cell's corner.
        Dim newButton As Shape = tSheet.Shapes.AddShape(NetOffice.OfficeApi.Enums.MsoAutoShapeType.msoShapeRoundedRectangle, CSng(whereTopLeft.Left), CSng(whereTopLeft.Top), width, height)

        newButton.TextFrame2.TextRange.Characters.Text = buttonText
        newButton.OnAction = macroName

        Return newButton
    End Function

    ''' <summary>
    ''' Looks up the sheet by name, treating any lookup error or a non-worksheet as not found, then
    ''' falls back to the first worksheet by index, which skips chart sheets. Returns Nothing when
    ''' the collection is empty or holds no worksheets.
    ''' </summary>
    Private Shared Function getFirstWorksheet(tSheets As Sheets, preferredTargetSheetName As String) As Worksheet
        If tSheets Is Nothing OrElse tSheets.Count = 0 Then
            Return Nothing
        End If

        Try
            Dim targetSheet As Worksheet = tSheets.Item(preferredTargetSheetName)
            If Not (targetSheet Is Nothing) Then
                Return targetSheet
            End If
        Catch ex As Exception
            'do nothing
        End Try

        For sheetNum As Integer = 1 To tSheets.Count
            Dim tr = TryCast(tSheets.Item(sheetNum), Worksheet)
            If Not (tr Is Nothing) Then
                Return tr
            End If
        Next

        Return Nothing
    End Function

#End Region ' AddButton 
#End Region ' Buttons

#End Region ' BufferButtons Comments and Buttons

#Region "Responding"
    ''' <summary>
    ''' Reports the Responding value worked out by the constructor.
    ''' </summary>
    Public ReadOnly Property ExcelResponding As Boolean Implements IExcelFormatter.ExcelResponding
        Get
            Return Responding
        End Get
    End Property

#End Region ' responding

#End Region ' IGBXFormatter functions

#Region "New Formatting and printing and optimisation code"
    ''' <summary>
    ''' Checks whether Excel can be reached by counting visible windows. If the count cannot be
    ''' read, Responding is False and settings are left alone. If windows are visible, Excel is
    ''' switched to manual calculation and Responding reflects whether that worked. If none are
    ''' visible, Excel is assumed to be responding. Only a responding Excel then has updating,
    ''' alerts and interaction turned off, with the user asked if Excel is busy.
    ''' </summary>
    Public Sub New(XLApp As Application)
        If XLApp Is Nothing Then
            Throw New ArgumentNullException("XLApp")
        End If

        _closeExcel = False

        _xlAppRef = XLApp
        Dim wC = visibleWindowCount(_xlAppRef)

        If Not wC.HasValue Then
            FenbeRo.Telemetry.SubmitIssue("Could not access Excel to get the window count", Nothing)
            Responding = False
        ElseIf wC.GetValueOrDefault > 0 Then
            Responding = tryToSetExcelToManualCalc()
        Else
            Responding = True
        End If
        ' Set before TrySetUpdatingOn so the property stays True when Excel was not touched or the
        ' switch fails.
        _updatingOn = True
        If Responding Then
            TrySetUpdatingOn(False, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns whether ExcelTrier managed to switch calculation mode.
    ''' </summary>
    Private Function tryToSetExcelToManualCalc() As Boolean
        Return ExcelTrier.tryExcelAction(Sub() tryOnceToSetExcelToManualCalc(), True, False)
    End Function

    ''' <summary>
    ''' The current mode is saved before switching. CalculateBeforeSave makes Excel recalculate on
    ''' every save while it is in manual mode.
    ''' </summary>
    Private Sub tryOnceToSetExcelToManualCalc()
        With _xlAppRef
            _oldCalc = .Calculation
            .Calculation = XlCalculation.xlCalculationManual
            .CalculateBeforeSave = True
        End With
    End Sub

#End Region

#Region "Formatting of selected cell and cells surrounding it"

    ''' <summary>
    ''' Any exception from the lookup counts as absent, including a null collection;
    ''' ColourSecondaryAxisSheetsDarkGrey relies on this when worksheets could not be read.
    ''' </summary>
    Private Shared Function containsSheet(pSheets As Sheets, sheetName As String) As Boolean
        Try
            Dim tr = pSheets.Item(sheetName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region ' Formatting of selected cell and cells surrounding it
    ''' <summary>
    ''' Falls back to XLSOpener when opening through the shared instance fails; any exception
    ''' becomes Nothing, which OpenedBookInExcel treats as failure.
    ''' </summary>
    Private Shared Function openUsingShell(xlFileName As String) As Workbook
        Dim tr As Workbook
        Try
            tr = XLSOpener.OpenUsingShell(xlFileName)
        Catch ex As Exception
            Return Nothing
        End Try

        Return tr
    End Function

    ''' <summary>
    ''' Starts Excel with the /Safe switch, waits five seconds for it to register, then attaches to
    ''' the running Excel application object. Any failure, including Excel not yet being registered,
    ''' returns Nothing.
    ''' </summary>
    Private Shared Function OpenExcelInSafeMode() As Application

        Try
            ' Start Excel in safe mode
            Process.Start("Excel.exe", "/Safe")
            ' Sleep for a bit to give Excel a chance to load
            Threading.Thread.Sleep(5000)
            ' Try and get a reference to the process Excel
            Return Runtime.InteropServices.Marshal.GetActiveObject("Excel.Application")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#Region "MMSheetType functions"
#Region "marking Sheets with MMSheetType"

    ''' <summary>
    ''' Set by the constructor; public so callers can also change it.
    ''' </summary>
    Public Property Responding As Boolean

#End Region ' Make sure some sheets are the right type

#End Region ' MMSheetType functions

#Region "CSV formatting"
    ''' <summary>
    ''' Colours the tabs of the named sheets dark grey (RGB 90, 90, 90). Names not found in the
    ''' workbook are skipped, and every name is skipped when the worksheets could not be read.
    ''' </summary>
    Public Sub ColourSecondaryAxisSheetsDarkGrey(sheetTabNames As List(Of String)) Implements IExcelFormatter.ColourSecondaryAxisSheetsDarkGrey
        If sheetTabNames Is Nothing OrElse Workbook Is Nothing Then
            Return
        End If

        Dim tSheets As Sheets = ExcelTrier.tryGetworksheets(Workbook, False)

        For Each tSheetName In sheetTabNames
            If containsSheet(tSheets, tSheetName) Then
                Dim tSheet As Worksheet = tSheets.Item(tSheetName)
                tSheet.Tab.Color = RGB(90, 90, 90)
            End If
        Next tSheetName

    End Sub

#End Region ' CSV formatting

#Region "Save and Quit"
    ''' <summary>
    ''' Returns the workbook's full path, read before saving, so a path is returned even if the save
    ''' then fails. Every error is swallowed. When _closeExcel is set, it closes and releases the
    ''' workbook and quits Excel, keeping the main window handle. It then messages that window
    ''' directly in case the Excel process is still alive. Returns an empty string when there is no
    ''' workbook.
    ''' </summary>
    Public Function GetPathSaveAndQuit() As String Implements IExcelFormatter.GetPathSaveAndQuit
        Dim savedPath As String = String.Empty
        Dim windowHandle As Integer = 0

        If Workbook Is Nothing Then
            Return ""
        End If

        Try
            savedPath = Workbook.FullName
            Workbook.Save()
            FenbeRo.Telemetry.LogUserAction("Saved the file as " & savedPath, Nothing)

            If _closeExcel Then
                Workbook.Close(False)
                FenbeRo.Telemetry.LogUserAction("Closed the workbook", Nothing)
                ' Gives Excel a moment to finish closing before the COM reference is released.
                Threading.Thread.Sleep(1000)
                If Workbook IsNot Nothing Then
                    DummyMarshal.FinalReleaseComObject(Workbook)
                    Workbook = Nothing
                    Trace.WriteLine("Release workbook object")
                End If
            End If

            If _closeExcel AndAlso _xlAppRef IsNot Nothing Then
                windowHandle = _xlAppRef.Hwnd
                _xlAppRef.Quit()
                _xlAppRef.Dispose(True)
                Trace.WriteLine("Quit Excel")
            End If
        Catch ex As Exception
            ' do nothing
        End Try

        Try
            ' The handle is non-zero only if the quit branch ran, so the window message is sent
            ' only after a quit attempt.
            If windowHandle <> 0 Then
                killExcelProcess(windowHandle)
                FenbeRo.Telemetry.SubmitIssue("Had to resort to killing the Excel process.", Nothing)
            End If
        Catch ex As Exception
            ' do nothing
        End Try

        Return savedPath
    End Function
#End Region ' Save and Quit

#Region "Chart formats"
    ''' <summary>
    ''' Copies the chart-area format of the chart named Chart on the template's Chart sheet onto
    ''' every chart on the Dashboard sheet. Any error stops the loop with the charts done so far
    ''' left changed. The template book is closed in the Finally either way.
    ''' </summary>
    Public Sub CopyChartFormats() Implements IExcelFormatter.CopyChartFormats
        Dim templateBook As Workbook = Nothing
        Dim dashboardSheet As Worksheet
        Dim tChartObject As ChartObject
        Dim titleText As String = String.Empty
        Dim categoryTitleText As String = String.Empty
        Dim valueTitleText As String = String.Empty

        Try
            Dim templateLocation As String = ModelMakerOptions.ExcelTemplateLocation
            ' With no template location configured there is nothing to copy from.
            If String.IsNullOrEmpty(templateLocation) Then
                Return
            End If

            templateBook = tryOpen(_xlAppRef, templateLocation)
            DirectCast(DirectCast(templateBook.Worksheets("Chart"), Worksheet).ChartObjects("Chart"), ChartObject).Chart.ChartArea.Copy()

            dashboardSheet = DirectCast(Workbook.Worksheets("Dashboard"), Worksheet)
            For chartNum As Integer = 1 To DirectCast(dashboardSheet.ChartObjects(), IEnumerable).OfType(Of ChartObject)().Count()
                tChartObject = DirectCast(dashboardSheet.ChartObjects(chartNum), ChartObject)
                ' Cleared for each chart, so a chart without a title does not inherit the previous
                ' chart's text.
                titleText = String.Empty
                categoryTitleText = String.Empty
                valueTitleText = String.Empty

                If tChartObject.Chart.HasTitle Then
                    titleText = tChartObject.Chart.ChartTitle.Caption
                End If

                Dim categoryAxis As Axis = DirectCast(tChartObject.Chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary), Axis)
                If categoryAxis.HasTitle Then
                    categoryTitleText = categoryAxis.AxisTitle.Text
                End If

                Dim valueAxis As Axis = DirectCast(tChartObject.Chart.Axes(XlAxisType.xlValue, XlAxisGroup.xlPrimary), Axis)
                If valueAxis.HasTitle Then
                    valueTitleText = valueAxis.AxisTitle.Text
                End If

                ' The chart must be active for the paste to apply to it. Pasting the copied format
                ' overwrites title and axis text, so the texts read above are written back
                ' afterwards.
                tChartObject.Activate()
                dashboardSheet.PasteSpecial(2)

                If tChartObject.Chart.HasTitle Then
                    tChartObject.Chart.ChartTitle.Caption = titleText
                End If

                ' The axes are fetched again because the paste may have replaced them; a title is
                ' restored only where the chart still has one after the paste.
                categoryAxis = DirectCast(tChartObject.Chart.Axes(XlAxisType.xlCategory, XlAxisGroup.xlPrimary), Axis)
                If categoryAxis.HasTitle Then
                    categoryAxis.AxisTitle.Text = categoryTitleText
                End If

                valueAxis = DirectCast(tChartObject.Chart.Axes(XlAxisType.xlValue, XlAxisGroup.xlPrimary), Axis)
                If valueAxis.HasTitle Then
                    valueAxis.AxisTitle.Text = valueTitleText
                End If
            Next
        Catch ex As Exception
            Return
        Finally
            If Not IsNothing(templateBook) Then
                templateBook.Close()
            End If
        End Try
    End Sub
#End Region ' Chart formats

    ''' <summary>
    ''' Returns Nothing when the window count cannot be read, and 0 when Excel has no windows or no
    ''' active workbook. Otherwise it returns how many of its windows are visible. The constructor
    ''' uses this to decide whether Excel is running with a user-facing book open.
    ''' </summary>
    Private Shared Function visibleWindowCount(xlApp As Application) As Integer?

        Dim windowCount = ExcelTrier.tryExcelFunction(Function() xlApp.Windows.Count, 10, False, False)
        If windowCount Is Nothing Then
            Telemetry.SubmitIssue("Could not find the number of windows", Nothing)
            Return Nothing
        End If

        If windowCount.GetValueOrDefault = 0 Then
            Return 0
        End If

        If (xlApp.ActiveWorkbook Is Nothing) Then
            Return 0
        End If

        Return ExcelTrier.tryExcelFunction(Function() xlApp.Windows.Where(Function(x) x.Visible).Count, True, True)
    End Function

    ''' <summary>
    ''' Takes the largest row and the largest column separately over all shapes, so the cell need
    ''' not belong to any single shape. Shapes ending at row 10, column 2 and at row 3, column 7
    ''' give cell (10, 7). A sheet with no shapes leaves both at 0.
    ''' </summary>
    Private Shared Function bottomRightShapeCell(pSheet As Worksheet) As Range
        Dim maxRow As Integer
        Dim maxColumn As Integer

        For Each tShape As Shape In pSheet.Shapes
            With tShape.BottomRightCell
                Dim tCol As Integer = .Column
                Dim tRow As Integer = .Row

                If maxRow < tRow Then
                    maxRow = tRow
                End If
                If maxColumn < tCol Then
                    maxColumn = tCol
                End If
            End With

        Next tShape

        Return pSheet.Cells(maxRow, maxColumn)
    End Function


    ''' <summary>
    ''' Finds the bottom-right extent of the used area. The last cell is returned directly if it
    ''' holds a value. Otherwise, backward searches for any formula text from the last cell find the
    ''' lowest used row and rightmost used column. The result is raised to at least the shapes'
    ''' bottom-right cell and the given minimum row and column.
    ''' </summary>
    Private Shared Function lastCellWithFormula(pSheet As Worksheet, fromRowXDown As Integer, fromColYRight As Integer) As Range
        Dim tSheetRange As Range

        tSheetRange = pSheet.UsedRange

        Dim col As Integer
        Dim row As Integer

        Dim cellsWithFormulae = tSheetRange.SpecialCells(XlCellType.xlCellTypeLastCell)
        If (cellsWithFormulae.Value2 IsNot Nothing) Then
            Return cellsWithFormulae
        End If

        Dim initialCol As Integer
        Dim initialRow As Integer
        ' Shapes are only consulted when present, which keeps the zero row and column from
        ' bottomRightShapeCell out of the result.
        If pSheet.Shapes.Count = 0 Then
            initialCol = 1
            initialRow = 1
        Else
            Dim shapeRange As Range = bottomRightShapeCell(pSheet)
            initialRow = shapeRange.Row
            initialCol = shapeRange.Column
        End If

        ' Searching by rows backwards from the last cell finds the last row with content;
        ' searching by columns at 951 finds the last column. An empty sheet yields 1 for either.
        Dim lC = tSheetRange.Find("*", cellsWithFormulae, XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlPrevious)
        If lC Is Nothing Then
            row = 1
        Else
            row = lC.Row
        End If
        lC = tSheetRange.Find("*", cellsWithFormulae, XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByColumns, XlSearchDirection.xlPrevious)
        If lC Is Nothing Then
            col = 1
        Else
            col = lC.Column
        End If

        If row < initialRow Then
            row = initialRow
        End If
        If col < initialCol Then
            col = initialCol
        End If
        If row < fromRowXDown Then
            row = fromRowXDown
        End If
        If col < fromColYRight Then
            col = fromColYRight
        End If

        If Not (lC Is Nothing) Then
            DummyMarshal.ReleaseCOMObject(lC)
        End If
        If Not (cellsWithFormulae Is Nothing) Then
            DummyMarshal.ReleaseCOMObject(cellsWithFormulae)
        End If
        If Not (tSheetRange Is Nothing) Then
            DummyMarshal.ReleaseCOMObject(tSheetRange)
        End If

        Return pSheet.Cells(row, col)
    End Function

#Region "Add Info"

    ''' <summary>
    ''' Adds one new standard VBA module per node that carries UDF code, filled with that code. A
    ''' project with no such nodes succeeds at once. Any exception returns False, and modules
    ''' already added before the failure stay in the project.
    ''' </summary>
    Public Function AddUDFs(model As FenbeRo.IProject) As Boolean Implements IExcelFormatter.AddUDFs
        Dim udfNodes As IEnumerable(Of FenbeRo.IEquationNode) = model.NodesWithUDFs

        If udfNodes Is Nothing OrElse Not udfNodes.Any Then
            Return True
        End If

        Dim vbaProj As NetOffice.VBIDEApi.VBProject
        Dim vbcoms As NetOffice.VBIDEApi.VBComponents

        Try
            vbaProj = _workbook.VBProject
            vbcoms = vbaProj.VBComponents

            For Each tNode In udfNodes
                ' Using disposes each component wrapper after its code is inserted.
                Using tComp = vbcoms.Add(NetOffice.VBIDEApi.Enums.vbext_ComponentType.vbext_ct_StdModule)
                    tComp.CodeModule.AddFromString(tNode.UDFCode)
                End Using
            Next

            Return True
        Catch ex As Exception
            Return False
        Finally
            If vbaProj IsNot Nothing Then
                vbaProj.Dispose()
            End If

            If vbcoms IsNot Nothing Then
                vbcoms.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Delegates to ExcelRiskyFunctions to enable AutoSave on the workbook.
    ''' </summary>
    Public Sub TryTurnOnAutoSave() Implements IExcelFormatter.TryTurnOnAutoSave
        ExcelRiskyFunctions.TrySetAutoSave(Workbook, True)
    End Sub

    Public Sub TryTurnOffAutoSave() Implements IExcelFormatter.TryTurnOffAutoSave
        ExcelRiskyFunctions.TrySetAutoSave(Workbook, False)
    End Sub

    ''' <summary>
    ''' Appends the version, source file path and template path to the workbook's Comments property,
    ''' each only when its option is on and in that order. An exception is reported twice, as an
    ''' issue and as the exception, and never reaches the caller.
    ''' </summary>
    Public Sub AddInfo(templateBook As XLTemplateBook, filePath As String, fileVersion As String) Implements IExcelFormatter.AddInfo
        Try
            If ModelMakerOptions.IncludeOBXVersion Then
                addOBXVersion(fileVersion)
            End If

            If ModelMakerOptions.IncludeOBZFileName Then
                addOBZFileName(filePath)
            End If

            If ModelMakerOptions.IncludeTemplateFileName Then
                addTemplatePath(templateBook)
            End If
        Catch ex As Exception
            Telemetry.SubmitIssue("Could not add Calmeto info to the file comments", Nothing)
            Telemetry.SubmitException(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' A missing template is still recorded, as Unknown template.
    ''' </summary>
    Private Sub addTemplatePath(templateBook As XLTemplateBook)
        Dim templateComment As String
        If templateBook Is Nothing Then
            templateComment = "Unknown template"
        Else
            templateComment = templateBook.FullName
        End If

        ExcelTrier.tryExcelAction(Sub() appendToFileCommentsProperty("Based on template file: " & templateComment),
                                     False, False)
    End Sub

    Private Sub addOBZFileName(filePath As String)

        ExcelTrier.tryExcelAction(Sub() appendToFileCommentsProperty("Built from Calmeto file " & filePath), False, False)
    End Sub

    Private Sub addOBXVersion(fileVersion As String)
        ExcelTrier.tryExcelAction(Sub() appendToFileCommentsProperty("Built by Calmeto, version " & fileVersion),
                                  False, False)
    End Sub

    ''' <summary>
    ''' Adds a paragraph to the built-in Comments document property. Existing text is kept and
    ''' separated by a blank line, so "A" becomes A, a blank line, then the new text; an empty or
    ''' unreadable value is simply replaced. The NullReferenceException catch treats a property
    ''' whose value cannot be read as empty.
    ''' </summary>
    Private Sub appendToFileCommentsProperty(newComment As String)
        Using tProperties As NetOffice.OfficeApi.DocumentProperties = Workbook.BuiltinDocumentProperties

            Using tDocProp As NetOffice.OfficeApi.DocumentProperty = tProperties.Item("Comments")
                Dim currentProp As String
                Try
                    Dim fcObject As Object = tDocProp.Value
                    If fcObject Is Nothing Then
                        currentProp = ""
                    Else
                        currentProp = fcObject.ToString
                    End If
                Catch ex As NullReferenceException
                    currentProp = ""
                End Try

                If currentProp = "" Then
                    tDocProp.Value = newComment
                Else
                    tDocProp.Value = currentProp & vbCrLf & vbCrLf & newComment
                End If
            End Using
        End Using

    End Sub

#End Region ' Add Info

#Region "Named Range functions"
    ''' <summary>
    ''' Tags the given sheet as a named-range table sheet through ExcelTrier; the outcome is not
    ''' returned.
    ''' </summary>
    Public Sub MarkSheetAsNamedRangeTable(namedRangeTableSheet As Worksheet) Implements IExcelFormatter.MarkSheetAsNamedRangeTable
        ExcelTrier.tryExcelAction(Sub() tryOnceMarkSheetAsNamedRangeType(namedRangeTableSheet), True, False)
    End Sub

    ''' <summary>
    ''' Uses the same MMSheetType custom property as the Power BI marking, with the named-range
    ''' table value.
    ''' </summary>
    Private Shared Sub tryOnceMarkSheetAsNamedRangeType(tSheet As Worksheet)
        Using tProps As CustomProperties = tSheet.CustomProperties
            tProps.Add("MMSheetType", MMSheetType.NamedRangeTableSheet)
        End Using
    End Sub
#End Region ' Named Range functions
End Class
