Namespace EPDM
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PartExchangeDialog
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
        Me.dgvExchanges = New System.Windows.Forms.DataGridView()
        Me.colComponentName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colComponentDirectory = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAction = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colExchangeComponentName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colExchangeComponentDirectory = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colUiid = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblAction = New System.Windows.Forms.Label()
        Me.cboAction = New System.Windows.Forms.ComboBox()
        Me.btnDirectory = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.dgvExchanges, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvExchanges
        '
        Me.dgvExchanges.AllowUserToAddRows = False
        Me.dgvExchanges.AllowUserToDeleteRows = False
        Me.dgvExchanges.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvExchanges.AutoGenerateColumns = False
        Me.dgvExchanges.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvExchanges.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colComponentName, Me.colComponentDirectory, Me.colAction, Me.colExchangeComponentName, Me.colExchangeComponentDirectory, Me.colUiid})
        Me.dgvExchanges.Location = New System.Drawing.Point(8, 8)
        Me.dgvExchanges.MultiSelect = False
        Me.dgvExchanges.Name = "dgvExchanges"
        Me.dgvExchanges.RowHeadersVisible = False
        Me.dgvExchanges.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvExchanges.Size = New System.Drawing.Size(884, 400)
        Me.dgvExchanges.TabIndex = 0
        '
        'colComponentName
        '
        Me.colComponentName.DataPropertyName = "ComponentName"
        Me.colComponentName.HeaderText = "Komponente"
        Me.colComponentName.Name = "colComponentName"
        Me.colComponentName.ReadOnly = True
        Me.colComponentName.Width = 140
        '
        'colComponentDirectory
        '
        Me.colComponentDirectory.DataPropertyName = "ComponentDirectory"
        Me.colComponentDirectory.HeaderText = "Verzeichnis"
        Me.colComponentDirectory.Name = "colComponentDirectory"
        Me.colComponentDirectory.ReadOnly = True
        Me.colComponentDirectory.Width = 160
        '
        'colAction
        '
        Me.colAction.DataPropertyName = "Action"
        Me.colAction.HeaderText = "Aktion"
        Me.colAction.Name = "colAction"
        Me.colAction.ReadOnly = True
        Me.colAction.Width = 200
        '
        'colExchangeComponentName
        '
        Me.colExchangeComponentName.DataPropertyName = "ExchangeComponentName"
        Me.colExchangeComponentName.HeaderText = "Neuer Name"
        Me.colExchangeComponentName.Name = "colExchangeComponentName"
        Me.colExchangeComponentName.ReadOnly = False
        Me.colExchangeComponentName.Width = 140
        '
        'colExchangeComponentDirectory
        '
        Me.colExchangeComponentDirectory.DataPropertyName = "ExchangeComponentDirectory"
        Me.colExchangeComponentDirectory.HeaderText = "Neues Verzeichnis"
        Me.colExchangeComponentDirectory.Name = "colExchangeComponentDirectory"
        Me.colExchangeComponentDirectory.ReadOnly = True
        Me.colExchangeComponentDirectory.Width = 160
        '
        'colUiid
        '
        Me.colUiid.DataPropertyName = "Uiid"
        Me.colUiid.HeaderText = "UIID"
        Me.colUiid.Name = "colUiid"
        Me.colUiid.ReadOnly = True
        Me.colUiid.Width = 80
        '
        'lblAction
        '
        Me.lblAction.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblAction.AutoSize = True
        Me.lblAction.Location = New System.Drawing.Point(8, 424)
        Me.lblAction.Name = "lblAction"
        Me.lblAction.Size = New System.Drawing.Size(40, 13)
        Me.lblAction.TabIndex = 1
        Me.lblAction.Text = "Aktion:"
        '
        'cboAction
        '
        Me.cboAction.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cboAction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAction.Location = New System.Drawing.Point(56, 420)
        Me.cboAction.Name = "cboAction"
        Me.cboAction.Size = New System.Drawing.Size(240, 21)
        Me.cboAction.TabIndex = 2
        '
        'btnDirectory
        '
        Me.btnDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDirectory.Location = New System.Drawing.Point(304, 416)
        Me.btnDirectory.Name = "btnDirectory"
        Me.btnDirectory.Size = New System.Drawing.Size(140, 28)
        Me.btnDirectory.TabIndex = 3
        Me.btnDirectory.Text = "Neues Verzeichnis..."
        Me.btnDirectory.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(692, 416)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(96, 28)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(796, 416)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(96, 28)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'PartExchangeDialog
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(900, 452)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnDirectory)
        Me.Controls.Add(Me.cboAction)
        Me.Controls.Add(Me.lblAction)
        Me.Controls.Add(Me.dgvExchanges)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(600, 300)
        Me.Name = "PartExchangeDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "MacroSheet - PDM Teiletausch"
        CType(Me.dgvExchanges, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dgvExchanges As System.Windows.Forms.DataGridView
    Friend WithEvents colComponentName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colComponentDirectory As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAction As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colExchangeComponentName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colExchangeComponentDirectory As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colUiid As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblAction As System.Windows.Forms.Label
    Friend WithEvents cboAction As System.Windows.Forms.ComboBox
    Friend WithEvents btnDirectory As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
End Namespace
