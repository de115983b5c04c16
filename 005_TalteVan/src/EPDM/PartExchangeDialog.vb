Imports TalteVan.My.Resources.Languages

Namespace EPDM
''' <summary>
''' Shows the exchange rows that SwxAssembly.GetDialogData found for the active assembly. For the
''' selected row the user picks one of the actions it allows (ActionPossible) or none, types the
''' new name of a "save as name" row and picks a new folder; OK carries the rows out
''' (ProcessExchanges), Cancel leaves the assembly as it is.
''' </summary>
Friend Class PartExchangeDialog

    Private ReadOnly _exchanger As EpdmPartExchanger
    Private _showingChoices As Boolean

    ''' <summary>The actions a row can be switched to, as the list names them.</summary>
    Private Shared ReadOnly ActionNames As New Dictionary(Of ExchangeAction, String) From {
        {ExchangeAction.NoChanges, "keine Aktion"},
        {ExchangeAction.Exchange, Language.Action_Exchange},
        {ExchangeAction.SaveAsGenerateNumber, Language.Action_SaveAs & " (Seriennummer)"},
        {ExchangeAction.SaveAsName, Language.Action_SaveAs & " (Name)"},
        {ExchangeAction.SaveDrawingAsModelName, Language.Action_SaveAs & " " & Language.ExchangeName_UseModelName}}

    Private Class ActionChoice
        Friend ReadOnly Action As ExchangeAction
        Friend Sub New(action As ExchangeAction)
            Me.Action = action
        End Sub
        Public Overrides Function ToString() As String
            Return ActionNames(Action)
        End Function
    End Class

    Friend Sub New(exchanger As EpdmPartExchanger)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _exchanger = exchanger
    End Sub

    Private ReadOnly Property SelectedData As EpdmExchangeData
        Get
            Return TryCast(dgvExchanges.CurrentRow?.DataBoundItem, EpdmExchangeData)
        End Get
    End Property

    ''' <summary>
    ''' No change, the allowed actions and the row's own one. A row that allows none (the root,
    ''' files without UIID, files already in the vault) offers nothing.
    ''' </summary>
    Private Shared Function GetChoices(data As EpdmExchangeData) As List(Of ExchangeAction)
        Dim choices = ActionNames.Keys.Where(Function(action) action = data.ActionIndex OrElse (action <> ExchangeAction.NoChanges AndAlso (data.ActionPossible And action) = action)).ToList()
        If choices.Any(Function(action) action <> ExchangeAction.NoChanges) AndAlso Not choices.Contains(ExchangeAction.NoChanges) Then
            choices.Insert(0, ExchangeAction.NoChanges)
        End If
        Return choices
    End Function

    Private Sub PartExchangeDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        dgvExchanges.DataSource = _exchanger.SwxAssembly.ExchangeDataList
        ShowChoices()
    End Sub

    Private Sub ShowChoices()
        Dim data = SelectedData
        _showingChoices = True
        cboAction.Items.Clear()
        If data IsNot Nothing Then
            Dim choices = GetChoices(data)
            If choices.Count > 1 Then
                For Each action In choices
                    cboAction.Items.Add(New ActionChoice(action))
                Next
                cboAction.SelectedIndex = choices.IndexOf(data.ActionIndex)
            End If
        End If
        cboAction.Enabled = cboAction.Items.Count > 0
        btnDirectory.Enabled = data IsNot Nothing AndAlso (data.ActionIndex = ExchangeAction.SaveAsGenerateNumber OrElse data.ActionIndex = ExchangeAction.SaveAsName OrElse data.ActionIndex = ExchangeAction.SaveDrawingAsModelName)
        _showingChoices = False
    End Sub

    Private Sub dgvExchanges_CurrentCellChanged(sender As Object, e As EventArgs) Handles dgvExchanges.CurrentCellChanged
        ShowChoices()
    End Sub

    ''' <summary>
    ''' SwitchState brings back what the row held under that action before; an action the row had
    ''' not held yet keeps the names and gets its text from the list.
    ''' </summary>
    Private Sub cboAction_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboAction.SelectedIndexChanged
        Dim data = SelectedData
        Dim choice = TryCast(cboAction.SelectedItem, ActionChoice)
        If _showingChoices OrElse data Is Nothing OrElse choice Is Nothing OrElse choice.Action = data.ActionIndex Then Return
        If Not data.SwitchState(choice.Action) Then
            data.Action = ActionNames(choice.Action)
        End If
        dgvExchanges.Refresh()
        ShowChoices()
    End Sub

    ''' <summary>Only the new name of a "save as name" row is typed in.</summary>
    Private Sub dgvExchanges_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dgvExchanges.CellBeginEdit
        Dim data = TryCast(dgvExchanges.Rows(e.RowIndex).DataBoundItem, EpdmExchangeData)
        e.Cancel = data Is Nothing OrElse data.ActionIndex <> ExchangeAction.SaveAsName
    End Sub

    ''' <summary>
    ''' A component row moves every row of its component (by selection string) to the folder; a
    ''' drawing row has none and moves alone.
    ''' </summary>
    Private Sub btnDirectory_Click(sender As Object, e As EventArgs) Handles btnDirectory.Click
        Dim data = SelectedData
        If data Is Nothing Then Return
        Using folderDialog As New FolderBrowserDialog With {.SelectedPath = data.ExchangeComponentDirectory}
            If folderDialog.ShowDialog(Me) <> DialogResult.OK Then Return
            If data.SelectionString.Length > 0 Then
                _exchanger.SwxAssembly.UpdateExchangeDataDirectories(data.SelectionString, folderDialog.SelectedPath)
            Else
                data.ExchangeComponentDirectory = folderDialog.SelectedPath
            End If
        End Using
        dgvExchanges.Refresh()
    End Sub

    Private Sub PartExchangeDialog_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        dgvExchanges.EndEdit()
    End Sub

    Private Sub PartExchangeDialog_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If DialogResult = DialogResult.OK Then _exchanger.SwxAssembly.ProcessExchanges()
    End Sub
End Class
End Namespace
