' Hosts the end-user view of a macro sheet workbook, with a log viewer pane beneath the sheet. On
' load it registers a log target for the viewer, asks MacroSheetLoader whether a sheet fits the
' open SolidWorks file, loads it, hides the editing chrome and picks an assembly or part
' selection-string refresher for the active document. PerformRefresh then reuses that refresher,
' and only when it reports success are the selected SolidWorks objects and the input-cell custom
' properties written back from the workbook. The logger registered in Load is removed again on
' Closing under the same key.
Imports System.ComponentModel
Imports SolidWorks.Interop.swconst
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Forms
Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.Enums
Imports TalteVan.MacroSheet.IO
Imports TalteVan.Selection.Refresher
Imports TalteVan.SwxCommon

Namespace Forms
Public Class ExcelUser
    Private _selectionStringRefresher As SelectionStringRefresherBase
    ''' <summary>
    ''' Starts as NotLoaded and is changed only by LoadSheet, so callers can read SheetLoadState to
    ''' tell whether a sheet was loaded.
    ''' </summary>
    Private _sheetLoadState As MacroSheetLoadState = MacroSheetLoadState.NotLoaded

    Public Property SheetLoadState As MacroSheetLoadState
        Get
            Return _sheetLoadState
        End Get
        Private Set(value As MacroSheetLoadState)
            _sheetLoadState = value
        End Set
    End Property

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        btnRefresh.Text = My.Resources.Languages.Language.Dlg_ExcelUser_btnRefresh
    End Sub


    Private Sub ExcelUser_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The logger key registered here must match the one removed in ExcelUser_Closing;
        ' OnLoggerChanged makes the viewer pick up the new target.
        MacroSheetLog.InitializeViewerCtrlLogger(
            "UserRichTextBox", "ExcelUser", NameOf(NlogViewerWpf1.rtbLog))
        NlogViewerWpf1.OnLoggerChanged()

        LoadSheet()
    End Sub


    Private Sub ExcelUser_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        MacroSheetLog.RemoveViewerCtrlLogger("UserRichTextBox")
        NlogViewerWpf1.OnLoggerChanged()
    End Sub


    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PerformRefresh()
    End Sub


    ''' <summary>
    ''' Does nothing to the model unless LoadSheet succeeded for a part or assembly, since only
    ''' that path assigns _selectionStringRefresher.
    ''' </summary>
    Public Sub PerformRefresh()
        ' Clears the previous run's log and collapses the log pane before refreshing;
        ' CollapseLogControl can reopen it.
        NlogViewerWpf1.Clear()
        ElementHost1.Refresh()
        scTableLog.Panel2Collapsed = True

        ' The null-conditional call yields Nothing when no refresher exists, and If treats Nothing
        ' as False, so the write-back is skipped.
        If _selectionStringRefresher?.Refresh(userWorkbook.ActiveWorkbook) Then
            ' Selected object values are written before the input-cell custom properties, both
            ' read from the same active workbook.
            Dim swxSelectionHandler As New Selection.SwxSelectionHandler(userWorkbook.ActiveWorkbook)
            swxSelectionHandler.SetValuesOfSelectedSwxObjects()
            SwxCustomProperties.WriteInputCellPropertiesToSwx(userWorkbook.ActiveWorkbook)
        End If
    End Sub

    Private Sub LoadSheet()
        Select Case MacroSheetLoader.GetMacroSheetLoadInfo(userWorkbook)
            Case MacroSheetLoadInfo.CanLoadMacroSheet
                SheetLoadState = MacroSheetLoader.LoadSheet(userWorkbook)
                ' Any state other than NotLoaded counts as loaded and triggers the sizing, UI
                ' hiding and refresher setup below.
                If SheetLoadState <> MacroSheetLoadState.NotLoaded Then
                    ' The window size comes from SwxCustomProperties.X and Y rather than the
                    ' designer layout.
                    Me.ClientSize = New Size(SwxCustomProperties.X, SwxCustomProperties.Y)
                    HideAdminUi()
                    If MacroSheetMain.GetInstance().ActiveDocumentType = swDocumentTypes_e.swDocASSEMBLY Then
                        _selectionStringRefresher = New AssemblySelectionStringRefresher
                    ElseIf MacroSheetMain.GetInstance().ActiveDocumentType = swDocumentTypes_e.swDocPART Then
                        _selectionStringRefresher = New PartSelectionStringRefresher
                    End If
                    Me.Text = "MacroSheet - " & userWorkbook.ActiveWorkbook.Name
                    ' Runs an initial refresh of the selection strings; unlike PerformRefresh, its
                    ' result is ignored and nothing is written to SolidWorks.
                    _selectionStringRefresher.Refresh(userWorkbook.ActiveWorkbook)
                End If
            Case MacroSheetLoadInfo.HasToCreateNewMacroSheet
                MessageBox.Show(
                    My.Resources.Languages.Language.Info_NoMatchingMacroSheetForThisFile,
                    My.Resources.Languages.Language.Info_NoMatchingMacroSheetForThisFile_Header,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                ' Only this case closes the form; the other outcomes show their message and leave
                ' the form open.
                Me.Close()
            Case MacroSheetLoadInfo.NoMatchingMacroSheetFound
                MessageBox.Show(
                    My.Resources.Languages.Language.Info_NoMatchingMacroSheetForThisFile,
                    My.Resources.Languages.Language.Info_NoMatchingMacroSheetForThisFile_Header,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
            Case MacroSheetLoadInfo.MacroSheetDoesntExist
                MessageBox.Show(
                    My.Resources.Languages.Language.TextMacroSheetNotExisting,
                    My.Resources.Languages.Language.TextMacroSheetNotExisting_Header,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            Case MacroSheetLoadInfo.NoSwxFileOpen
                MessageBox.Show(
                    My.Resources.Languages.Language.Warning_NoUsableSwxFileOpen,
                    My.Resources.Languages.Language.Warning_NoUsableSwxFileOpen_Header,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
        End Select
    End Sub

    Private Sub HideAdminUi()
        ' The workbook set lock is held while switching to the first sheet and hiding scroll bars,
        ' sheet tabs and row and column headings, so the user sees only the first sheet.
        userWorkbook.ActiveWorkbookSet.GetLock()
        userWorkbook.ActiveSheet = userWorkbook.ActiveWorkbook.Sheets(0)
        userWorkbook.ActiveWorkbookWindowInfo.DisplayHorizontalScrollBar = False
        userWorkbook.ActiveWorkbookWindowInfo.DisplayVerticalScrollBar = False
        userWorkbook.ActiveWorkbookWindowInfo.DisplayWorkbookTabs = False
        userWorkbook.ActiveWorksheetWindowInfo.DisplayHeadings = False
        userWorkbook.ActiveWorkbookSet.ReleaseLock()
    End Sub

    Friend Sub CollapseLogControl(collapse As Boolean)
        scTableLog.Panel2Collapsed = collapse
    End Sub

    Private Sub ElementHost1_ChildChanged(sender As Object, e As Integration.ChildChangedEventArgs)
    End Sub
End Class
End Namespace
