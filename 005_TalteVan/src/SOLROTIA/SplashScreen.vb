Imports System.Globalization
Imports TalteVan.My.Resources.Languages

Namespace Global.SOLROTIA.FrameWork.Common
''' <summary>
''' The maker's registration screen, shown while a product runs in evaluation mode. It shows the
''' computer key; a serial number typed in is taken into the licence only when it is valid for it.
''' </summary>
Public NotInheritable Class SplashScreen
    Inherits Form

    Private ReadOnly _license As License
    Private ReadOnly _txtSerial As New TextBox With {.Dock = DockStyle.Bottom}
    Private ReadOnly _btnRegister As New Button With {.Dock = DockStyle.Right, .AutoSize = True}
    Private ReadOnly _btnContinue As New Button With {.Dock = DockStyle.Right, .AutoSize = True, .DialogResult = DialogResult.Cancel}

    Private Sub New(applicationId As String, menuHint As String, version As String, copyright As String, license As License)
        _license = license
        Text = Language.Dlg_Register_Header & " - " & applicationId
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(420, 170)
        _btnRegister.Text = Language.Dlg_Register_Register
        _btnContinue.Text = Language.Dlg_Register_Continue
        CancelButton = _btnContinue
        Dim info As New Label With {.Dock = DockStyle.Fill, .Text = String.Join(Environment.NewLine,
            menuHint & " " & version, copyright, "", Language.Dlg_Register_Text, license.Key1, "", Language.Dlg_Register_Serial)}
        Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 28}
        buttons.Controls.Add(_btnRegister)
        buttons.Controls.Add(_btnContinue)
        Controls.Add(info)
        Controls.Add(_txtSerial)
        Controls.Add(buttons)
        AddHandler _btnRegister.Click, AddressOf Register_Click
    End Sub

    Private Sub Register_Click(sender As Object, e As EventArgs)
        If _license.IsValidSerial(_txtSerial.Text) Then
            _license.Sn = _txtSerial.Text.Trim()
            DialogResult = DialogResult.OK
        Else
            MessageBox.Show(Me, Language.Dlg_Register_Invalid, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Shows the registration screen modally in the given culture. The owner is used when it is a
    ''' window.
    ''' </summary>
    Public Shared Sub Register(applicationId As String, menuHint As String, version As String, copyright As String, license As License, culture As CultureInfo, owner As Object)
        Language.Culture = culture
        Using screen As New SplashScreen(applicationId, menuHint, version, copyright, license)
            Dim window = TryCast(owner, IWin32Window)
            If window IsNot Nothing AndAlso window.Handle <> IntPtr.Zero Then
                screen.ShowDialog(window)
            Else
                screen.ShowDialog()
            End If
        End Using
    End Sub
End Class
End Namespace
