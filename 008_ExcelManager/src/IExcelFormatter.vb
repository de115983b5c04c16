' Declares the operations an Excel formatter offers over a NetOffice Workbook. These cover
' switching updating on or off, checking that Excel responds, and showing the book. They also
' cover fitting columns, adding cell comments, tables, gridlines, protection, VBA modules, buttons
' and UDFs, marking sheets, autosave, and opening or saving files. The Workbook property is the
' only workbook state the interface exposes. Members that take no workbook argument act on
' whatever book the implementation holds.
Imports FenbeRo
Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums
Imports NetOffice.OfficeApi.Enums
Public Interface IExcelFormatter


    Property Workbook As Workbook
    Function TrySetUpdatingOn(value As Boolean, askUserIfExcelBusy As Boolean) As Boolean
    ReadOnly Property UpdatingOn As Boolean
    Sub Show(askUserIfCantShow As Boolean)
    Sub AutoFitColumns(columnsToAutoFit As List(Of Integer), minWidth As Double)
    ReadOnly Property ExcelResponding As Boolean

    Sub AddCellComments(pDescriptions As Dictionary(Of ISourceRange, String), forReviewTool As Boolean)
    Sub Calculate()
    Sub GroupingButtonsAtTop()
    Sub FormatRangeAsTable(SourceRange As Range, TableName As String, TableStyleName As String)
    Sub HideGridlines()
    Sub ProtectBook(pWord As String)

    Sub ScrubNFunctionsFromInputs()

    Function MarkSheetAsPowerBISheetType(SourceRange As Range) As Boolean
    Sub ColourSecondaryAxisSheetsDarkGrey(sheetsToColourDarkGrey As List(Of String))
    Function AddButton(targetSheetName As String, topLeftAddress As String, width As Single, height As Single, macroName As String, buttonText As String) As Shape
    Function AddOptimisationCode(OptimisationFile As String) As Boolean
    Function AddVBACode(FileNameOfModuleToAdd As String) As Boolean
    Function AddUDFs(model As IProject) As Boolean

    Function Save(setPassword As Boolean, password As String) As Boolean
    ''' <summary>
    ''' Unlike the overload above, this one takes the workbook to save as an argument.
    ''' </summary>
    Function Save(fileToSave As Workbook, setPassword As Boolean, password As String) As Boolean


    Function OpenedBookInExcel(xlFile As String, convertToXLSB As Boolean) As Boolean

    Function GetPathSaveAndQuit() As String

    Sub CopyChartFormats()

    Sub TryTurnOnAutoSave()
    Sub TryTurnOffAutoSave()

    Sub AddInfo(templateBook As XLTemplateBook, filePath As String, fileVersion As String)
    Sub MarkSheetAsNamedRangeTable(namedRangeTableSheet As Worksheet)
End Interface
