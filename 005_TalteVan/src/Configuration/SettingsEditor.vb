Imports TalteVan.Forms
Imports TalteVan.MacroSheet

Namespace Configuration
''' <summary>
''' Edits the add-in's settings: the global ones (work folder, template, PDM) and the local ones
''' (language, debug mode). OK writes them into the settings and saves both config files; Cancel
''' leaves them as they were. The licence key is entered on the registration screen only.
''' </summary>
Public Class SettingsEditor

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        cboDrawingSaveMode.Items.AddRange([Enum].GetValues(GetType(DialogEnums.DrawingSaveModeEnum)).Cast(Of Object)().ToArray())
    End Sub

    Private Sub SettingsEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim settings = MacroSheetMain.GetInstance().Settings
        With settings.GlobalSettings
            txtWorkPath.Text = .SolrotiaMsWorkPath
            txtExcelExtension.Text = .ExcelExtension
            txtMasterSheetFileName.Text = .MasterSheetFileName
            txtVaultName.Text = .EpdmVaultName
            txtSerialGenerator.Text = .EpdmSerialGenerator
            txtUiidPropName.Text = .UiidPropName
            txtUiidEpdmName.Text = .UiidEpdmName
            txtFileNameProp.Text = .FileNameProp
            txtFilePathProp.Text = .FilePathProp
            txtIgnorePaths.Text = .IgnorePaths
            cboDrawingSaveMode.SelectedItem = .DrawingSaveMode
            chkOnlyInLastVersion.Checked = .OnlyInLastVersion
            chkUseFingerprint.Checked = .UseFingerprint
        End With
        cboLanguage.Text = settings.LocalSettings.Language
        chkDebugMode.Checked = settings.LocalSettings.IsDebugMode
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim settings = MacroSheetMain.GetInstance().Settings
        With settings.GlobalSettings
            .SolrotiaMsWorkPath = txtWorkPath.Text
            .ExcelExtension = txtExcelExtension.Text
            .MasterSheetFileName = txtMasterSheetFileName.Text
            .EpdmVaultName = txtVaultName.Text
            .EpdmSerialGenerator = txtSerialGenerator.Text
            .UiidPropName = txtUiidPropName.Text
            .UiidEpdmName = txtUiidEpdmName.Text
            .FileNameProp = txtFileNameProp.Text
            .FilePathProp = txtFilePathProp.Text
            .IgnorePaths = txtIgnorePaths.Text
            .DrawingSaveMode = CType(cboDrawingSaveMode.SelectedItem, DialogEnums.DrawingSaveModeEnum)
            .OnlyInLastVersion = chkOnlyInLastVersion.Checked
            .UseFingerprint = chkUseFingerprint.Checked
            .Save()
        End With
        settings.LocalSettings.Language = cboLanguage.Text
        settings.LocalSettings.IsDebugMode = chkDebugMode.Checked
        settings.LocalSettings.Save()
        DialogResult = DialogResult.OK
    End Sub
End Class
End Namespace
