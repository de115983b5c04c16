Namespace Configuration
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SettingsEditor
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tcSettings = New System.Windows.Forms.TabControl()
        Me.tpGeneral = New System.Windows.Forms.TabPage()
        Me.tlpGeneral = New System.Windows.Forms.TableLayoutPanel()
        Me.tpPdm = New System.Windows.Forms.TabPage()
        Me.tlpPdm = New System.Windows.Forms.TableLayoutPanel()
        Me.lblWorkPath = New System.Windows.Forms.Label()
        Me.txtWorkPath = New System.Windows.Forms.TextBox()
        Me.lblExcelExtension = New System.Windows.Forms.Label()
        Me.txtExcelExtension = New System.Windows.Forms.TextBox()
        Me.lblMasterSheetFileName = New System.Windows.Forms.Label()
        Me.txtMasterSheetFileName = New System.Windows.Forms.TextBox()
        Me.lblLanguage = New System.Windows.Forms.Label()
        Me.cboLanguage = New System.Windows.Forms.ComboBox()
        Me.chkDebugMode = New System.Windows.Forms.CheckBox()
        Me.lblVaultName = New System.Windows.Forms.Label()
        Me.txtVaultName = New System.Windows.Forms.TextBox()
        Me.lblSerialGenerator = New System.Windows.Forms.Label()
        Me.txtSerialGenerator = New System.Windows.Forms.TextBox()
        Me.lblUiidPropName = New System.Windows.Forms.Label()
        Me.txtUiidPropName = New System.Windows.Forms.TextBox()
        Me.lblUiidEpdmName = New System.Windows.Forms.Label()
        Me.txtUiidEpdmName = New System.Windows.Forms.TextBox()
        Me.lblFileNameProp = New System.Windows.Forms.Label()
        Me.txtFileNameProp = New System.Windows.Forms.TextBox()
        Me.lblFilePathProp = New System.Windows.Forms.Label()
        Me.txtFilePathProp = New System.Windows.Forms.TextBox()
        Me.lblIgnorePaths = New System.Windows.Forms.Label()
        Me.txtIgnorePaths = New System.Windows.Forms.TextBox()
        Me.lblDrawingSaveMode = New System.Windows.Forms.Label()
        Me.cboDrawingSaveMode = New System.Windows.Forms.ComboBox()
        Me.chkOnlyInLastVersion = New System.Windows.Forms.CheckBox()
        Me.chkUseFingerprint = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tcSettings.SuspendLayout()
        Me.tpGeneral.SuspendLayout()
        Me.tlpGeneral.SuspendLayout()
        Me.tpPdm.SuspendLayout()
        Me.tlpPdm.SuspendLayout()
        Me.SuspendLayout()
        '
        'tcSettings
        '
        Me.tcSettings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcSettings.Controls.Add(Me.tpGeneral)
        Me.tcSettings.Controls.Add(Me.tpPdm)
        Me.tcSettings.Location = New System.Drawing.Point(8, 8)
        Me.tcSettings.Name = "tcSettings"
        Me.tcSettings.SelectedIndex = 0
        Me.tcSettings.Size = New System.Drawing.Size(464, 318)
        Me.tcSettings.TabIndex = 0
        '
        'tpGeneral
        '
        Me.tpGeneral.Controls.Add(Me.tlpGeneral)
        Me.tpGeneral.Location = New System.Drawing.Point(4, 22)
        Me.tpGeneral.Name = "tpGeneral"
        Me.tpGeneral.Padding = New System.Windows.Forms.Padding(3)
        Me.tpGeneral.Size = New System.Drawing.Size(456, 292)
        Me.tpGeneral.TabIndex = 0
        Me.tpGeneral.Text = "Allgemein"
        Me.tpGeneral.UseVisualStyleBackColor = True
        '
        'tlpGeneral
        '
        Me.tlpGeneral.ColumnCount = 2
        Me.tlpGeneral.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 200.0!))
        Me.tlpGeneral.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpGeneral.Controls.Add(Me.lblWorkPath, 0, 0)
        Me.tlpGeneral.Controls.Add(Me.txtWorkPath, 1, 0)
        Me.tlpGeneral.Controls.Add(Me.lblExcelExtension, 0, 1)
        Me.tlpGeneral.Controls.Add(Me.txtExcelExtension, 1, 1)
        Me.tlpGeneral.Controls.Add(Me.lblMasterSheetFileName, 0, 2)
        Me.tlpGeneral.Controls.Add(Me.txtMasterSheetFileName, 1, 2)
        Me.tlpGeneral.Controls.Add(Me.lblLanguage, 0, 3)
        Me.tlpGeneral.Controls.Add(Me.cboLanguage, 1, 3)
        Me.tlpGeneral.Controls.Add(Me.chkDebugMode, 1, 4)
        Me.tlpGeneral.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpGeneral.Location = New System.Drawing.Point(3, 3)
        Me.tlpGeneral.Name = "tlpGeneral"
        Me.tlpGeneral.RowCount = 6
        Me.tlpGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpGeneral.Size = New System.Drawing.Size(450, 286)
        Me.tlpGeneral.TabIndex = 0
        '
        'lblWorkPath
        '
        Me.lblWorkPath.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblWorkPath.AutoSize = True
        Me.lblWorkPath.Location = New System.Drawing.Point(3, 6)
        Me.lblWorkPath.Name = "lblWorkPath"
        Me.lblWorkPath.Size = New System.Drawing.Size(180, 13)
        Me.lblWorkPath.TabIndex = 0
        Me.lblWorkPath.Text = "Arbeitsverzeichnis der Tabellen"
        '
        'txtWorkPath
        '
        Me.txtWorkPath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtWorkPath.Location = New System.Drawing.Point(203, 3)
        Me.txtWorkPath.Name = "txtWorkPath"
        Me.txtWorkPath.Size = New System.Drawing.Size(244, 20)
        Me.txtWorkPath.TabIndex = 1
        '
        'lblExcelExtension
        '
        Me.lblExcelExtension.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblExcelExtension.AutoSize = True
        Me.lblExcelExtension.Location = New System.Drawing.Point(3, 32)
        Me.lblExcelExtension.Name = "lblExcelExtension"
        Me.lblExcelExtension.Size = New System.Drawing.Size(180, 13)
        Me.lblExcelExtension.TabIndex = 2
        Me.lblExcelExtension.Text = "Dateiendung der Tabellen"
        '
        'txtExcelExtension
        '
        Me.txtExcelExtension.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtExcelExtension.Location = New System.Drawing.Point(203, 29)
        Me.txtExcelExtension.Name = "txtExcelExtension"
        Me.txtExcelExtension.Size = New System.Drawing.Size(244, 20)
        Me.txtExcelExtension.TabIndex = 3
        '
        'lblMasterSheetFileName
        '
        Me.lblMasterSheetFileName.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblMasterSheetFileName.AutoSize = True
        Me.lblMasterSheetFileName.Location = New System.Drawing.Point(3, 58)
        Me.lblMasterSheetFileName.Name = "lblMasterSheetFileName"
        Me.lblMasterSheetFileName.Size = New System.Drawing.Size(180, 13)
        Me.lblMasterSheetFileName.TabIndex = 4
        Me.lblMasterSheetFileName.Text = "Vorlage (Ordner Templates)"
        '
        'txtMasterSheetFileName
        '
        Me.txtMasterSheetFileName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMasterSheetFileName.Location = New System.Drawing.Point(203, 55)
        Me.txtMasterSheetFileName.Name = "txtMasterSheetFileName"
        Me.txtMasterSheetFileName.Size = New System.Drawing.Size(244, 20)
        Me.txtMasterSheetFileName.TabIndex = 5
        '
        'lblLanguage
        '
        Me.lblLanguage.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblLanguage.AutoSize = True
        Me.lblLanguage.Location = New System.Drawing.Point(3, 84)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(180, 13)
        Me.lblLanguage.TabIndex = 6
        Me.lblLanguage.Text = "Sprache"
        '
        'cboLanguage
        '
        Me.cboLanguage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboLanguage.Location = New System.Drawing.Point(203, 81)
        Me.cboLanguage.Name = "cboLanguage"
        Me.cboLanguage.Size = New System.Drawing.Size(244, 20)
        Me.cboLanguage.TabIndex = 7
        Me.cboLanguage.Items.AddRange(New Object() {"de-DE", "en-US"})
        '
        'chkDebugMode
        '
        Me.chkDebugMode.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkDebugMode.Location = New System.Drawing.Point(203, 107)
        Me.chkDebugMode.Name = "chkDebugMode"
        Me.chkDebugMode.Size = New System.Drawing.Size(244, 20)
        Me.chkDebugMode.TabIndex = 8
        Me.chkDebugMode.Text = "Debug-Modus"
        Me.chkDebugMode.UseVisualStyleBackColor = True
        '
        'tpPdm
        '
        Me.tpPdm.Controls.Add(Me.tlpPdm)
        Me.tpPdm.Location = New System.Drawing.Point(4, 22)
        Me.tpPdm.Name = "tpPdm"
        Me.tpPdm.Padding = New System.Windows.Forms.Padding(3)
        Me.tpPdm.Size = New System.Drawing.Size(456, 292)
        Me.tpPdm.TabIndex = 1
        Me.tpPdm.Text = "PDM"
        Me.tpPdm.UseVisualStyleBackColor = True
        '
        'tlpPdm
        '
        Me.tlpPdm.ColumnCount = 2
        Me.tlpPdm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 200.0!))
        Me.tlpPdm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpPdm.Controls.Add(Me.lblVaultName, 0, 0)
        Me.tlpPdm.Controls.Add(Me.txtVaultName, 1, 0)
        Me.tlpPdm.Controls.Add(Me.lblSerialGenerator, 0, 1)
        Me.tlpPdm.Controls.Add(Me.txtSerialGenerator, 1, 1)
        Me.tlpPdm.Controls.Add(Me.lblUiidPropName, 0, 2)
        Me.tlpPdm.Controls.Add(Me.txtUiidPropName, 1, 2)
        Me.tlpPdm.Controls.Add(Me.lblUiidEpdmName, 0, 3)
        Me.tlpPdm.Controls.Add(Me.txtUiidEpdmName, 1, 3)
        Me.tlpPdm.Controls.Add(Me.lblFileNameProp, 0, 4)
        Me.tlpPdm.Controls.Add(Me.txtFileNameProp, 1, 4)
        Me.tlpPdm.Controls.Add(Me.lblFilePathProp, 0, 5)
        Me.tlpPdm.Controls.Add(Me.txtFilePathProp, 1, 5)
        Me.tlpPdm.Controls.Add(Me.lblIgnorePaths, 0, 6)
        Me.tlpPdm.Controls.Add(Me.txtIgnorePaths, 1, 6)
        Me.tlpPdm.Controls.Add(Me.lblDrawingSaveMode, 0, 7)
        Me.tlpPdm.Controls.Add(Me.cboDrawingSaveMode, 1, 7)
        Me.tlpPdm.Controls.Add(Me.chkOnlyInLastVersion, 1, 8)
        Me.tlpPdm.Controls.Add(Me.chkUseFingerprint, 1, 9)
        Me.tlpPdm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpPdm.Location = New System.Drawing.Point(3, 3)
        Me.tlpPdm.Name = "tlpPdm"
        Me.tlpPdm.RowCount = 11
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpPdm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpPdm.Size = New System.Drawing.Size(450, 286)
        Me.tlpPdm.TabIndex = 0
        '
        'lblVaultName
        '
        Me.lblVaultName.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblVaultName.AutoSize = True
        Me.lblVaultName.Location = New System.Drawing.Point(3, 6)
        Me.lblVaultName.Name = "lblVaultName"
        Me.lblVaultName.Size = New System.Drawing.Size(180, 13)
        Me.lblVaultName.TabIndex = 0
        Me.lblVaultName.Text = "Tresor"
        '
        'txtVaultName
        '
        Me.txtVaultName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtVaultName.Location = New System.Drawing.Point(203, 3)
        Me.txtVaultName.Name = "txtVaultName"
        Me.txtVaultName.Size = New System.Drawing.Size(244, 20)
        Me.txtVaultName.TabIndex = 1
        '
        'lblSerialGenerator
        '
        Me.lblSerialGenerator.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblSerialGenerator.AutoSize = True
        Me.lblSerialGenerator.Location = New System.Drawing.Point(3, 32)
        Me.lblSerialGenerator.Name = "lblSerialGenerator"
        Me.lblSerialGenerator.Size = New System.Drawing.Size(180, 13)
        Me.lblSerialGenerator.TabIndex = 2
        Me.lblSerialGenerator.Text = "Seriennummern-Generator"
        '
        'txtSerialGenerator
        '
        Me.txtSerialGenerator.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSerialGenerator.Location = New System.Drawing.Point(203, 29)
        Me.txtSerialGenerator.Name = "txtSerialGenerator"
        Me.txtSerialGenerator.Size = New System.Drawing.Size(244, 20)
        Me.txtSerialGenerator.TabIndex = 3
        '
        'lblUiidPropName
        '
        Me.lblUiidPropName.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblUiidPropName.AutoSize = True
        Me.lblUiidPropName.Location = New System.Drawing.Point(3, 58)
        Me.lblUiidPropName.Name = "lblUiidPropName"
        Me.lblUiidPropName.Size = New System.Drawing.Size(180, 13)
        Me.lblUiidPropName.TabIndex = 4
        Me.lblUiidPropName.Text = "UIID-Eigenschaft im Modell"
        '
        'txtUiidPropName
        '
        Me.txtUiidPropName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtUiidPropName.Location = New System.Drawing.Point(203, 55)
        Me.txtUiidPropName.Name = "txtUiidPropName"
        Me.txtUiidPropName.Size = New System.Drawing.Size(244, 20)
        Me.txtUiidPropName.TabIndex = 5
        '
        'lblUiidEpdmName
        '
        Me.lblUiidEpdmName.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblUiidEpdmName.AutoSize = True
        Me.lblUiidEpdmName.Location = New System.Drawing.Point(3, 84)
        Me.lblUiidEpdmName.Name = "lblUiidEpdmName"
        Me.lblUiidEpdmName.Size = New System.Drawing.Size(180, 13)
        Me.lblUiidEpdmName.TabIndex = 6
        Me.lblUiidEpdmName.Text = "UIID-Variable im Tresor"
        '
        'txtUiidEpdmName
        '
        Me.txtUiidEpdmName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtUiidEpdmName.Location = New System.Drawing.Point(203, 81)
        Me.txtUiidEpdmName.Name = "txtUiidEpdmName"
        Me.txtUiidEpdmName.Size = New System.Drawing.Size(244, 20)
        Me.txtUiidEpdmName.TabIndex = 7
        '
        'lblFileNameProp
        '
        Me.lblFileNameProp.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblFileNameProp.AutoSize = True
        Me.lblFileNameProp.Location = New System.Drawing.Point(3, 110)
        Me.lblFileNameProp.Name = "lblFileNameProp"
        Me.lblFileNameProp.Size = New System.Drawing.Size(180, 13)
        Me.lblFileNameProp.TabIndex = 8
        Me.lblFileNameProp.Text = "Eigenschaft für den Dateinamen"
        '
        'txtFileNameProp
        '
        Me.txtFileNameProp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtFileNameProp.Location = New System.Drawing.Point(203, 107)
        Me.txtFileNameProp.Name = "txtFileNameProp"
        Me.txtFileNameProp.Size = New System.Drawing.Size(244, 20)
        Me.txtFileNameProp.TabIndex = 9
        '
        'lblFilePathProp
        '
        Me.lblFilePathProp.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblFilePathProp.AutoSize = True
        Me.lblFilePathProp.Location = New System.Drawing.Point(3, 136)
        Me.lblFilePathProp.Name = "lblFilePathProp"
        Me.lblFilePathProp.Size = New System.Drawing.Size(180, 13)
        Me.lblFilePathProp.TabIndex = 10
        Me.lblFilePathProp.Text = "Eigenschaft für den Pfad"
        '
        'txtFilePathProp
        '
        Me.txtFilePathProp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtFilePathProp.Location = New System.Drawing.Point(203, 133)
        Me.txtFilePathProp.Name = "txtFilePathProp"
        Me.txtFilePathProp.Size = New System.Drawing.Size(244, 20)
        Me.txtFilePathProp.TabIndex = 11
        '
        'lblIgnorePaths
        '
        Me.lblIgnorePaths.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblIgnorePaths.AutoSize = True
        Me.lblIgnorePaths.Location = New System.Drawing.Point(3, 162)
        Me.lblIgnorePaths.Name = "lblIgnorePaths"
        Me.lblIgnorePaths.Size = New System.Drawing.Size(180, 13)
        Me.lblIgnorePaths.TabIndex = 12
        Me.lblIgnorePaths.Text = "Ignorierte Pfade (mit ; getrennt)"
        '
        'txtIgnorePaths
        '
        Me.txtIgnorePaths.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtIgnorePaths.Location = New System.Drawing.Point(203, 159)
        Me.txtIgnorePaths.Name = "txtIgnorePaths"
        Me.txtIgnorePaths.Size = New System.Drawing.Size(244, 20)
        Me.txtIgnorePaths.TabIndex = 13
        '
        'lblDrawingSaveMode
        '
        Me.lblDrawingSaveMode.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblDrawingSaveMode.AutoSize = True
        Me.lblDrawingSaveMode.Location = New System.Drawing.Point(3, 188)
        Me.lblDrawingSaveMode.Name = "lblDrawingSaveMode"
        Me.lblDrawingSaveMode.Size = New System.Drawing.Size(180, 13)
        Me.lblDrawingSaveMode.TabIndex = 14
        Me.lblDrawingSaveMode.Text = "Zeichnungen speichern unter"
        '
        'cboDrawingSaveMode
        '
        Me.cboDrawingSaveMode.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboDrawingSaveMode.Location = New System.Drawing.Point(203, 185)
        Me.cboDrawingSaveMode.Name = "cboDrawingSaveMode"
        Me.cboDrawingSaveMode.Size = New System.Drawing.Size(244, 20)
        Me.cboDrawingSaveMode.TabIndex = 15
        Me.cboDrawingSaveMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'chkOnlyInLastVersion
        '
        Me.chkOnlyInLastVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkOnlyInLastVersion.Location = New System.Drawing.Point(203, 211)
        Me.chkOnlyInLastVersion.Name = "chkOnlyInLastVersion"
        Me.chkOnlyInLastVersion.Size = New System.Drawing.Size(244, 20)
        Me.chkOnlyInLastVersion.TabIndex = 16
        Me.chkOnlyInLastVersion.Text = "Nur in der letzten Version suchen"
        Me.chkOnlyInLastVersion.UseVisualStyleBackColor = True
        '
        'chkUseFingerprint
        '
        Me.chkUseFingerprint.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkUseFingerprint.Location = New System.Drawing.Point(203, 237)
        Me.chkUseFingerprint.Name = "chkUseFingerprint"
        Me.chkUseFingerprint.Size = New System.Drawing.Size(244, 20)
        Me.chkUseFingerprint.TabIndex = 17
        Me.chkUseFingerprint.Text = "Fingerabdruck für Teile verwenden"
        Me.chkUseFingerprint.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(272, 334)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(96, 28)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(376, 334)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(96, 28)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'SettingsEditor
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(480, 370)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tcSettings)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SettingsEditor"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "MacroSheet - Optionen"
        Me.tlpGeneral.ResumeLayout(False)
        Me.tlpGeneral.PerformLayout()
        Me.tpGeneral.ResumeLayout(False)
        Me.tlpPdm.ResumeLayout(False)
        Me.tlpPdm.PerformLayout()
        Me.tpPdm.ResumeLayout(False)
        Me.tcSettings.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tcSettings As System.Windows.Forms.TabControl
    Friend WithEvents tpGeneral As System.Windows.Forms.TabPage
    Friend WithEvents tlpGeneral As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tpPdm As System.Windows.Forms.TabPage
    Friend WithEvents tlpPdm As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblWorkPath As System.Windows.Forms.Label
    Friend WithEvents txtWorkPath As System.Windows.Forms.TextBox
    Friend WithEvents lblExcelExtension As System.Windows.Forms.Label
    Friend WithEvents txtExcelExtension As System.Windows.Forms.TextBox
    Friend WithEvents lblMasterSheetFileName As System.Windows.Forms.Label
    Friend WithEvents txtMasterSheetFileName As System.Windows.Forms.TextBox
    Friend WithEvents lblLanguage As System.Windows.Forms.Label
    Friend WithEvents cboLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents chkDebugMode As System.Windows.Forms.CheckBox
    Friend WithEvents lblVaultName As System.Windows.Forms.Label
    Friend WithEvents txtVaultName As System.Windows.Forms.TextBox
    Friend WithEvents lblSerialGenerator As System.Windows.Forms.Label
    Friend WithEvents txtSerialGenerator As System.Windows.Forms.TextBox
    Friend WithEvents lblUiidPropName As System.Windows.Forms.Label
    Friend WithEvents txtUiidPropName As System.Windows.Forms.TextBox
    Friend WithEvents lblUiidEpdmName As System.Windows.Forms.Label
    Friend WithEvents txtUiidEpdmName As System.Windows.Forms.TextBox
    Friend WithEvents lblFileNameProp As System.Windows.Forms.Label
    Friend WithEvents txtFileNameProp As System.Windows.Forms.TextBox
    Friend WithEvents lblFilePathProp As System.Windows.Forms.Label
    Friend WithEvents txtFilePathProp As System.Windows.Forms.TextBox
    Friend WithEvents lblIgnorePaths As System.Windows.Forms.Label
    Friend WithEvents txtIgnorePaths As System.Windows.Forms.TextBox
    Friend WithEvents lblDrawingSaveMode As System.Windows.Forms.Label
    Friend WithEvents cboDrawingSaveMode As System.Windows.Forms.ComboBox
    Friend WithEvents chkOnlyInLastVersion As System.Windows.Forms.CheckBox
    Friend WithEvents chkUseFingerprint As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
End Namespace
