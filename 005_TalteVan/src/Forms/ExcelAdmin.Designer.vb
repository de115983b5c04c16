Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ExcelAdmin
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
        Me.scExcelAndLogAndToolstrip = New System.Windows.Forms.SplitContainer()
        Me.tcAdmin = New System.Windows.Forms.TabControl()
        Me.tpDesigner = New System.Windows.Forms.TabPage()
        Me.AdminWb = New SpreadsheetGear.Windows.Forms.WorkbookView()
        Me.fbAdmin = New SpreadsheetGear.Windows.Forms.FormulaBar()
        Me.tpInfo = New System.Windows.Forms.TabPage()
        Me.tvComponents = New System.Windows.Forms.TreeView()
        Me.tsAdmin = New System.Windows.Forms.ToolStrip()
        Me.tsbNew = New System.Windows.Forms.ToolStripButton()
        Me.tsbSave = New System.Windows.Forms.ToolStripButton()
        Me.tsbSaveLocal = New System.Windows.Forms.ToolStripButton()
        Me.tsbCopyMaster = New System.Windows.Forms.ToolStripButton()
        Me.tssFile = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbCapture = New System.Windows.Forms.ToolStripButton()
        Me.tsbCells = New System.Windows.Forms.ToolStripButton()
        Me.tssEdit = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbTest = New System.Windows.Forms.ToolStripButton()
        Me.tsbTestRows = New System.Windows.Forms.ToolStripButton()
        Me.rtbLog = New System.Windows.Forms.RichTextBox()
        Me.ssAdmin = New System.Windows.Forms.StatusStrip()
        Me.tsslInfo = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tspbProgress = New System.Windows.Forms.ToolStripProgressBar()
        CType(Me.scExcelAndLogAndToolstrip, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scExcelAndLogAndToolstrip.Panel1.SuspendLayout()
        Me.scExcelAndLogAndToolstrip.Panel2.SuspendLayout()
        Me.scExcelAndLogAndToolstrip.SuspendLayout()
        Me.tcAdmin.SuspendLayout()
        Me.tpDesigner.SuspendLayout()
        Me.tpInfo.SuspendLayout()
        Me.tsAdmin.SuspendLayout()
        Me.ssAdmin.SuspendLayout()
        Me.SuspendLayout()
        '
        'scExcelAndLogAndToolstrip
        '
        Me.scExcelAndLogAndToolstrip.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scExcelAndLogAndToolstrip.Location = New System.Drawing.Point(0, 0)
        Me.scExcelAndLogAndToolstrip.Name = "scExcelAndLogAndToolstrip"
        Me.scExcelAndLogAndToolstrip.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scExcelAndLogAndToolstrip.Panel1
        '
        Me.scExcelAndLogAndToolstrip.Panel1.Controls.Add(Me.tcAdmin)
        Me.scExcelAndLogAndToolstrip.Panel1.Controls.Add(Me.tsAdmin)
        '
        'scExcelAndLogAndToolstrip.Panel2
        '
        Me.scExcelAndLogAndToolstrip.Panel2.Controls.Add(Me.rtbLog)
        Me.scExcelAndLogAndToolstrip.Panel2Collapsed = True
        Me.scExcelAndLogAndToolstrip.Size = New System.Drawing.Size(800, 538)
        Me.scExcelAndLogAndToolstrip.SplitterDistance = 420
        Me.scExcelAndLogAndToolstrip.TabIndex = 0
        '
        'tcAdmin
        '
        Me.tcAdmin.Controls.Add(Me.tpDesigner)
        Me.tcAdmin.Controls.Add(Me.tpInfo)
        Me.tcAdmin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcAdmin.Location = New System.Drawing.Point(0, 25)
        Me.tcAdmin.Name = "tcAdmin"
        Me.tcAdmin.SelectedIndex = 0
        Me.tcAdmin.Size = New System.Drawing.Size(800, 513)
        Me.tcAdmin.TabIndex = 1
        '
        'tpDesigner
        '
        Me.tpDesigner.Controls.Add(Me.AdminWb)
        Me.tpDesigner.Controls.Add(Me.fbAdmin)
        Me.tpDesigner.Location = New System.Drawing.Point(4, 22)
        Me.tpDesigner.Name = "tpDesigner"
        Me.tpDesigner.Size = New System.Drawing.Size(792, 487)
        Me.tpDesigner.TabIndex = 0
        Me.tpDesigner.Text = "Workbook Designer"
        Me.tpDesigner.UseVisualStyleBackColor = True
        '
        'AdminWb
        '
        Me.AdminWb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AdminWb.FormulaBar = Me.fbAdmin
        Me.AdminWb.Location = New System.Drawing.Point(0, 24)
        Me.AdminWb.Name = "AdminWb"
        Me.AdminWb.Size = New System.Drawing.Size(792, 463)
        Me.AdminWb.TabIndex = 1
        '
        'fbAdmin
        '
        Me.fbAdmin.Dock = System.Windows.Forms.DockStyle.Top
        Me.fbAdmin.Location = New System.Drawing.Point(0, 0)
        Me.fbAdmin.Name = "fbAdmin"
        Me.fbAdmin.Size = New System.Drawing.Size(792, 24)
        Me.fbAdmin.TabIndex = 0
        '
        'tpInfo
        '
        Me.tpInfo.Controls.Add(Me.tvComponents)
        Me.tpInfo.Location = New System.Drawing.Point(4, 22)
        Me.tpInfo.Name = "tpInfo"
        Me.tpInfo.Size = New System.Drawing.Size(792, 487)
        Me.tpInfo.TabIndex = 1
        Me.tpInfo.Text = "Info"
        Me.tpInfo.UseVisualStyleBackColor = True
        '
        'tvComponents
        '
        Me.tvComponents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvComponents.HideSelection = False
        Me.tvComponents.Location = New System.Drawing.Point(0, 0)
        Me.tvComponents.Name = "tvComponents"
        Me.tvComponents.Size = New System.Drawing.Size(792, 487)
        Me.tvComponents.TabIndex = 0
        '
        'tsAdmin
        '
        Me.tsAdmin.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsAdmin.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbNew, Me.tsbSave, Me.tsbSaveLocal, Me.tsbCopyMaster, Me.tssFile, Me.tsbCapture, Me.tsbCells, Me.tssEdit, Me.tsbTest, Me.tsbTestRows})
        Me.tsAdmin.Location = New System.Drawing.Point(0, 0)
        Me.tsAdmin.Name = "tsAdmin"
        Me.tsAdmin.Size = New System.Drawing.Size(800, 25)
        Me.tsAdmin.TabIndex = 0
        '
        'tsbNew
        '
        Me.tsbNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbNew.Name = "tsbNew"
        Me.tsbNew.Text = "Neu"
        Me.tsbNew.ToolTipText = "Neues MacroSheet aus der Vorlage anlegen"
        '
        'tsbSave
        '
        Me.tsbSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbSave.Name = "tsbSave"
        Me.tsbSave.Text = "Speichern"
        Me.tsbSave.ToolTipText = "MacroSheet im Arbeitsverzeichnis speichern"
        '
        'tsbSaveLocal
        '
        Me.tsbSaveLocal.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbSaveLocal.Name = "tsbSaveLocal"
        Me.tsbSaveLocal.Text = "Im Modell speichern"
        Me.tsbSaveLocal.ToolTipText = "MacroSheet speichern und in die Datei des Modells übernehmen"
        '
        'tsbCopyMaster
        '
        Me.tsbCopyMaster.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbCopyMaster.Name = "tsbCopyMaster"
        Me.tsbCopyMaster.Text = "Master kopieren..."
        Me.tsbCopyMaster.ToolTipText = "Modell und MacroSheet unter neuem Namen als neuen Master speichern"
        '
        'tssFile
        '
        Me.tssFile.Name = "tssFile"
        '
        'tsbCapture
        '
        Me.tsbCapture.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbCapture.Name = "tsbCapture"
        Me.tsbCapture.Text = "Auswahl übernehmen"
        Me.tsbCapture.ToolTipText = "Das in SolidWorks gewählte Element als Zeile eintragen"
        '
        'tsbCells
        '
        Me.tsbCells.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbCells.Name = "tsbCells"
        Me.tsbCells.Text = "Eingabezellen..."
        '
        'tssEdit
        '
        Me.tssEdit.Name = "tssEdit"
        '
        'tsbTest
        '
        Me.tsbTest.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbTest.Name = "tsbTest"
        Me.tsbTest.Text = "Testen"
        Me.tsbTest.ToolTipText = "Alle Zeilen auf das Modell anwenden"
        '
        'tsbTestRows
        '
        Me.tsbTestRows.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbTestRows.Name = "tsbTestRows"
        Me.tsbTestRows.Text = "Zeilen testen"
        Me.tsbTestRows.ToolTipText = "Die markierten Zeilen der Variablen anwenden und zur nächsten Zeile gehen"
        '
        'rtbLog
        '
        Me.rtbLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbLog.Location = New System.Drawing.Point(0, 0)
        Me.rtbLog.Name = "rtbLog"
        Me.rtbLog.ReadOnly = True
        Me.rtbLog.Size = New System.Drawing.Size(800, 114)
        Me.rtbLog.TabIndex = 0
        Me.rtbLog.Text = ""
        '
        'ssAdmin
        '
        Me.ssAdmin.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslInfo, Me.tspbProgress})
        Me.ssAdmin.Location = New System.Drawing.Point(0, 538)
        Me.ssAdmin.Name = "ssAdmin"
        Me.ssAdmin.Size = New System.Drawing.Size(800, 22)
        Me.ssAdmin.TabIndex = 1
        '
        'tsslInfo
        '
        Me.tsslInfo.Name = "tsslInfo"
        Me.tsslInfo.Spring = True
        Me.tsslInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tspbProgress
        '
        Me.tspbProgress.Name = "tspbProgress"
        Me.tspbProgress.Size = New System.Drawing.Size(160, 16)
        '
        'ExcelAdmin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 560)
        Me.Controls.Add(Me.scExcelAndLogAndToolstrip)
        Me.Controls.Add(Me.ssAdmin)
        Me.MinimumSize = New System.Drawing.Size(480, 320)
        Me.Name = "ExcelAdmin"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "MacroSheet - Admin"
        Me.scExcelAndLogAndToolstrip.Panel1.ResumeLayout(False)
        Me.scExcelAndLogAndToolstrip.Panel1.PerformLayout()
        Me.scExcelAndLogAndToolstrip.Panel2.ResumeLayout(False)
        CType(Me.scExcelAndLogAndToolstrip, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scExcelAndLogAndToolstrip.ResumeLayout(False)
        Me.tcAdmin.ResumeLayout(False)
        Me.tpDesigner.ResumeLayout(False)
        Me.tpInfo.ResumeLayout(False)
        Me.tsAdmin.ResumeLayout(False)
        Me.tsAdmin.PerformLayout()
        Me.ssAdmin.ResumeLayout(False)
        Me.ssAdmin.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents scExcelAndLogAndToolstrip As System.Windows.Forms.SplitContainer
    Friend WithEvents tcAdmin As System.Windows.Forms.TabControl
    Friend WithEvents tpDesigner As System.Windows.Forms.TabPage
    Friend WithEvents AdminWb As SpreadsheetGear.Windows.Forms.WorkbookView
    Friend WithEvents fbAdmin As SpreadsheetGear.Windows.Forms.FormulaBar
    Friend WithEvents tpInfo As System.Windows.Forms.TabPage
    Friend WithEvents tvComponents As System.Windows.Forms.TreeView
    Friend WithEvents tsAdmin As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbNew As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbSaveLocal As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbCopyMaster As System.Windows.Forms.ToolStripButton
    Friend WithEvents tssFile As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbCapture As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbCells As System.Windows.Forms.ToolStripButton
    Friend WithEvents tssEdit As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbTest As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbTestRows As System.Windows.Forms.ToolStripButton
    Friend WithEvents rtbLog As System.Windows.Forms.RichTextBox
    Friend WithEvents ssAdmin As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslInfo As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tspbProgress As System.Windows.Forms.ToolStripProgressBar
End Class
End Namespace
