' Pastes clipboard text into a range as plain values by routing it through a temporary workbook.
' Execute encodes the text as UTF-8 with a byte order mark, opens those bytes as a workbook in a
' new set from WorkBookSetFactory, copies the values of the active sheet's used range onto the
' range given to the constructor, and closes the temporary workbook.
Imports SpreadsheetGear
Imports SpreadsheetGear.Commands
Imports SG = SpreadsheetGear

Friend Class PastePlaintextClipboardContentsCommand
    Inherits Commands.Command
    Private range As SG.IRange

    Public Sub New(range As SG.IRange)
        MyBase.New(range.Worksheet.Workbook)
        Me.range = range
    End Sub

    Public Overrides ReadOnly Property DisplayText() As String
        Get
            Return "Paste values from Excel"
        End Get
    End Property

    Protected Overrides Function Execute() As Boolean

        Try
            Dim content = System.Windows.Forms.Clipboard.GetText

            Dim dataBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(content)

            ' Create the final byte array with UTF-8 BOM (if necessary)
            Dim dataBytesWithBOM() As Byte = System.Text.Encoding.UTF8.GetPreamble().Concat(dataBytes).ToArray()

            Dim destinationWorkbookSet = WorkbookSetWithCustomFunctions.WorkBookSetFactory(False)
            Try

                ' The temporary set's lock is released in Finally whether the open and copy
                ' succeed or not; any failure in between makes Execute return False.
                destinationWorkbookSet.GetLock()
                Dim destinationWorkbook = destinationWorkbookSet.Workbooks.OpenFromMemory(dataBytesWithBOM)

                ' Only values are pasted, with no arithmetic operation, blanks not skipped and no
                ' transpose.
                destinationWorkbook.ActiveWorksheet.UsedRange.Copy(
                        range, PasteType.Values,
                             PasteOperation.None, False, False)

                destinationWorkbook.Close()
                Return True
            Catch ex As Exception
                Return False
            Finally
                destinationWorkbookSet.ReleaseLock()

            End Try

        Catch ex As Exception
            ' Reached only if reading the clipboard, encoding or creating the set throws; later
            ' failures return False from the inner handler.
            Return False
        End Try
    End Function

    Protected Overrides Function Undo() As Boolean
        Return MyBase.Undo()
    End Function

    Public Overrides ReadOnly Property UndoSupport() As Commands.CommandUndoSupport
        Get
            Return CommandUndoSupport.NoUndo
        End Get
    End Property
End Class
