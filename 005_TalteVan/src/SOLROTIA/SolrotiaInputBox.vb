' Asks the user for a text in a modal dialog whose combo box offers the given names but also
' accepts free typing. Show builds the form, shows it and returns the trimmed text with a Cancel
' flag before the form is disposed.
Imports TalteVan.My.Resources.Languages

Namespace Global.SOLROTIA.FrameWork.Common
''' <summary>
''' The maker's input box: asks for a name, offering the given names to pick from.
''' </summary>
Public NotInheritable Class SolrotiaInputBox
    Inherits Form

    ''' <summary>
    ''' Input starts as "", so a caller never receives Nothing as the text.
    ''' </summary>
    Public Class InputBoxResult
        Public Property Input As String = ""
        Public Property Cancel As Boolean
    End Class

    Private ReadOnly _input As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDown}

    Private Sub New(title As String, prompt As String, defaultValue As String, names As IEnumerable(Of String))
        Text = title
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(360, 90)
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
        Dim cancel As New Button With {.Text = Language.Dlg_Cancel, .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
        Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 28}
        buttons.Controls.Add(ok)
        buttons.Controls.Add(cancel)
        ' Without names the drop-down list stays empty. Cast(Of Object) is needed because
        ' Items.AddRange takes an Object array.
        If names IsNot Nothing Then _input.Items.AddRange(names.Cast(Of Object).ToArray())
        _input.Text = If(defaultValue, "")
        ' WinForms docks the last added control first. So the button panel takes the bottom edge,
        ' then the label takes the top, and the combo box sits below the label.
        Controls.Add(_input)
        Controls.Add(New Label With {.Text = prompt, .Dock = DockStyle.Top})
        Controls.Add(buttons)
        AcceptButton = ok
        CancelButton = cancel
    End Sub

    Public Overloads Shared Function Show(title As String, prompt As String, defaultValue As String, names As IEnumerable(Of String)) As InputBoxResult
        Using box As New SolrotiaInputBox(title, prompt, defaultValue, names)
            Dim answer = box.ShowDialog()
            ' Cancel is True for any result other than OK, including closing the window. The text
            ' is still read inside the Using, before the form is disposed.
            Return New InputBoxResult With {.Cancel = answer <> DialogResult.OK, .Input = box._input.Text.Trim()}
        End Using
    End Function
End Class
End Namespace
