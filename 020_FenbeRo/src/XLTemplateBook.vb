' Wraps a SpreadsheetGear workbook used as a model template, forwarding the IWorkbook members it
' implements to the wrapped book and adding template checks and lookups. The constructor caches
' the book's styles by name and records the names of sheets other than the standard template
' sheets. IsOK reruns the validation chain on every read: sheets and styles, then named column and
' row markers, then scenario named ranges. It stops at the first problem, records its message in
' MostRecentIssue, and refills GroupColourPalette only on a full pass. Column and row properties
' turn named ranges into Excel-style letters or 1-based row text, or empty text when unresolved.
Imports System.IO
Public Class XLTemplateBook
    Implements SpreadsheetGear.IWorkbook

    ''' <summary>
    ''' The wrapped workbook; set once in the constructor, which rejects Nothing, and the target of
    ''' every forwarded IWorkbook member.
    ''' </summary>
    Private _baseBook As SpreadsheetGear.IWorkbook 'Excel file as handled by SpreadsheetGear
    ''' <summary>
    ''' Style name to style, filled once at construction from the wrapped book's Styles, so styles
    ''' added to the book later are not in it.
    ''' </summary>
    Private _templateStyles As Dictionary(Of String, SpreadsheetGear.IStyle)
    ''' <summary>
    ''' Starts as Nothing; each failing check overwrites it, and rowColumNumbersOK resets it to
    ''' empty when it passes, so after a fully successful IsOK it is empty.
    ''' </summary>
    Private _mostRecentIssue As String
    ''' <summary>
    ''' Names of the non-standard sheets present at construction, in workbook order.
    ''' </summary>
    Private _originalSheets As List(Of String)

#Region "Properties"

    ''' <summary>
    ''' The sheet named Calculations, or Nothing when the lookup throws; both Master cell properties
    ''' depend on this.
    ''' </summary>
    Private ReadOnly Property SingleCalcSheet As SpreadsheetGear.IWorksheet
        Get
            Try
                Return _baseBook.Worksheets("Calculations")

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Resolves MasterCHK through the Calculations sheet's own Names collection; when that sheet is
    ''' missing the access on Nothing throws and is caught, so the result is Nothing as well.
    ''' </summary>
    Public ReadOnly Property MasterCheckCell As SpreadsheetGear.IRange
        Get
            Try
                Return SingleCalcSheet.Names.Item("MasterCHK").RefersToRange
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same lookup as MasterCheckCell, for the name MasterALERT.
    ''' </summary>
    Public ReadOnly Property MasterAlertCell As SpreadsheetGear.IRange
        Get
            Try
                Return SingleCalcSheet.Names.Item("MasterALERT").RefersToRange
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Keeps every sheet name except the fixed template sheets listed below, preserving workbook
    ''' order; a book with only those sheets gives an empty list.
    ''' </summary>
    Private Function noteOriginalSheets(baseBook As SpreadsheetGear.IWorkbook) As List(Of String)
        Dim sheetList As New List(Of String)
        For Each thisSheet As SpreadsheetGear.IWorksheet In baseBook.Worksheets
            Dim sheetName As String = thisSheet.Name
            Select Case sheetName
                Case "Calculations", GlobalConstants.SingleInputSheetName, "Results", "InpC", "InpT", "Calculations Table", "Results Table"
                    'ignore these sheets
                Case Else

                    sheetList.Add(thisSheet.Name)
            End Select
        Next

        Return sheetList
    End Function

    ''' <summary>
    ''' Exposes the wrapped workbook itself within the assembly, bypassing this wrapper.
    ''' </summary>
    Friend ReadOnly Property BaseBook As SpreadsheetGear.IWorkbook
        Get
            Return _baseBook
        End Get
    End Property

    ''' <summary>
    ''' Not cached: every read reruns the full template validation, which can rewrite
    ''' MostRecentIssue, ModelMakerOptions.FirstScenarioInputColumn and, on success,
    ''' GroupColourPalette.
    ''' </summary>
    Public ReadOnly Property IsOK As Boolean
        Get
            Return HasAllTemplateParts()
        End Get
    End Property

    Public ReadOnly Property MostRecentIssue As String
        Get
            Return _mostRecentIssue
        End Get
    End Property

    ''' <summary>
    ''' Returns the dictionary itself, so changes a caller makes to it are seen by this instance
    ''' too.
    ''' </summary>
    Public ReadOnly Property TemplateStyles As Dictionary(Of String, SpreadsheetGear.IStyle)
        Get
            Return _templateStyles
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the wrapped book's FullName directly.
    ''' </summary>
    Property FullName As String Implements SpreadsheetGear.IWorkbook.FullName
        Get
            Return _baseBook.FullName
        End Get
        Set(value As String)
            _baseBook.FullName = value
        End Set
    End Property


#End Region
    ''' <summary>
    ''' The book must be stored before the two helpers run, since both read it; validation is left
    ''' to IsOK rather than done here.
    ''' </summary>
    Friend Sub New(baseBook As SpreadsheetGear.IWorkbook)
        If baseBook Is Nothing Then
            Throw New ArgumentNullException("baseBook")
        End If

        _baseBook = baseBook

        setTemplateStyles()

        OriginalSheets = noteOriginalSheets(baseBook)

    End Sub
    Private Sub setTemplateStyles()

        ' A fresh dictionary on each call; Add throws ArgumentException if two styles report the
        ' same name.
        _templateStyles = New Dictionary(Of String, SpreadsheetGear.IStyle)

        For Each thisStyle As SpreadsheetGear.IStyle In _baseBook.Styles

            _templateStyles.Add(thisStyle.Name, thisStyle)

        Next
    End Sub

    ''' <summary>
    ''' Collects a list of the names of column headers from a Names list called Headers.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HeadingNames As List(Of String)
        Get
            Dim adhocName As SpreadsheetGear.IName
            Try
                ' Any failure to resolve the workbook-level name Headings yields an empty list
                ' instead of an error.
                adhocName = _baseBook.Names("Headings")
            Catch ex As Exception
                Return New List(Of String)
            End Try
            If adhocName Is Nothing OrElse adhocName.RefersToRange Is Nothing Then Return New List(Of String)
            Dim headings As SpreadsheetGear.IRange = adhocName.RefersToRange

            Dim headername As New List(Of String)

            ' Reads only the first column of the named range, one entry per row; a three-row range
            ' holding A, B and C gives A, B, C.
            For i As Integer = 0 To headings.RowCount - 1


                Dim nameVal = headings(i, 0).Value
                ' A single empty cell discards everything collected so far: values A, empty, C
                ' give an empty list, not A.
                If nameVal Is Nothing Then Return New List(Of String)
                headername.Add(nameVal.ToString)
            Next

            Return headername
        End Get
    End Property

    ''' <summary>
    ''' Each column property below resolves a workbook name to a column letter, or empty text when
    ''' the name is missing; Label on column index 2 gives C.
    ''' </summary>
    Public ReadOnly Property LabelColumn As String
        Get
            Return getColumnFromName("Label")
        End Get
    End Property

    Public ReadOnly Property ScenarioColumn As String
        Get
            Return getColumnFromName("ScenarioPointer")
        End Get
    End Property

    Public ReadOnly Property ConstantsColumn As String
        Get
            Return getColumnFromName("Constants")
        End Get
    End Property
    Public ReadOnly Property UnitsColumn As String
        Get
            Return getColumnFromName("Units")
        End Get
    End Property
    Public ReadOnly Property FirstTimeColumn As String
        Get
            Return getColumnFromName("FirstTime")
        End Get
    End Property
    Public ReadOnly Property TotalsColumn As String
        Get
            Return getColumnFromName("Totals")
        End Get
    End Property

    ''' <summary>
    ''' Row properties return 1-based row numbers as text, so FirstRow on row index 9 gives 10, or
    ''' empty text when the name is missing.
    ''' </summary>
    Public ReadOnly Property FirstCalculationRow As String
        Get
            Return getRowFromName("FirstRow")
        End Get
    End Property

    Public ReadOnly Property FirstTimeRow As String
        Get
            Return getRowFromName("TimeRow")
        End Get
    End Property

    ''' <summary>
    ''' Checks in a fixed order and stops at the first missing marker, recording its message;
    ''' ScenarioColumn is not among these checks, but the ScenarioPointer name is read below.
    ''' </summary>
    Private Function rowColumNumbersOK() As Boolean

        If String.IsNullOrEmpty(LabelColumn) Then
            _mostRecentIssue = "The template does not seem to specify which column should be used for the labels"
            Return False
        ElseIf String.IsNullOrEmpty(ConstantsColumn) Then
            _mostRecentIssue = "The template does not seem to specify which column should be used for constants"
            Return False
        ElseIf String.IsNullOrEmpty(UnitsColumn) Then
            _mostRecentIssue = "The template does not seem to specify which column should be used for the units"
            Return False
        ElseIf String.IsNullOrEmpty(FirstTimeColumn) Then
            _mostRecentIssue = "The template does not seem to specify which column should be used for the first time period"
            Return False
        ElseIf String.IsNullOrEmpty(TotalsColumn) Then
            _mostRecentIssue = "The template does not seem to specify which column should be used for row totals"
            Return False
        ElseIf String.IsNullOrEmpty(FirstCalculationRow) Then
            _mostRecentIssue = "The template does not seem to specify which column should be used for the first calculation row"
            Return False
        ElseIf String.IsNullOrEmpty(FirstTimeRow) Then
            _mostRecentIssue = "The template does not seem to specify which is the row for the timeline."
            Return False
        End If

        Try
            ' Side effect on shared options: stores the zero-based column index of
            ' ScenarioPointer, unlike ScenarioColumn, which adds 1 and converts to a letter; index
            ' 5 stores 5 while ScenarioColumn gives F.
            ModelMakerOptions.FirstScenarioInputColumn = Names("ScenarioPointer").RefersToRange.Column
        Catch ex As Exception
            _mostRecentIssue = "Could not find the scenario columns on the InpC sheet in the template"
            Return False
        End Try

        ' Clearing the message here means a passing check leaves no stale issue from an earlier
        ' call.
        _mostRecentIssue = ""
        Return True
    End Function

    ''' <summary>
    ''' Extracts the column letter used by the Label/Constants/Scenario/FirstTime/Totals columns on the calculation sheet.
    ''' </summary>
    ''' <param name="nme"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getColumnFromName(nme As String) As String
        ' SpreadsheetGear column indexes start at 0 and the letter conversion expects 1, hence the
        ' +1; any failure, such as a missing name, returns empty text.
        Try
            Return convertToColumnLetter(_baseBook.Names(nme).RefersToRange.Column + 1)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Private Function getRowFromName(nme As String) As String
        Try
            ' Row index is zero-based, so index 0 becomes 1.
            Return (_baseBook.Names(nme).RefersToRange.Row + 1).ToString
        Catch ex As Exception
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Rejects 0 and negatives, including the Integer.MinValue that columnNumber returns for empty
    ''' or unparsable text.
    ''' </summary>
    Public Shared Function convertToColumnLetter(colNumber As Integer) As String


        If colNumber < 1 Then
            Throw New ArgumentOutOfRangeException
        End If

        Return getColumnLetter(colNumber)

    End Function

    ''' <summary>
    ''' Recursive function to convert a cells column to a string that would usually be used in Excel.
    ''' </summary>
    ''' <param name="pIndex">The index of the column. It should start at 1!</param>
    ''' <returns></returns>
    Private Shared Function getColumnLetter(pIndex As Integer) As String
        ' Bijective base 26: a remainder of 0 means the digit is Z and one is borrowed from the
        ' quotient. 1 gives A, 26 gives Z, 28 gives quotient 1 and remainder 2 so AB, 52 gives
        ' remainder 0 and quotient 2-1=1 so AZ, and 703 gives AAA.
        Dim mod26 As Integer = pIndex Mod 26
        Dim strVal As String
        Dim whole As Integer = pIndex \ 26

        If mod26 = 0 Then
            strVal = "Z"
            whole -= 1
        Else
            ' Adding 64 maps remainders 1 to 25 onto the character codes of A to Y.
            strVal = ChrW(64 + mod26).ToString()
        End If

        ' Recursion on the remaining quotient prepends the higher-order letters and ends once the
        ' quotient reaches 0.
        If whole > 0 Then
            Return getColumnLetter(whole) + strVal
        Else
            Return strVal
        End If
    End Function

    ''' <summary>
    ''' Converts a column reference string to its column letter
    ''' </summary>
    ''' <param name="colNumber"></param>
    ''' <returns></returns>
    Public Shared Function convertToColumnLetter(ByVal colNumber As String) As String
        ' Numeric text such as 4 gives D, while letter text goes through
        ' convertXLAlphaColReference first; empty text becomes Integer.MinValue, so the integer
        ' overload throws ArgumentOutOfRangeException.
        Dim resultint As Integer = columnNumber(colNumber)


        Return convertToColumnLetter(resultint)

    End Function

    ''' <summary>
    ''' Returns Integer.MinValue for empty input, and also for numeric text that Convert.ToInt32
    ''' rejects, such as 1.5, which IsNumeric accepts.
    ''' </summary>
    Public Shared Function columnNumber(ByVal colText As String) As Integer
        If String.IsNullOrEmpty(colText) Then
            Return Integer.MinValue
        End If

        Dim temp As Integer
        Dim str As String = colText.ToUpper
        ' The numeric test uses the original text; only the letter branch receives the upper-cased
        ' copy.
        If IsNumeric(colText) Then
            Try
                temp = Convert.ToInt32(colText)
            Catch ex As FormatException
                Return Integer.MinValue
            End Try

            Return temp
        Else
            Return RowAndColFromCellRef.convertXLAlphaColReference(str)
        End If
    End Function

#Region "IWorkbook interface"

    ''' <summary>
    ''' The IWorkbook members from here on forward straight to the wrapped book, so their behaviour,
    ''' exceptions included, is the wrapped book's.
    ''' </summary>
    Public Sub Close() Implements SpreadsheetGear.IWorkbook.Close
        _baseBook.Close()
    End Sub

    Public Function DateTimeToNumber(dateTime As Date) As Double Implements SpreadsheetGear.IWorkbook.DateTimeToNumber
        Return _baseBook.DateTimeToNumber(dateTime)
    End Function

    Public Function GetDataSet(flags As SpreadsheetGear.Data.GetDataFlags) As DataSet Implements SpreadsheetGear.IWorkbook.GetDataSet
        Return _baseBook.GetDataSet(flags)

    End Function

    Public Function GetDataSet(reference As String, flags As SpreadsheetGear.Data.GetDataFlags) As DataSet Implements SpreadsheetGear.IWorkbook.GetDataSet
        Return _baseBook.GetDataSet(reference, flags)
    End Function

    Public Sub Protect(password As String, protectStructure As Boolean, protectWindows As Boolean) Implements SpreadsheetGear.IWorkbook.Protect
        _baseBook.Protect(password, protectStructure, protectWindows)
    End Sub

    Public Function NumberToDateTime(number As Double) As Date Implements SpreadsheetGear.IWorkbook.NumberToDateTime
        Return _baseBook.NumberToDateTime(number)
    End Function

    Public Sub Save() Implements SpreadsheetGear.IWorkbook.Save
        _baseBook.Save()
    End Sub

    Public Sub SaveAs(filename As String, fileFormat As SpreadsheetGear.FileFormat) Implements SpreadsheetGear.IWorkbook.SaveAs
        _baseBook.SaveAs(filename, fileFormat)
    End Sub

    Public Sub SaveAs(filename As String, fileFormat As SpreadsheetGear.FileFormat, password As String) Implements SpreadsheetGear.IWorkbook.SaveAs
        _baseBook.SaveAs(filename, fileFormat, password)
    End Sub

    Public Function SaveToMemory(fileFormat As SpreadsheetGear.FileFormat) As Byte() Implements SpreadsheetGear.IWorkbook.SaveToMemory
        Return _baseBook.SaveToMemory(fileFormat)
    End Function

    Public Function SaveToMemory(fileFormat As SpreadsheetGear.FileFormat, password As String) As Byte() Implements SpreadsheetGear.IWorkbook.SaveToMemory
        Return _baseBook.SaveToMemory(fileFormat, password)
    End Function

    Public Sub SaveToStream(stream As IO.Stream, fileFormat As SpreadsheetGear.FileFormat) Implements SpreadsheetGear.IWorkbook.SaveToStream
        _baseBook.SaveToStream(stream, fileFormat)
    End Sub

    Public Sub SaveToStream(stream As IO.Stream, fileFormat As SpreadsheetGear.FileFormat, password As String) Implements SpreadsheetGear.IWorkbook.SaveToStream
        _baseBook.SaveToStream(stream, fileFormat, password)
    End Sub

    Public Function SaveToStream(fileFormat As SpreadsheetGear.FileFormat) As IO.Stream Implements SpreadsheetGear.IWorkbook.SaveToStream
        Return _baseBook.SaveToStream(fileFormat)
    End Function

    Public Sub Unprotect(password As String) Implements SpreadsheetGear.IWorkbook.Unprotect
        _baseBook.Unprotect(password)
    End Sub

    Public Property IsModified As Boolean Implements SpreadsheetGear.IWorkbook.IsModified
        Get
            Return _baseBook.IsModified
        End Get
        Set(value As Boolean)
            _baseBook.IsModified = value
        End Set
    End Property

    Public ReadOnly Property ActiveSheet As SpreadsheetGear.ISheet Implements SpreadsheetGear.IWorkbook.ActiveSheet
        Get
            Return _baseBook.ActiveSheet
        End Get
    End Property

    Public ReadOnly Property ActiveWorksheet As SpreadsheetGear.IWorksheet Implements SpreadsheetGear.IWorkbook.ActiveWorksheet
        Get
            Return _baseBook.ActiveWorksheet
        End Get
    End Property

    Public ReadOnly Property Colors As SpreadsheetGear.IColors Implements SpreadsheetGear.IWorkbook.Colors
        Get
            Return _baseBook.Colors
        End Get
    End Property

    Public ReadOnly Property Date1904 As Boolean Implements SpreadsheetGear.IWorkbook.Date1904
        Get
            Return _baseBook.Date1904
        End Get
    End Property

    Public Property DisplayDrawingObjects As SpreadsheetGear.DisplayDrawingObjects Implements SpreadsheetGear.IWorkbook.DisplayDrawingObjects
        Get
            Return _baseBook.DisplayDrawingObjects
        End Get
        Set(value As SpreadsheetGear.DisplayDrawingObjects)
            _baseBook.DisplayDrawingObjects = value
        End Set
    End Property

    Public ReadOnly Property FileFormat As SpreadsheetGear.FileFormat Implements SpreadsheetGear.IWorkbook.FileFormat
        Get
            Return _baseBook.FileFormat
        End Get
    End Property


    Public ReadOnly Property IconSets As SpreadsheetGear.IIconSets Implements SpreadsheetGear.IWorkbook.IconSets
        Get
            Return _baseBook.IconSets
        End Get
    End Property

    Public ReadOnly Property Name As String Implements SpreadsheetGear.IWorkbook.Name
        Get
            Return _baseBook.Name
        End Get
    End Property

    Public ReadOnly Property Names As SpreadsheetGear.INames Implements SpreadsheetGear.IWorkbook.Names
        Get
            Return _baseBook.Names
        End Get
    End Property

    Public Property PrecisionAsDisplayed As Boolean Implements SpreadsheetGear.IWorkbook.PrecisionAsDisplayed
        Get
            Return _baseBook.PrecisionAsDisplayed
        End Get
        Set(value As Boolean)
            _baseBook.PrecisionAsDisplayed = value
        End Set
    End Property

    Public Property ProtectStructure As Boolean Implements SpreadsheetGear.IWorkbook.ProtectStructure
        Get
            Return _baseBook.ProtectStructure
        End Get
        Set(value As Boolean)
            _baseBook.ProtectStructure = value
        End Set
    End Property

    Public Property ProtectWindows As Boolean Implements SpreadsheetGear.IWorkbook.ProtectWindows
        Get
            Return _baseBook.ProtectWindows
        End Get
        Set(value As Boolean)
            _baseBook.ProtectWindows = value
        End Set
    End Property

    Public Property ReadOnlyRecommended As Boolean Implements SpreadsheetGear.IWorkbook.ReadOnlyRecommended
        Get
            Return _baseBook.ReadOnlyRecommended
        End Get
        Set(value As Boolean)
            _baseBook.ReadOnlyRecommended = value
        End Set
    End Property

    Public Property SaveLinkValues As Boolean Implements SpreadsheetGear.IWorkbook.SaveLinkValues
        Get
            Return _baseBook.SaveLinkValues
        End Get
        Set(value As Boolean)
            _baseBook.SaveLinkValues = value
        End Set
    End Property

    Public ReadOnly Property Sheets As SpreadsheetGear.ISheets Implements SpreadsheetGear.IWorkbook.Sheets
        Get
            Return _baseBook.Sheets
        End Get
    End Property

    Public ReadOnly Property Styles As SpreadsheetGear.IStyles Implements SpreadsheetGear.IWorkbook.Styles
        Get
            Return _baseBook.Styles
        End Get
    End Property

    Public ReadOnly Property Theme As SpreadsheetGear.Themes.ITheme Implements SpreadsheetGear.IWorkbook.Theme
        Get
            Return _baseBook.Theme
        End Get
    End Property

    Public Property UpdateLinks As SpreadsheetGear.UpdateLinks Implements SpreadsheetGear.IWorkbook.UpdateLinks
        Get
            Return _baseBook.UpdateLinks
        End Get
        Set(value As SpreadsheetGear.UpdateLinks)
            _baseBook.UpdateLinks = value
        End Set
    End Property

    Public ReadOnly Property WorkbookSet As SpreadsheetGear.IWorkbookSet Implements SpreadsheetGear.IWorkbook.WorkbookSet
        Get
            Return _baseBook.WorkbookSet
        End Get
    End Property

    Public ReadOnly Property WindowInfo As SpreadsheetGear.IWorkbookWindowInfo Implements SpreadsheetGear.IWorkbook.WindowInfo
        Get
            Return _baseBook.WindowInfo
        End Get
    End Property

    Public ReadOnly Property WindowInfos As SpreadsheetGear.IWorkbookWindowInfos Implements SpreadsheetGear.IWorkbook.WindowInfos
        Get
            Return _baseBook.WindowInfos
        End Get
    End Property

    Public ReadOnly Property Worksheets As SpreadsheetGear.IWorksheets Implements SpreadsheetGear.IWorkbook.Worksheets
        Get
            Return _baseBook.Worksheets
        End Get
    End Property

    Public ReadOnly Property WriteReserved As Boolean Implements SpreadsheetGear.IWorkbook.WriteReserved
        Get
            Return _baseBook.WriteReserved
        End Get
    End Property

    Public ReadOnly Property WriteReservedBy As String Implements SpreadsheetGear.IWorkbook.WriteReservedBy
        Get
            Return _baseBook.WriteReservedBy
        End Get
    End Property

    Public ReadOnly Property IsDisposed As Boolean Implements SpreadsheetGear.IWorkbook.IsDisposed
        Get
            Return _baseBook.IsDisposed
        End Get
    End Property

    ''' <summary>
    ''' Set only by the constructor; the getter returns the list itself, so callers share it.
    ''' </summary>
    Public Property OriginalSheets As List(Of String)
        Get
            Return _originalSheets
        End Get
        Private Set(value As List(Of String))
            _originalSheets = value
        End Set
    End Property

    ''' <summary>
    ''' Reads FirstDifferenceCell through the InpC sheet's Names and returns its zero-based row,
    ''' without the +1 the row properties use; a failed lookup also returns 0, the same as a cell on
    ''' the first row.
    ''' </summary>
    Public ReadOnly Property FirstDifferenceRowInpC As Integer
        Get
            Try
                Return Worksheets("InpC").Names.Item("FirstDifferenceCell").RefersToRange.Row
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Empty until IsOK succeeds, then replaced with a new list on each successful validation.
    ''' </summary>
    Private _groupColourPalette As New List(Of Color)

    Public ReadOnly Property GroupColourPalette As List(Of Color)
        Get
            Return _groupColourPalette
        End Get
    End Property

    Public ReadOnly Property ActiveChartSheet As SpreadsheetGear.IChartSheet Implements SpreadsheetGear.IWorkbook.ActiveChartSheet
        Get
            Return _baseBook.ActiveChartSheet
        End Get
    End Property

    Public ReadOnly Property ChartSheets As SpreadsheetGear.IChartSheets Implements SpreadsheetGear.IWorkbook.ChartSheets
        Get
            Return _baseBook.ChartSheets
        End Get
    End Property

    Public ReadOnly Property BuiltinDocumentProperties As SpreadsheetGear.IBuiltinDocumentProperties Implements SpreadsheetGear.IWorkbook.BuiltinDocumentProperties
        Get
            Return _baseBook.BuiltinDocumentProperties
        End Get
    End Property

    Public ReadOnly Property CustomDocumentProperties As SpreadsheetGear.IDocumentProperties Implements SpreadsheetGear.IWorkbook.CustomDocumentProperties
        Get
            Return _baseBook.CustomDocumentProperties
        End Get
    End Property

    Public ReadOnly Property Factory As SpreadsheetGear.IFactory Implements SpreadsheetGear.IFactoryChild.Factory
        Get
            Return _baseBook.Factory
        End Get
    End Property
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Order matters: sheets and styles first, then the named column and row markers, then the
    ''' scenario names; the palette is built only when all pass, so a failing template keeps its
    ''' previous palette.
    ''' </summary>
    Private Function HasAllTemplateParts() As Boolean
        Dim currentIssue = XLTemplateBook.containsSheetsAndStyles(Me)

        If Not String.IsNullOrEmpty(currentIssue) Then
            _mostRecentIssue = currentIssue
            Return False
        End If

        If Not rowColumNumbersOK() Then Return False

        currentIssue = XLTemplateBook.hasScenarioNamedRanges(Me)
        If Not String.IsNullOrEmpty(currentIssue) Then
            _mostRecentIssue = currentIssue
            Return False
        End If

        _groupColourPalette = getGroupColourPalette(Me)

        Return True
    End Function
    ''' <summary>
    ''' Collects the interior colours of styles named Group level 1, 2, 3 and so on, up to the first
    ''' level whose lookup returns Nothing or throws; with levels 1, 2 and 4 present the list has
    ''' two colours, since the gap at 3 ends the loop.
    ''' </summary>
    Private Shared Function getGroupColourPalette(xLTemplateBook As XLTemplateBook) As List(Of Color)

        Dim colourList As New List(Of Color)
        Dim level As Integer = 1

        Dim styleProvider = xLTemplateBook.Styles

        While True

            Dim symbol = $"Group level {level}"
            Dim thisStyle As SpreadsheetGear.IStyle
            Try
                thisStyle = styleProvider(symbol)
                If thisStyle Is Nothing Then
                    Exit While
                End If
            Catch ex As Exception
                Exit While
            End Try


            colourList.Add(convertFromSSGearColorToSystemColor(thisStyle.Interior.Color))

            level += 1
        End While

        Return colourList
    End Function

    Private Shared Function convertFromSSGearColorToSystemColor(color As SpreadsheetGear.Color) As System.Drawing.Color

        ' Copies the alpha, red, green and blue channels unchanged.
        Return SpreadsheetGear.Drawing.Color.FromArgb(color.A, color.R, color.G, color.B)
    End Function

    ''' <summary>
    ''' Returns the message for the first missing sheet, in the order Calculations, input sheet,
    ''' Results, then checks styles; empty text means all were found.
    ''' </summary>
    Private Shared Function containsSheetsAndStyles(templateFile As SpreadsheetGear.IWorkbook) As String


        If Not XLTemplateBook.ContainsSheet(templateFile, "Calculations") Then
            Return "Could not find the calculation sheet in the template"
        ElseIf Not XLTemplateBook.ContainsSheet(templateFile, GlobalConstants.SingleInputSheetName) Then
            Return "Could not find the input sheet in the template"
        ElseIf Not XLTemplateBook.ContainsSheet(templateFile, "Results") Then
            Return "Could not find the report sheet in the template"
        End If


        ' The instance is only created; the outcome is read from the shared StyleApplier.StylesOK
        ' after construction.
        Dim styleApp As New StyleApplier(templateFile)

        If StyleApplier.StylesOK Then
            Return ""
        Else
            Return "Some of the expected cell styles were not found in the template"
        End If
    End Function


    ''' <summary>
    ''' Presence is decided by whether the indexer throws: a lookup that completes counts as found,
    ''' and only an exception gives False.
    ''' </summary>
    Private Shared Function ContainsSheet(tempFile As SpreadsheetGear.IWorkbook, sheetName As String) As Boolean

        Try
            Dim wksht As SpreadsheetGear.IWorksheet = tempFile.Worksheets(sheetName)


        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Checks eight workbook names in a fixed order and returns the message for the first missing
    ''' one; Label, ScenarioPointer and FirstRow are also read by the column and row properties.
    ''' </summary>
    Private Shared Function hasScenarioNamedRanges(tBook As SpreadsheetGear.IWorkbook) As String

        Dim result As String = checkMissingName(tBook, "SensitivityInputs")

        If Not String.IsNullOrEmpty(result) Then
            Return result
        End If

        result = checkMissingName(tBook, "ExampleInputRow")

        If Not String.IsNullOrEmpty(result) Then
            Return result
        End If

        result = checkMissingName(tBook, "InputChanges")

        If Not String.IsNullOrEmpty(result) Then
            Return result
        End If


        result = checkMissingName(tBook, "FirstDifferenceCell")

        If Not String.IsNullOrEmpty(result) Then
            Return result
        End If

        result = checkMissingName(tBook, "Label")
        If Not String.IsNullOrEmpty(result) Then
            Return result
        End If

        result = checkMissingName(tBook, "scenario")
        If Not String.IsNullOrEmpty(result) Then
            Return result
        End If

        result = checkMissingName(tBook, "ScenarioPointer")
        If Not String.IsNullOrEmpty(result) Then
            Return result
        End If

        result = checkMissingName(tBook, "FirstRow")
        If Not String.IsNullOrEmpty(result) Then
            Return result
        End If

        Return ""
    End Function


    ''' <summary>
    ''' A name that resolves to Nothing and a lookup that throws produce the same message; empty
    ''' text means the name exists.
    ''' </summary>
    Private Shared Function checkMissingName(tBook As SpreadsheetGear.IWorkbook, nameToCheck As String) As String

        Try
            If tBook.Names(nameToCheck) Is Nothing Then
                Return $"The named range {nameToCheck} could not be found in the template Excel file."
            End If

        Catch ex As Exception
            Return $"The named range {nameToCheck} could not be found in the template Excel file."
        End Try
        Return ""

    End Function



#End Region

End Class
