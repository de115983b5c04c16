Imports SpreadsheetGear
Imports SpreadsheetGear.Commands

''' <summary>
''' Wrapper around preview CommandManager interface for ModelMaker.
''' Pass in a workbook, worksheet or range to the command to execute it.  Recording commands against a range will not work.
''' </summary>    
Public Interface IPreviewCommandManagerWrapper


    ''' <summary>
    ''' Create... methods only build a Command; nothing changes until it is passed to Execute. Clear
    ''' removes both contents and formats, while ClearContents and ClearFormats below each remove
    ''' one.
    ''' </summary>
    Function CreateCommandClear(range As IRange) As Command
    Function CreateCommandClearContents(range As IRange) As Command

    Function CreateCommandClearFormats(range As IRange) As Command

    Function CreateCommandCopy(range As IRange) As Command


    Function CreateCommandCut(range As IRange) As Command

    Function CreateCommandDelete(range As IRange) As Command

    ''' <summary>
    ''' DeleteShiftDirection chooses whether the remaining cells move left or up to fill the gap.
    ''' </summary>
    Function CreateCommandDelete(range As IRange, shiftDirection As DeleteShiftDirection) As Command
#Region "Process"
    ''' <summary>
    ''' Executes a Command
    ''' </summary>
    ''' <param name="command">The Command to execute.</param>
    ''' <remarks>Don't Use!!  use View.Execute method if available.</remarks>
    Function Execute(command As Command) As Boolean

#End Region 'Process

    ''' <summary>
    ''' Redeclared so that calls through the interface reach the wrapper's own versions. Equals and
    ''' GetHashCode must agree for any two wrappers.
    ''' </summary>
    Function Equals(obj As Object) As Boolean

    Overloads Function GetHashCode() As Integer

    Overloads Function ToString() As String

    Function CreateCommandInsert(range As IRange) As Command

    ''' <summary>
    ''' Inserts cells into the spreadsheet, shifting the remaining cells.
    ''' </summary>
    ''' <param name="range">The range to insert.</param>
    ''' <param name="shiftDirection">Either InsertShiftDirection.Left or InsertShiftDirection.Up.
    ''' Cells will be shifted in that direction (after rows or columns were inserted).</param>
    Function CreateCommandInsert(range As IRange, shiftDirection As InsertShiftDirection) As Command

    ''' <summary>
    ''' Plain paste. CreateCommandPasteSpecial below chooses what to paste and can combine it with
    ''' existing values.
    ''' </summary>
    Function CreateCommandPaste(range As IRange) As Command


    ''' <summary>
    ''' Pastes the clipboard contents into the specified spreadsheet cells, possibly
    ''' performing a mathematical operation with the existing data. Note that current spreadsheet clipboard
    ''' data does not Not need to be used. THe command will use this/these ISheet(s)
    ''' clipboard data which was saved when the command was created if available, or the
    ''' last clipboard data for the range's ISheet next. The OLE clipboard data will be used last, if present
    ''' (regardless of whether the spreadsheet clipboard also contains data).
    ''' </summary>
    ''' <param name="range">The range to paste into. This must be from one sheet.</param>
    ''' <param name="pasteType">Specifies which data to paste.</param>
    ''' <param name="pasteOperation">Specifies a mathematical operation to perform.</param>
    ''' <param name="skipBlanks">If true, then blank source cells are skipped.</param>
    ''' <param name="transpose">If true, then values from the copy range are transposed.</param>
    Function CreateCommandPasteSpecial(range As IRange,
                                       pasteType As PasteType,
                                       pasteOperation As PasteOperation,
                                       skipBlanks As Boolean,
                                       transpose As Boolean) As Command


    ''' <summary>
    ''' One overload prints a single sheet with a PrintWhat selection; the other prints any
    ''' collection of IPrintable items. Both can preview or show the print dialog.
    ''' </summary>
    Function CreateCommandPrint(sheet As ISheet, printWhat As SpreadsheetGear.Printing.PrintWhat,
                                printPreview As Boolean, showPrintDialog As Boolean) As Command

    Function CreateCommandPrint(printables As ICollection(Of IPrintable),
                                printPreview As Boolean,
                                showPrintDialog As Boolean) As Command

    Function Redo() As Boolean


    Function Undo() As Boolean

End Interface
