Namespace Configuration
''' <summary>
''' Edits the add-in's global settings in a property grid; OK saves them to their config file.
''' </summary>
Public Class SettingsEditor
    Inherits Form

    Private ReadOnly _grid As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False}

    Public Sub New()
        Text = "MacroSheet"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(420, 360)
        Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        AddHandler ok.Click, Sub() MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings.Save()
        _grid.SelectedObject = MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings
        Controls.Add(_grid)
        Controls.Add(ok)
        AcceptButton = ok
    End Sub
End Class
End Namespace
