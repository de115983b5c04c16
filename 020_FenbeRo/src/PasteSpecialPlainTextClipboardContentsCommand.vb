' Pastes clipboard text into a worksheet range through the spreadsheet library's command system.
' Execute reads the clipboard as text and encodes it as UTF-8 with a byte-order mark. It opens
' those bytes as a workbook in a separately locked workbook set. It then copies that sheet's used
' range to the target, using the paste type, operation, skip-blanks and transpose options captured
' by the constructor. Any exception makes Execute return False, and the command offers no undo.
Imports System.Text
Imports System.Windows.Forms
Imports SpreadsheetGear
Imports SpreadsheetGear.Commands

Class PasteSpecialPlainTextClipboardContentsCommand

    Inherits Command

    Private range As IRange
    Private pasteType As PasteType

    Private pasteOperation As PasteOperation
    Private skipBlanks As Boolean
    Private transpose As Boolean

    Public Sub New(ByVal range As IRange, _
        ByVal pasteType As PasteType, _
        ByVal pasteOperation As PasteOperation, _
        ByVal skipBlanks As Boolean, _
        ByVal transpose As Boolean)

        ' The command is bound to the workbook that owns the target range, so the range must be
        ' non-null here.
        MyBase.New(range.Worksheet.Workbook)
        Me.range = range
        Me.pasteType = pasteType
        Me.pasteOperation = pasteOperation
        Me.skipBlanks = skipBlanks
        Me.transpose = transpose
    End Sub

    Protected Overrides Function Execute() As Boolean
        Try
            Dim aString As String
            aString = Clipboard.GetText()

            Dim aByteArray As Byte()
            aByteArray = Encoding.UTF8.GetBytes(aString)

            Dim withPreamble As Byte()
            ' The UTF-8 byte-order mark goes ahead of the text bytes so the in-memory open reads
            ' them as UTF-8 text.
            withPreamble = Encoding.UTF8.GetPreamble.Concat(aByteArray).ToArray

            Dim aWorkbookSet As IWorkbookSet = WorkbookSetWithCustomFunctions.WorkBookSetFactory(False)
            Try
                aWorkbookSet.GetLock()

                ' Open the clipboard text as a workbook
                Dim aCSVWorkbook As IWorkbook = aWorkbookSet.Workbooks.OpenFromMemory(withPreamble)

                ' Copy the range of the table to the starting cell.
                aCSVWorkbook.ActiveWorksheet.UsedRange.Copy(Me.range, Me.pasteType, Me.pasteOperation, Me.skipBlanks, Me.transpose)

                aCSVWorkbook.Close()
            Catch ex As Exception
                Return False
            Finally
                ' The lock is released whether the open or copy succeeded or threw.
                If aWorkbookSet IsNot Nothing Then aWorkbookSet.ReleaseLock()
            End Try
            ' Failures inside the inner block return False, as does a failure reading or
            ' encoding the clipboard text.
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Overrides ReadOnly Property DisplayText() As String
        Get
            Return "Paste special information from Excel"
        End Get
    End Property

    Public Overrides ReadOnly Property UndoSupport() As Commands.CommandUndoSupport
        Get
            ' Undo is not supported, so a paste done by this command cannot be reversed through
            ' it.
            Return CommandUndoSupport.None
        End Get
    End Property

End Class
