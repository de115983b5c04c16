' Declares the contract for a workbook object built around a SpreadsheetGear IWorkbook, which it
' exposes through UnderlyingBook along with its workbook set and names. Its members look up sheets
' by full or short name, add, delete and hide sheets, save to a file, to memory or to a stream
' with an optional password, protect the book, convert dates and map model groups to sheets. Any
' implementing class must supply every overload listed.
Imports SpreadsheetGear
Imports System.IO

Public Interface IWorkbookExtended

    Sub Close()


    Sub ConvertToLocalPlaceholders(FnTree As SourceModelVariables)

    Sub DeleteWorksheet(FullSheetName As String)

    Function HideBlankSheets(keepOptSheet As Boolean) As List(Of String)


    Sub MarkRowForConversionToLocalPlaceholder(var As ISourceModelVariable)

    Sub Protect(password As String, protectStructure As Boolean, protectWindows As Boolean)

    Sub ProtectBook(protectPassword As String)

    Sub SaveAs(filename As String, fileFormat As FileFormat)

    Sub SaveAs(filename As String, fileFormat As FileFormat, password As String)

    Sub SaveStandard()
    ''' <summary>
    ''' Both Sub overloads write into a stream that the caller supplies, while the SaveToStream
    ''' function further down returns a Stream instead.
    ''' </summary>
    Sub SaveToStream(stream As Stream, fileFormat As SpreadsheetGear.FileFormat)
    Sub SaveToStream(stream As Stream, fileFormat As SpreadsheetGear.FileFormat, password As String)

    Sub Unprotect(password As String)
    Function AddSheet(existingSheet As WorksheetExtended, newSheetName As String, tabColor As SpreadsheetGear.Drawing.Color) As WorksheetExtended
    Function ContainsSheet(SheetName As String) As Boolean

    Function DateTimeToNumber(dateTime As DateTime) As Double

    Function FindNamesOfBlankSheets() As List(Of String)

    Function GetDataSet(flags As SpreadsheetGear.Data.GetDataFlags) As DataSet
    Function GetDataSet(reference As String, flags As SpreadsheetGear.Data.GetDataFlags) As DataSet
    Function GetShortNameEquiv(FullName As String) As String


    Function NumberToDateTime(number As Double) As DateTime
    ''' <summary>
    ''' Unlike SaveStandard, this save hands a Boolean result back to the caller.
    ''' </summary>
    Function Save() As Boolean
    Function SaveToMemory(fileFormat As FileFormat) As Byte()
    Function SaveToMemory(fileFormat As FileFormat, password As String) As Byte()
    Function SaveToStream(fileFormat As FileFormat) As Stream
    ''' <summary>
    ''' The three overloads map a model group to its worksheet; the group can be an MMGroup or a
    ''' GroupAxis, and each overload takes a different mix of sheet type and elements.
    ''' </summary>
    Function SheetAssociatedWithGroup(tGroup As MMGroup, elems As MMElements, groups As MMGroups) As WorksheetExtended
    Function SheetAssociatedWithGroup(tGroup As GroupAxis, shtType As MMSheetType, groups As MMGroups) As WorksheetExtended
    Function SheetAssociatedWithGroup(tGroup As MMGroup, shtType As MMSheetType, elems As MMElements, groups As MMGroups) As WorksheetExtended

    Function Style(chosenStyle As String) As IStyle


    Function Worksheet(name As String) As WorksheetExtended
    ReadOnly Property WorksheetsExtended As WorksheetsExtended
    ReadOnly Property Names As INames
    ReadOnly Property WorkbookSet As IWorkbookSet
    ReadOnly Property UnderlyingBook As IWorkbook
    ReadOnly Property FirstInputColumnDefault As Integer
    ''' <summary>
    ''' This is the only settable property here; every other property is read-only.
    ''' </summary>
    Property EnableEvents As Boolean
    Function WorksheetByFullName(FullName As String) As WorksheetExtended
    ReadOnly Property SecondarySheetNames As List(Of String)
End Interface
