' Stores hidden custom properties on the worksheets of one workbook and reads them back into
' dictionaries keyed by sheet name. The properties tie each sheet to a sheet type, to a group and
' its time axis, or to a list of reports. A single tag holds either a group name prefixed with an
' exclamation mark or slash-separated report titles prefixed with a question mark, so the prefix
' decides which reader returns a sheet. Every tag lookup ignores case and uses the first matching
' property. Excel access goes through ExcelTrier wrappers, and most failures are sent to Telemetry
' instead of being thrown.
Imports [OF] = NetOffice.OfficeApi
Imports NetOffice.ExcelApi
Imports FenbeRo
Imports NetOffice.ExcelApi.Enums
Imports NetOffice.OfficeApi.Enums
Imports System.IO
Public Class SheetGroupLink

    ''' <summary>
    ''' GroupNamesForSheets reads a value starting with PrefixGroupNames and ReportNamesForSheets
    ''' reads one starting with PrefixReportNames; both readers ignore any other value.
    ''' </summary>
    Public Const GroupOrReportCustomPropertyTag As String = "MMGroup"
    Public Const TypeCustomPropertyTag As String = "MMSheetType"
    Public Const TimeAxisCustomPropertyTag As String = "MMTimeAxis"
    Public Const PrefixGroupNames As Char = "!"c
    Public Const PrefixReportNames As Char = "?"c

    ''' <summary>
    ''' This is the workbook every instance method reads or tags, while the shared members work on a
    ''' worksheet passed in.
    ''' </summary>
    Private _excelFile As Workbook
    Sub New(XLFile As Workbook)
        _excelFile = XLFile
    End Sub

    ''' <summary>
    ''' A sheet without the type tag yields -1 converted to MMSheetType, so callers can tell
    ''' untagged sheets from tagged ones.
    ''' </summary>
    Public Shared Function ModelMakerSheetType(pSheet As Worksheet) As MMSheetType
        Dim XLSheetProperty = propertyWithGivenName(pSheet.CustomProperties, TypeCustomPropertyTag)
        If XLSheetProperty Is Nothing Then
            Return -1
        Else
            Return XLSheetProperty.Value()
        End If
    End Function

    ''' <summary>
    ''' Each get rereads every worksheet, and each set writes only the sheets named in the
    ''' dictionary, so a read after a set reflects Excel, not the dictionary that was assigned.
    ''' </summary>
    Public Property SheetTypes As Dictionary(Of String, MMSheetType)
        Get
            Return getSheetTypes()
        End Get
        Set(value As Dictionary(Of String, MMSheetType))
            trySetSheetTypes(value)
        End Set
    End Property

    Private Function getSheetTypes() As Dictionary(Of String, MMSheetType)

        Dim toReturn As New Dictionary(Of String, MMSheetType)
        ' When the sheets cannot be reached, the issue is logged and an empty dictionary is
        ' returned, so callers cannot tell this failure from a workbook with no typed sheets.
        Dim XLSheets = ExcelTrier.tryGetworksheets(_excelFile, False)
        If XLSheets Is Nothing Then
            Telemetry.SubmitIssue("Cannot get the sheet types", Nothing)
            Return toReturn
        End If
        For Each sht In XLSheets
            ' Chart sheets and other non-worksheet sheets fail the cast and are skipped.
            Dim tSheet = TryCast(sht, Worksheet)
            If tSheet Is Nothing Then
            Else
                Dim MMSheetType = propertyWithGivenName(tSheet.CustomProperties, TypeCustomPropertyTag)
                If MMSheetType IsNot Nothing Then
                    toReturn.Add(tSheet.Name, MMSheetType.Value)
                End If
            End If
        Next
        Return toReturn
    End Function

    Private Sub trySetSheetTypes(value As Dictionary(Of String, MMSheetType))
        ' The Sub lambda discards trySetProperty's Boolean, so only a failure of the pass as a
        ' whole is reported here.
        If Not ExcelTrier.applyActionToEachWorksheet(_excelFile, True,
                                        Sub(tSheet As Worksheet)
                                            trySetProperty(value, tSheet)
                                        End Sub, False) Then
            Telemetry.SubmitIssue("Could Not apply sheet types", Nothing)
        End If

    End Sub

    Private Shared Function trySetProperty(value As Dictionary(Of String, MMSheetType), tSheet As Worksheet) As Boolean
        Dim tSheetName = tSheet.Name
        ' Sheets absent from the dictionary are left untouched and count as success.
        If Not value.ContainsKey(tSheetName) Then Return True

        Return ExcelTrier.tryExcelAction(Sub()
                                             SetXLProperty(value, tSheet, tSheetName)
                                         End Sub, True, False)

    End Function

    Private Shared Sub SetXLProperty(value As Dictionary(Of String, MMSheetType), tSheet As Worksheet, tSheetName As String)
        Dim tXLProperty = tSheet.CustomProperties
        ' The property collection is released whether or not the write succeeds.
        Try

            ' A sheet already tagged gets its tag's value replaced, kept as a number as Add keeps
            ' it, since lookups read the first tag only.
            Dim tTypeProperty = propertyWithGivenName(tXLProperty, TypeCustomPropertyTag)
            If tTypeProperty IsNot Nothing Then
                tTypeProperty.Value = CInt(value(tSheetName))
            Else
                tXLProperty.Add(TypeCustomPropertyTag, value(tSheetName))
            End If
        Finally
            If tXLProperty IsNot Nothing Then
                DummyMarshal.ReleaseCOMObject(tXLProperty)
            End If
        End Try
    End Sub

    Public ReadOnly Property ReportNamesForSheets() As Dictionary(Of String, List(Of String))
        Get
            Dim toReturn As New Dictionary(Of String, List(Of String))
            Dim XLSheets = ExcelTrier.tryGetworksheets(_excelFile, True)
            If XLSheets Is Nothing Then
                Telemetry.SubmitIssue("Could not set the report names for sheets", Nothing)
                Return toReturn
            End If

            For Each XLSheetObject In XLSheets
                Dim XLSheet = TryCast(XLSheetObject, Worksheet)
                If XLSheet Is Nothing Then Continue For

                Dim MMCustomProperty = propertyWithGivenName(XLSheet.CustomProperties, GroupOrReportCustomPropertyTag)
                If MMCustomProperty Is Nothing Then Continue For

                Dim MMCustomPropertyValue = MMCustomProperty.Value.ToString

                ' For example, ?Sales/Costs gives the list Sales, Costs. TrimStart strips every
                ' leading question mark, and a bare question mark gives a list holding one empty
                ' string.
                If MMCustomPropertyValue.StartsWith(SheetGroupLink.PrefixReportNames) Then
                    toReturn.Add(XLSheet.Name, getNamesSlashDelimited(MMCustomPropertyValue.TrimStart(SheetGroupLink.PrefixReportNames)))
                End If
            Next

            Return toReturn
        End Get
    End Property

    Public Function GroupNamesForSheets() As Dictionary(Of String, GroupNameAxis)
        Dim toReturn As New Dictionary(Of String, GroupNameAxis)
        Dim XLSheets = ExcelTrier.tryGetworksheets(_excelFile, True)
        If XLSheets Is Nothing Then
            Telemetry.SubmitIssue("Could not set the group names for the sheets", Nothing)
            Return toReturn
        End If

        For Each XLSheetObject In XLSheets
            Dim XLSheet = TryCast(XLSheetObject, Worksheet)
            If XLSheet Is Nothing Then Continue For

            Dim MMCustomProperty = propertyWithGivenName(XLSheet.CustomProperties, GroupOrReportCustomPropertyTag)
            If MMCustomProperty Is Nothing Then Continue For

            Dim MMCustomPropertyValue = MMCustomProperty.Value.ToString

            ' The group name is kept whole after the prefix is stripped, and the axis comes from
            ' the separate time-axis tag.
            If MMCustomPropertyValue.StartsWith(SheetGroupLink.PrefixGroupNames) Then

                Dim tAxis = SheetTimeAxis(XLSheet)
                toReturn.Add(XLSheet.Name, New GroupNameAxis(MMCustomPropertyValue.TrimStart(SheetGroupLink.PrefixGroupNames), tAxis))
            End If
        Next

        Return toReturn
    End Function

    ''' <summary>
    ''' If there is no tag, then it returns 0
    ''' </summary>
    Public Shared Function SheetTimeAxis(tSheet As Worksheet) As TimeAxis
        Dim MMtimeAxisProperty = propertyWithGivenName(tSheet.CustomProperties, SheetGroupLink.TimeAxisCustomPropertyTag)
        Try
            If MMtimeAxisProperty Is Nothing Then Return 0
            ' setGroupNamesForSheetsOneAxis passes the enum through a String parameter, so the
            ' axis is stored as its numeric text and CType parses that number back into TimeAxis.
            Return CType(MMtimeAxisProperty.Value.ToString, TimeAxis)
        Finally
            If MMtimeAxisProperty IsNot Nothing Then
                ' Disposing in Finally releases the property wrapper on both the early return and
                ' the conversion path.
                MMtimeAxisProperty.Dispose()
            End If
        End Try
    End Function


    Private Shared Function propertyWithGivenName(propertiesCollection As NetOffice.ExcelApi.CustomProperties, nameToFind As String) As CustomProperty
        Try
            ' COM collections are 1-based, and the first property whose name matches ignoring case
            ' is returned, so later duplicates are never seen.
            For i = 1 To propertiesCollection.Count
                Dim tProperty = propertiesCollection.Item(i)
                If tProperty.Name.ToUpper = nameToFind.ToUpper Then Return tProperty
            Next
        Catch ex As NetOffice.Exceptions.FactoryException
            Telemetry.SubmitIssue("Could not find a custom property called " & nameToFind, Nothing)
            Telemetry.SubmitException(ex, propertiesCollection)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' The primary pass must run first: it gives a sheet its group tag, so a secondary entry for
    ''' the same sheet is then refused and logged instead of written. Report tags are added last,
    ''' through MarkSheetAsReport, which does not check for an existing tag.
    ''' </summary>
    Public Sub SetGroupOrReportNamesForSheets(groups As Dictionary(Of SheetNameAxisElements, MMGroup), reports As Dictionary(Of String, List(Of IReport)))
        setGroupNamesForSheetsOneAxis(groups, TimeAxis.Primary)
        setGroupNamesForSheetsOneAxis(groups, TimeAxis.Secondary)
        setReportNamesForSheets(reports)
    End Sub

    Private Sub setGroupNamesForSheetsOneAxis(groups As Dictionary(Of SheetNameAxisElements, MMGroup), axis As TimeAxis)
        If groups Is Nothing Then Throw New ArgumentNullException("groups")
        If _excelFile Is Nothing Then
            Telemetry.SubmitIssue("Could not find the Excel file when setting group names", Nothing)
            Exit Sub
        End If
        Dim XLSheets = ExcelTrier.tryGetworksheets(_excelFile, False)
        If XLSheets Is Nothing Then
            Telemetry.SubmitIssue("Could not access the sheets. exiting", Nothing)
            Exit Sub
        End If
        ' GetValueOrDefault turns a failed count into 0, so a failed read and a workbook without
        ' sheets both stop here. The count is read once, so the loop only visits sheets present at
        ' the start.
        Dim initialSheetCount = ExcelTrier.tryExcelFunction(Function() XLSheets.Count, False, False).GetValueOrDefault()
        If initialSheetCount = 0 Then
            Telemetry.SubmitIssue("Could not access the sheet count. exiting", Nothing)
            Exit Sub
        End If

        For i = 1 To initialSheetCount
            Dim shtObject = XLSheets(i)
            Dim tSheet = TryCast(shtObject, Worksheet)
            If tSheet Is Nothing Then
                Telemetry.SubmitIssue("Could not convert a sheet to a worksheet when setting group names. It was an object of type: " & shtObject.GetType.Name, Nothing)
                Continue For
            End If

            ' Lookup is by sheet name plus axis, so one sheet can map to different groups per
            ' axis. For example, a group named Revenue for this sheet on the primary axis writes
            ' !Revenue to the group tag and the primary axis to the time-axis tag.
            Dim sheetName As New SheetNameAxisElements(tSheet.Name, axis)
            If groups.ContainsKey(sheetName) Then
                tryAddSheetCustomProperty(tSheet, GroupOrReportCustomPropertyTag, PrefixGroupNames & groups(sheetName).FullyQualifiedName)
                ' Each of the two writes checks only its own tag, so one can be written while the
                ' other is refused.
                tryAddSheetCustomProperty(tSheet, TimeAxisCustomPropertyTag, axis)
            End If
        Next
    End Sub

    Private Shared Sub tryAddSheetCustomProperty(tSheet As Worksheet, groupOrReportCustomPropertyTag As String, value As String)
        If tSheet Is Nothing Then Throw New ArgumentNullException("tSheet")
        Dim hasProp = hasPropertyOfName(tSheet, groupOrReportCustomPropertyTag)
        ' Nothing means the existence check could not reach Excel, and True means the tag already
        ' exists; existing values are never overwritten here.
        If Not hasProp.HasValue Then
            Telemetry.SubmitIssue("Could not access Excel when setting sheet properties for " & tSheet.Name, Nothing)
            Exit Sub
        ElseIf hasProp.Value Then
            Telemetry.SubmitIssue("Tried to set a property twice: " & groupOrReportCustomPropertyTag, Nothing)
            Exit Sub
        End If
        ExcelTrier.tryExcelAction(Sub() tSheet.CustomProperties.Add(groupOrReportCustomPropertyTag, value), False, False)

    End Sub

    Private Shared Function hasPropertyOfName(tSheet As Worksheet, groupOrReportCustomPropertyTag As String) As Boolean?
        ' The nullable result lets the caller tell an Excel failure (Nothing) from an absent tag
        ' (False).
        Return ExcelTrier.tryExcelFunction(Function() (propertyWithGivenName(tSheet.CustomProperties, groupOrReportCustomPropertyTag) IsNot Nothing), True, False)
    End Function

    Private Sub setReportNamesForSheets(reports As Dictionary(Of String, List(Of IReport)))
        Dim XLSheets = ExcelTrier.tryGetworksheets(_excelFile, False)
        If XLSheets IsNot Nothing Then
            For Each XLSheetObject In XLSheets
                Dim XLSheet = TryCast(XLSheetObject, Worksheet)
                ' Only sheets with a non-empty report list are tagged, and reports itself must not
                ' be Nothing once any worksheet is found.
                If XLSheet IsNot Nothing AndAlso reports.ContainsKey(XLSheet.Name) AndAlso reports(XLSheet.Name) IsNot Nothing AndAlso reports(XLSheet.Name).Count > 0 Then
                    MarkSheetAsReport(XLSheet, getSlashDelimitedList(reports(XLSheet.Name)))
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' The tag is added without checking for an existing one, unlike tryAddSheetCustomProperty, and
    ''' the Boolean returned is tryExcelAction's result.
    ''' </summary>
    Public Shared Function MarkSheetAsReport(tSheet As Worksheet, reportNames As String) As Boolean
        Return ExcelTrier.tryExcelAction(Sub() tSheet.CustomProperties.Add(GroupOrReportCustomPropertyTag, PrefixReportNames & reportNames), True, True)
    End Function

    Private Function getSlashDelimitedList(pReports As List(Of IReport)) As String
        If pReports Is Nothing OrElse pReports.Count = 0 Then Return ""

        Dim toReturn As String = ""
        For Each rr In pReports
            ' Titles are joined with slashes, so Sales then Costs gives Sales/Costs. An empty
            ' first title leaves the text empty, so the next title is added without a slash. A
            ' title containing a slash comes back as two names when read by
            ' getNamesSlashDelimited.
            If toReturn = "" Then
                toReturn = rr.Title
            Else
                toReturn &= "/" & rr.Title
            End If
        Next
        Return toReturn
    End Function

    Private Function getNamesSlashDelimited(pNames As String) As List(Of String)
        Return pNames.Split("/"c).ToList
    End Function

End Class
