Imports NLog
Imports NLog.Common
Imports SolidWorks.Interop.swconst
Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.Enums
Imports TalteVan.MacroSheet.IO
Imports TalteVan.My.Resources.Languages
Imports TalteVan.Selection
Imports TalteVan.SwxCommon

Namespace Forms
''' <summary>
''' The admin's sheet designer: the macro sheet of the active model in a workbook view, with the
''' tools to create it from the template, save it (to the work folder or into the model), copy the
''' master, capture the selection into a row, choose the writable cells and test all or the marked
''' rows on the model. The log panel below opens when a message arrives; the Info page lists the
''' components of an assembly.
''' </summary>
Public Class ExcelAdmin

    Private ReadOnly _saveMacroSheetAfterWindowIsLoaded As Boolean
    Private _sheetLoadState As MacroSheetLoadState = MacroSheetLoadState.NotLoaded

    ''' <summary>Set by calls from outside (ExternalAccess): no questions are asked while loading or closing.</summary>
    Public Property ApiCall As Boolean

    Public Sub New(saveMacroSheetAfterWindowIsLoaded As Boolean)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _saveMacroSheetAfterWindowIsLoaded = saveMacroSheetAfterWindowIsLoaded
        tpDesigner.Text = MacroSheetConstants.UiAdminWorkbookDesigner
        tpInfo.Text = MacroSheetConstants.UiAdminWorkbookInfo
    End Sub

    ''' <summary>True when the view shows a macro sheet file, not the empty workbook it starts with.</summary>
    Private ReadOnly Property HasSheet As Boolean
        Get
            Return AdminWb.ActiveWorkbook IsNot Nothing AndAlso System.IO.File.Exists(AdminWb.ActiveWorkbook.FullName)
        End Get
    End Property

    Friend Sub CollapseLogControl(collapse As Boolean)
        scExcelAndLogAndToolstrip.Panel2Collapsed = collapse
    End Sub

    ''' <summary>
    ''' The log target is registered before the sheet loads so that messages from loading reach
    ''' the panel. The key "AdminRichTextBox" is the one removed on closing.
    ''' </summary>
    Private Sub ExcelAdmin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MacroSheetLog.InitializeViewerCtrlLogger("AdminRichTextBox", "ExcelAdmin", NameOf(rtbLog))
        Dim target = TryCast(MacroSheetLog.Logger.Factory.Configuration?.FindTargetByName("AdminRichTextBox"), NlogViewerCtrlTarget)
        If target IsNot Nothing Then AddHandler target.LogReceived, AddressOf LogReceived

        Dim model = MacroSheetMain.GetInstance().GetActiveModelDoc()
        LoadSheet()
        ' MacroSheets fills only the tree view of its first call.
        If model IsNot Nothing AndAlso MacroSheetMain.GetInstance().ActiveDocumentType = swDocumentTypes_e.swDocASSEMBLY Then
            MacroSheets.GetInstance(tvComponents).GetMacroSheets()
            tvComponents.ExpandAll()
        End If
        If _saveMacroSheetAfterWindowIsLoaded AndAlso HasSheet Then MacroSheetSaver.Save(AdminWb)
    End Sub

    Private Sub LoadSheet()
        Select Case MacroSheetLoader.GetMacroSheetLoadInfo(AdminWb)
            Case MacroSheetLoadInfo.CanLoadMacroSheet
                _sheetLoadState = MacroSheetLoader.LoadSheet(AdminWb)
                If _sheetLoadState = MacroSheetLoadState.NotLoaded AndAlso Not ApiCall Then
                    MessageBox.Show(Language.TextMacroSheetNotExisting, Language.TextMacroSheetNotExisting_Header, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Case MacroSheetLoadInfo.HasToCreateNewMacroSheet
                If Not ApiCall Then MacroSheetCreator.CreateNewSheet(AdminWb)
            Case MacroSheetLoadInfo.NoMatchingMacroSheetFound
                If Not ApiCall Then MessageBox.Show(Language.Info_NoMatchingMacroSheetForThisFile, Language.Info_NoMatchingMacroSheetForThisFile_Header, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case MacroSheetLoadInfo.NoSwxFileOpen
                If Not ApiCall Then MessageBox.Show(Language.Warning_NoUsableSwxFileOpen, Language.Warning_NoUsableSwxFileOpen_Header, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Select
        ShowSheetInfo()
    End Sub

    Private Sub ShowSheetInfo()
        If Not HasSheet Then Return
        Me.Text = "MacroSheet - " & AdminWb.ActiveWorkbook.Name
        tsslInfo.Text = AdminWb.ActiveWorkbook.FullName & If(_sheetLoadState = MacroSheetLoadState.LoadedDerivedSheet, " (abgeleitet)", "")
    End Sub

    Private Sub LogReceived(logEvent As AsyncLogEventInfo)
        If rtbLog.IsDisposed Then Return
        Dim info = logEvent.LogEvent
        rtbLog.SelectionStart = rtbLog.TextLength
        rtbLog.SelectionColor = If(info.Level >= LogLevel.Error, Color.Red, If(info.Level = LogLevel.Warn, Color.DarkOrange, rtbLog.ForeColor))
        rtbLog.AppendText(info.FormattedMessage & Environment.NewLine)
    End Sub

    Private Sub ShowProgress(sender As Object, e As SwxSelectionHandler.ProgressEventArgs)
        tspbProgress.Value = Math.Max(0, Math.Min(100, e.ProgressPercentage))
        ssAdmin.Refresh()
    End Sub

    ''' <summary>
    ''' A sheet that was changed is saved on request; one that is not yet the master of this model
    ''' is offered as the new master.
    ''' </summary>
    Private Sub ExcelAdmin_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If ApiCall OrElse Not HasSheet Then Return
        Select Case MacroSheetSaver.GetSaveInfoForClosingMacroSheet(AdminWb)
            Case MacroSheetSaveInfo.MacroSheetWasModified
                Select Case MessageBox.Show(Language.Info_MacroSheetWasModified, Language.Info_MacroSheetWasModified_Header, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                    Case DialogResult.Yes
                        MacroSheetSaver.Save(AdminWb)
                    Case DialogResult.Cancel
                        e.Cancel = True
                End Select
            Case MacroSheetSaveInfo.HasToSaveAsNewMasterSheet
                MacroSheetSaver.SaveAsNewMaster(AdminWb)
        End Select
    End Sub

    Private Sub ExcelAdmin_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        MacroSheetLog.RemoveViewerCtrlLogger("AdminRichTextBox")
        MacroSheetBasics.CloseActiveSheet(AdminWb)
    End Sub

    Private Sub tsbNew_Click(sender As Object, e As EventArgs) Handles tsbNew.Click
        If MacroSheetCreator.CreateNewSheet(AdminWb) Then
            _sheetLoadState = MacroSheetLoadState.NotLoaded
            ShowSheetInfo()
        End If
    End Sub

    Private Sub tsbSave_Click(sender As Object, e As EventArgs) Handles tsbSave.Click
        If Not HasSheet Then Return
        If MacroSheetSaver.GetMacroSheetSaveInfo(AdminWb) = MacroSheetSaveInfo.SaveMacroSheetCentral Then
            MacroSheetSaver.Save(AdminWb)
        Else
            MacroSheetSaver.SaveAsNewMaster(AdminWb)
        End If
    End Sub

    Private Sub tsbSaveLocal_Click(sender As Object, e As EventArgs) Handles tsbSaveLocal.Click
        If Not HasSheet Then Return
        MacroSheetSaver.Save(AdminWb)
        Call New ThirdPartyStorageHandler().SaveLocalMacroSheet(AdminWb.ActiveWorkbook.FullName)
    End Sub

    ''' <summary>
    ''' Saves the model under a new name with a copy of its sheet, then reopens the window on the
    ''' copy, which saves the sheet as the copy's master.
    ''' </summary>
    Private Sub tsbCopyMaster_Click(sender As Object, e As EventArgs) Handles tsbCopyMaster.Click
        Dim model = MacroSheetMain.GetInstance().GetActiveModelDoc()
        If model Is Nothing OrElse Not HasSheet Then Return
        Dim extension = System.IO.Path.GetExtension(model.GetPathName())
        Using saveDialog As New SaveFileDialog With {.Filter = "SolidWorks (*" & extension & ")|*" & extension, .InitialDirectory = System.IO.Path.GetDirectoryName(model.GetPathName())}
            If saveDialog.ShowDialog(Me) <> DialogResult.OK Then Return
            MacroSheetMain.GetInstance().CopyMasterAssembly(saveDialog.FileName)
        End Using
        ' The window is closed once this click has run to its end.
        BeginInvoke(New MethodInvoker(AddressOf MacroSheetMain.GetInstance().RestartAdminUi))
    End Sub

    Private Sub tsbCapture_Click(sender As Object, e As EventArgs) Handles tsbCapture.Click
        If Not HasSheet Then Return
        Call New SwxSelectionHandler(AdminWb.ActiveWorkbook).GetSelectedObject()
    End Sub

    Private Sub tsbCells_Click(sender As Object, e As EventArgs) Handles tsbCells.Click
        If Not HasSheet Then Return
        Using dialog As New WritableCellsDialog(AdminWb)
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Applies the sheet to the active model and stores the input values in it.</summary>
    Private Sub tsbTest_Click(sender As Object, e As EventArgs) Handles tsbTest.Click
        If Not HasSheet Then Return
        Dim handler As New SwxSelectionHandler(AdminWb.ActiveWorkbook)
        AddHandler handler.Progress, AddressOf ShowProgress
        handler.SetValuesOfSelectedSwxObjects()
        tspbProgress.Value = 0
        SwxCustomProperties.WriteInputCellPropertiesToSwx(AdminWb.ActiveWorkbook)
    End Sub

    ''' <summary>
    ''' Applies the rows marked on the variables sheet (index 1) and moves the selection to the row
    ''' after them, so that the sheet can be tested step by step. From another sheet it first
    ''' switches to the variables sheet.
    ''' </summary>
    Private Sub tsbTestRows_Click(sender As Object, e As EventArgs) Handles tsbTestRows.Click
        If Not HasSheet Then Return
        AdminWb.GetLock()
        Dim onVariables = AdminWb.ActiveSheet.Index = 1
        If Not onVariables Then AdminWb.ActiveWorkbook.Worksheets(1).Select()
        Dim startRow = AdminWb.RangeSelection.Row + 1
        Dim endRow = AdminWb.RangeSelection.Row + AdminWb.RangeSelection.RowCount
        AdminWb.ReleaseLock()
        If Not onVariables Then Return

        Dim handler As New SwxSelectionHandler(AdminWb.ActiveWorkbook)
        AddHandler handler.Progress, AddressOf ShowProgress
        Dim nextRow = handler.SetValuesOfSelectedSwxObjects(startRow, endRow)
        tspbProgress.Value = 0
        If nextRow > 0 Then
            AdminWb.GetLock()
            AdminWb.ActiveWorkbook.Worksheets(1).Cells(nextRow - 1, 0).Select()
            AdminWb.ReleaseLock()
        End If
    End Sub

    Private Sub tvComponents_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvComponents.AfterSelect
        tsslInfo.Text = e.Node.Text & ": " & MacroSheetConstants.PropertySolrotiaMsType & " = " & CStr(CType(e.Node.Tag, Object())(1))
    End Sub
End Class
End Namespace
