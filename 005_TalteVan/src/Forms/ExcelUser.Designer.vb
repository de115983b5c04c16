Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ExcelUser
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager =
                New System.ComponentModel.ComponentResourceManager(GetType(ExcelUser))
        Me.scTableLog = New System.Windows.Forms.SplitContainer()
        Me.userWorkbook = New SpreadsheetGear.Windows.Forms.WorkbookView()
        Me.ElementHost1 = New System.Windows.Forms.Integration.ElementHost()
        Me.NlogViewerWpf1 = New NlogViewerWpf()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        CType(Me.scTableLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scTableLog.Panel1.SuspendLayout()
        Me.scTableLog.Panel2.SuspendLayout()
        Me.scTableLog.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'scTableLog
        '
        Me.scTableLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scTableLog.Location = New System.Drawing.Point(3, 3)
        Me.scTableLog.Name = "scTableLog"
        Me.scTableLog.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scTableLog.Panel1
        '
        Me.scTableLog.Panel1.Controls.Add(Me.userWorkbook)
        '
        'scTableLog.Panel2
        '
        Me.scTableLog.Panel2.Controls.Add(Me.ElementHost1)
        Me.scTableLog.Size = New System.Drawing.Size(559, 376)
        Me.scTableLog.SplitterDistance = 268
        Me.scTableLog.TabIndex = 5
        '
        'userWorkbook
        '
        Me.userWorkbook.AllowChartExplorer = False
        Me.userWorkbook.Dock = System.Windows.Forms.DockStyle.Fill
        Me.userWorkbook.FormulaBar = Nothing
        Me.userWorkbook.Location = New System.Drawing.Point(0, 0)
        Me.userWorkbook.Name = "userWorkbook"
        Me.userWorkbook.Size = New System.Drawing.Size(559, 268)
        Me.userWorkbook.TabIndex = 5
        Me.userWorkbook.WorkbookSetState = resources.GetString("userWorkbook.WorkbookSetState")
        '
        'ElementHost1
        '
        Me.ElementHost1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ElementHost1.Location = New System.Drawing.Point(0, 0)
        Me.ElementHost1.Name = "ElementHost1"
        Me.ElementHost1.Size = New System.Drawing.Size(559, 104)
        Me.ElementHost1.TabIndex = 6
        Me.ElementHost1.Text = "ElementHost1"
        Me.ElementHost1.Child = Me.NlogViewerWpf1
        '
        'btnRefresh
        '
        Me.btnRefresh.AutoSize = True
        Me.btnRefresh.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnRefresh.Location = New System.Drawing.Point(0, 382)
        Me.btnRefresh.Margin = New System.Windows.Forms.Padding(0)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(565, 24)
        Me.btnRefresh.TabIndex = 3
        Me.btnRefresh.Text = "&Aktualisieren"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(
            New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnRefresh, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.scTableLog, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(
            New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(
            New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(
            New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(565, 406)
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'ExcelUser
        '
        Me.AcceptButton = Me.btnRefresh
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(565, 406)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(319, 267)
        Me.Name = "ExcelUser"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "MacroSheet"
        Me.TopMost = True
        Me.scTableLog.Panel1.ResumeLayout(False)
        Me.scTableLog.Panel2.ResumeLayout(False)
        CType(Me.scTableLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scTableLog.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents scTableLog As SplitContainer
    Friend WithEvents btnRefresh As Button
    Private WithEvents userWorkbook As SpreadsheetGear.Windows.Forms.WorkbookView
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents ElementHost1 As System.Windows.Forms.Integration.ElementHost
    Friend NlogViewerWpf1 As NlogViewerWpf
End Class
End Namespace
