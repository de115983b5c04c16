' Contract for tracking changed input row ranges, with a switch and cells to ignore.
Imports SpreadsheetGear

Public Interface IChangedInputRows
    Property EnableChangeTracking As Boolean
    Sub AddChangedRowIfNotThere(newRange As IRange)

    Sub RemoveChangedRowIfThere(rangeToRemove As IRange)

    Sub AddCellToIgnore(targetCell As IRange)
End Interface
