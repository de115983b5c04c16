Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WritableCellsDialog
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbxCells = New System.Windows.Forms.ListBox()
        Me.btnRemoveCell = New System.Windows.Forms.Button()
        Me.btnAddCell = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lbxCells
        '
        Me.lbxCells.FormattingEnabled = True
        Me.lbxCells.ItemHeight = 16
        Me.lbxCells.Location = New System.Drawing.Point(4, 49)
        Me.lbxCells.Margin = New System.Windows.Forms.Padding(4)
        Me.lbxCells.Name = "lbxCells"
        Me.lbxCells.Size = New System.Drawing.Size(284, 324)
        Me.lbxCells.TabIndex = 0
        '
        'btnRemoveCell
        '
        Me.btnRemoveCell.Location = New System.Drawing.Point(196, 2)
        Me.btnRemoveCell.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRemoveCell.Name = "btnRemoveCell"
        Me.btnRemoveCell.Size = New System.Drawing.Size(43, 39)
        Me.btnRemoveCell.TabIndex = 1
        Me.btnRemoveCell.Text = "-"
        Me.btnRemoveCell.UseVisualStyleBackColor = True
        '
        'btnAddCell
        '
        Me.btnAddCell.Location = New System.Drawing.Point(247, 2)
        Me.btnAddCell.Margin = New System.Windows.Forms.Padding(4)
        Me.btnAddCell.Name = "btnAddCell"
        Me.btnAddCell.Size = New System.Drawing.Size(43, 39)
        Me.btnAddCell.TabIndex = 2
        Me.btnAddCell.Text = "+"
        Me.btnAddCell.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(77, 381)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(139, 38)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'WritableCellsDialog
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(298, 427)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnAddCell)
        Me.Controls.Add(Me.btnRemoveCell)
        Me.Controls.Add(Me.lbxCells)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WritableCellsDialog"
        Me.Text = "Beschreibbare Zellen auswählen..."
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbxCells As System.Windows.Forms.ListBox
    Friend WithEvents btnRemoveCell As System.Windows.Forms.Button
    Friend WithEvents btnAddCell As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
End Class
End Namespace
