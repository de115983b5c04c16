Namespace EPDM
''' <summary>
''' Shows the exchange rows that SwxAssembly.GetDialogData found for the active assembly; OK
''' carries them out (ProcessExchanges).
''' </summary>
Friend Class PartExchangeDialog
    Inherits Form

    Private ReadOnly _exchanger As EpdmPartExchanger
    Private ReadOnly _grid As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = True, .AllowUserToAddRows = False}

    Friend Sub New(exchanger As EpdmPartExchanger)
        _exchanger = exchanger
        Text = "MacroSheet - PDM"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(800, 400)
        Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        Controls.Add(_grid)
        Controls.Add(ok)
        AcceptButton = ok
    End Sub

    Private Sub PartExchangeDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        _grid.DataSource = _exchanger.SwxAssembly.ExchangeDataList
    End Sub

    Private Sub PartExchangeDialog_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If DialogResult = DialogResult.OK Then _exchanger.SwxAssembly.ProcessExchanges()
    End Sub
End Class
End Namespace
