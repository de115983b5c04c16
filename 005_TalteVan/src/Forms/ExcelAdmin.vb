Imports NLog.Common
Imports SpreadsheetGear.Windows.Forms
Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.Enums
Imports TalteVan.MacroSheet.IO
Imports TalteVan.SwxCommon

Namespace Forms
''' <summary>
''' The admin's sheet designer: the macro sheet of the active model in a workbook view, a log panel
''' below it and the tools to create, save (to the work folder or into the model), capture the
''' selection into a row, choose the writable cells and test the sheet on the model.
''' </summary>
Public Class ExcelAdmin
    Inherits Form

    Friend WithEvents AdminWb As New WorkbookView With {.Dock = DockStyle.Fill}
    Friend WithEvents scExcelAndLogAndToolstrip As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
    Friend WithEvents tsbNew As New ToolStripButton("Neu")
    Friend WithEvents tsbSave As New ToolStripButton("Speichern")
    Friend WithEvents tsbSaveLocal As New ToolStripButton("Im Modell speichern")
    Friend WithEvents tsbCapture As New ToolStripButton("Auswahl übernehmen")
    Friend WithEvents tsbCells As New ToolStripButton("Eingabezellen")
    Friend WithEvents tsbTest As New ToolStripButton("Testen")
    Private ReadOnly _rtbLog As New RichTextBox With {.Name = "rtbLog", .Dock = DockStyle.Fill, .ReadOnly = True}
    Private ReadOnly _saveMacroSheetAfterWindowIsLoaded As Boolean

    ''' <summary>Set by calls from outside (ExternalAccess): no questions are asked while loading.</summary>
    Public Property ApiCall As Boolean

    Public Sub New(saveMacroSheetAfterWindowIsLoaded As Boolean)
        _saveMacroSheetAfterWindowIsLoaded = saveMacroSheetAfterWindowIsLoaded
        Text = MacroSheetConstants.UiAdminWorkbookDesigner
        ClientSize = New Size(800, 560)
        Dim tools As New ToolStrip()
        tools.Items.AddRange({tsbNew, tsbSave, tsbSaveLocal, tsbCapture, tsbCells, tsbTest})
        scExcelAndLogAndToolstrip.Panel1.Controls.Add(AdminWb)
        scExcelAndLogAndToolstrip.Panel2.Controls.Add(_rtbLog)
        Controls.Add(scExcelAndLogAndToolstrip)
        Controls.Add(tools)
    End Sub

    Friend Sub CollapseLogControl(collapse As Boolean)
        scExcelAndLogAndToolstrip.Panel2Collapsed = collapse
    End Sub

    Private Sub ExcelAdmin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MacroSheetLog.InitializeViewerCtrlLogger("AdminRichTextBox", "ExcelAdmin", _rtbLog.Name)
        For Each target In MacroSheetLog.Logger.Factory.Configuration.AllTargets.OfType(Of NlogViewerCtrlTarget)()
            AddHandler target.LogReceived, AddressOf LogReceived
        Next
        Select Case MacroSheetLoader.GetMacroSheetLoadInfo(AdminWb)
            Case MacroSheetLoadInfo.CanLoadMacroSheet
                MacroSheetLoader.LoadSheet(AdminWb)
            Case MacroSheetLoadInfo.HasToCreateNewMacroSheet
                If Not ApiCall Then MacroSheetCreator.CreateNewSheet(AdminWb)
            Case MacroSheetLoadInfo.NoSwxFileOpen
                If Not ApiCall Then MessageBox.Show(My.Resources.Languages.Language.Warning_NoUsableSwxFileOpen, My.Resources.Languages.Language.Warning_NoUsableSwxFileOpen_Header, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Select
        If _saveMacroSheetAfterWindowIsLoaded AndAlso AdminWb.ActiveWorkbook IsNot Nothing Then MacroSheetSaver.Save(AdminWb)
    End Sub

    Private Sub LogReceived(logEvent As AsyncLogEventInfo)
        If _rtbLog.IsDisposed Then Return
        _rtbLog.AppendText(logEvent.LogEvent.FormattedMessage & Environment.NewLine)
    End Sub

    Private Sub ExcelAdmin_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        MacroSheetLog.RemoveViewerCtrlLogger("AdminRichTextBox")
    End Sub

    Private Sub tsbNew_Click(sender As Object, e As EventArgs) Handles tsbNew.Click
        MacroSheetCreator.CreateNewSheet(AdminWb)
    End Sub

    Private Sub tsbSave_Click(sender As Object, e As EventArgs) Handles tsbSave.Click
        If AdminWb.ActiveWorkbook Is Nothing Then Return
        If MacroSheetSaver.GetMacroSheetSaveInfo(AdminWb) = MacroSheetSaveInfo.SaveMacroSheetCentral Then
            MacroSheetSaver.Save(AdminWb)
        Else
            MacroSheetSaver.SaveAsNewMaster(AdminWb)
        End If
    End Sub

    Private Sub tsbSaveLocal_Click(sender As Object, e As EventArgs) Handles tsbSaveLocal.Click
        If AdminWb.ActiveWorkbook Is Nothing Then Return
        MacroSheetSaver.Save(AdminWb)
        Dim storage As New ThirdPartyStorageHandler()
        storage.SaveLocalMacroSheet(AdminWb.ActiveWorkbook.FullName)
    End Sub

    Private Sub tsbCapture_Click(sender As Object, e As EventArgs) Handles tsbCapture.Click
        If AdminWb.ActiveWorkbook Is Nothing Then Return
        Dim handler As New Selection.SwxSelectionHandler(AdminWb.ActiveWorkbook)
        handler.GetSelectedObject()
    End Sub

    Private Sub tsbCells_Click(sender As Object, e As EventArgs) Handles tsbCells.Click
        If AdminWb.ActiveWorkbook Is Nothing Then Return
        Using dialog As New WritableCellsDialog(AdminWb)
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Applies the sheet to the active model and stores the input values in it.</summary>
    Private Sub tsbTest_Click(sender As Object, e As EventArgs) Handles tsbTest.Click
        If AdminWb.ActiveWorkbook Is Nothing Then Return
        Dim handler As New Selection.SwxSelectionHandler(AdminWb.ActiveWorkbook)
        handler.SetValuesOfSelectedSwxObjects()
        SwxCustomProperties.WriteInputCellPropertiesToSwx(AdminWb.ActiveWorkbook)
    End Sub
End Class
End Namespace
