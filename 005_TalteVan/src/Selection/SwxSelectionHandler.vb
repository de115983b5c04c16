' Moves data between the active SolidWorks model and a macro spreadsheet held in the admin
' workbook. In one direction, the first selected model object is classified by its selection type,
' turned into a data row by a part- or assembly-specific getter, and written to the sheet. In the
' other direction, sheet rows are read back and each is dispatched by its object type text to a
' part- or assembly-specific setter, either for the whole sheet or for a range of sheet row
' numbers. The model selection is cleared before a run and after every row, because the
' suppression check replaces the selection by selecting a component by ID. A read-only dimension
' row rewrites its sheet row and restarts processing from a fresh read, and progress goes out
' through the Progress event.
Imports System.ComponentModel
Imports TalteVan.Configuration
Imports TalteVan.Forms
Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.IO.Reader
Imports TalteVan.MacroSheet.IO.Writer
Imports TalteVan.SwxObjectDataGetters
Imports TalteVan.SwxObjectDataSetters
Imports Microsoft.VisualBasic.ApplicationServices
Imports NLog
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SpreadsheetGear

Namespace Selection
    Public Class SwxSelectionHandler

#Region "Variables"

        ''' <summary>
        ''' Writer and reader are both built on the same admin workbook, so rows written here are
        ''' the ones the setter methods later read back.
        ''' </summary>
        Private ReadOnly _macroSheetWriter As IMacroSheetWriter
        Private ReadOnly _macroSheetReader As IMacroSheetReader
        ''' <summary>
        ''' Ten rows is the limit for non-full licenses; the loop enforces it as a maximum row index
        ''' of 9, which is ten rows counted from index 0.
        ''' </summary>
        Public Const TestLicenseMaxRowCount As Integer = 10
#End Region

#Region "Constructor"

        Public Sub New(ByVal adminWorkbook As IWorkbook)
            _macroSheetWriter = New MacroSheetWriter(adminWorkbook)
            _macroSheetReader = New MacroSheetReader(adminWorkbook)
        End Sub

#End Region

#Region "Methods"

        Public Event Progress As ProgressEventHandler

#Region "Functions"

        ''' <summary>
        ''' Only the first entry of the selection is used; extra selected objects are ignored.
        ''' </summary>
        Friend Sub GetSelectedObject()
            Dim swxObjectDataGetter As ISwxObjectDataGetter

            If MacroSheetMain.GetInstance().ActiveDocumentType = swDocumentTypes_e.swDocASSEMBLY Then
                swxObjectDataGetter = New SwxAssemblyObjectDataGetter()
            Else
                swxObjectDataGetter = New SwxPartObjectDataGetter()
            End If

            ' If nothing supported is selected the list is empty, so the method logs and writes
            ' nothing.
            Dim selectionInfos = SelectionInfo.GetSelectionInfos(MacroSheetMain.GetInstance().GetActiveModelDoc(), SelectionInfo.GetPropertyFlag.SelectType Or SelectionInfo.GetPropertyFlag.[Object])
            If (selectionInfos.Count = 0) Then
                MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Info_SelectionNotSupported, LogLevel.Info, 0, Nothing)
                Return
            End If

            Dim dataRow As MacroSheet.IO.MacroSheetDataRow
            Select Case selectionInfos(0).TypeOfSelectedObject
                Case swSelectType_e.swSelSKETCHES
                    dataRow = swxObjectDataGetter.GetSketchData(selectionInfos(0).SelectedObject)
                Case swSelectType_e.swSelDIMENSIONS
                    Dim getOption As Forms.DialogEnums.DimensionOptionsEnum
                    ' Dimensions and components ask the user for options through a dialog before
                    ' data is collected; feature folders always use the suppression-control option
                    ' without asking.
                    getOption = SwxObjectDataGetterDialogs.ShowDimensionDialogAndGetChoice
                    dataRow = swxObjectDataGetter.GetDimensionData(selectionInfos(0).SelectedObject, getOption)
                Case swSelectType_e.swSelCOMPONENTS
                    Dim compData = SwxObjectDataGetterDialogs.ShowComponentDialogAndGetChoice()
                    dataRow = swxObjectDataGetter.GetComponentData(selectionInfos(0).SelectedObject, compData)
                Case swSelectType_e.swSelBODYFEATURES
                    dataRow = swxObjectDataGetter.GetBodyFeatureData(selectionInfos(0).SelectedObject)
                Case swSelectType_e.swSelFTRFOLDER
                    Dim getOption = Forms.DialogEnums.FeatureFolderOptionsEnum.ControlFeatureFolderSuppression
                    dataRow = swxObjectDataGetter.GetFeatureFolderData(selectionInfos(0).SelectedObject, getOption)
                ' Any other selection type is logged as unsupported, and the method returns before
                ' the writer is called, so no row is written.
                Case Else
                    MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Info_SelectionNotSupported, LogLevel.Info, 0, Nothing)
                    Return
            End Select

            _macroSheetWriter.WriteDataRowToExcelSheet(dataRow)
        End Sub

#End Region

#Region "Setter"

        ''' <summary>
        ''' Processes every row on the sheet, from index 0 to Count - 1; with an empty sheet the
        ''' loop body never runs.
        ''' </summary>
        Friend Sub SetValuesOfSelectedSwxObjects()
            Dim allMacroSheetDataRows = _macroSheetReader.ReadExcelDataRows()
            SetValuesOfSelectedSwxObjectsLoop(0, allMacroSheetDataRows.Count - 1, allMacroSheetDataRows)
        End Sub

        ''' <summary>
        ''' Maps sheet row numbers to list indices and returns the next sheet row to write. For
        ''' example, with rows numbered 3, 5 and 8 and startRow 5, endRow 6, firstIndex is 1, and
        ''' row 8 is the first row past 6, so secondIndex is 2 - 1 = 1 and only row 5 is processed.
        ''' If either index is never found, the function falls through and returns the Integer
        ''' default of 0.
        ''' </summary>
        Friend Function SetValuesOfSelectedSwxObjects(startRow As Integer, endRow As Integer) As Integer
            Dim allMacroSheetDataRows = _macroSheetReader.ReadExcelDataRows
            Dim firstIndex = -1
            Dim secondIndex = -1
            ' Start row 0 always means the first list entry, even if no row has number 0.
            If startRow = 0 Then
                firstIndex = 0
            End If

            For Each dataRow As MacroSheet.IO.MacroSheetDataRow In allMacroSheetDataRows
                If firstIndex = -1 AndAlso dataRow.RowNumber = startRow Then
                    firstIndex = allMacroSheetDataRows.IndexOf(dataRow)
                End If

                If secondIndex = -1 Then
                    If dataRow.RowNumber = endRow Then secondIndex = allMacroSheetDataRows.IndexOf(dataRow)
                    ' When endRow has no row of its own, the range ends just before the first row
                    ' numbered past it. This step is skipped when startRow equals endRow, so a
                    ' single missing row finds no end.
                    If dataRow.RowNumber > endRow And startRow <> endRow Then
                        secondIndex = allMacroSheetDataRows.IndexOf(dataRow) - 1
                        ' The very first row is already beyond endRow, so the range is empty and
                        ' the search stops.
                        If secondIndex = -1 Then Exit For
                    End If
                End If
                If firstIndex > -1 And secondIndex > -1 Then Exit For
            Next

            If firstIndex > -1 And secondIndex > -1 Then
                Return SetValuesOfSelectedSwxObjectsLoop(firstIndex, secondIndex, allMacroSheetDataRows)
            End If
        End Function

        ''' <summary>
        ''' When dataRows is omitted, the sheet is read again; the recursive restart after a
        ''' read-only edit depends on this to see the edited row. The return value is the sheet row
        ''' number that follows the processed range.
        ''' </summary>
        Private Function SetValuesOfSelectedSwxObjectsLoop(startIndex As Integer, endIndex As Integer, Optional dataRows As List(Of MacroSheet.IO.MacroSheetDataRow) = Nothing) As Integer
            Dim swxObjectDataSetter As ISwxObjectDataSetter
            If MacroSheetMain.GetInstance().ActiveDocumentType = swDocumentTypes_e.swDocASSEMBLY Then
                swxObjectDataSetter = New SwxAssemblyObjectDataSetter()
            Else
                swxObjectDataSetter = New SwxPartObjectDataSetter()
            End If

            'Clearing selection to avoid problems with selection
            MacroSheetMain.GetInstance().GetActiveModelDoc().ClearSelection2(True)

            If dataRows Is Nothing Then
                dataRows = _macroSheetReader.ReadExcelDataRows()
            End If

            Dim wasReadOnlyChanged = False

            ' Non-full licenses cap the absolute end index at 9, whatever startIndex is.
            If MacroSheetMain.GetInstance().Settings.LocalSettings.LicenseMode <> LocalSettings.LicenseModeEnum.Full Then
                If endIndex > 9 Then endIndex = 9
            End If

            For i = startIndex To endIndex
                ' Percent of the whole list, not of the range. With 4 rows, i = 0 gives 25 and i =
                ' 3 gives 100.
                RaiseEvent Progress(Me, New ProgressEventArgs(CInt(100 / dataRows.Count * (i + 1)), Nothing))
                Dim dataRow As IO.MacroSheetDataRow = dataRows(i)

                Try

                    'Check if Component is suppressed
                    If CheckComponentSuppression(dataRow) Then
                        ' Continue For still passes through Finally, so the selection is cleared
                        ' for skipped rows too.
                        MacroSheetLog.WriteLogMessage(String.Format(My.Resources.Languages.Language.Info_ComponentIsSuppressedAndWillBeSkipped, dataRow.ObjectName), LogLevel.Info, 0, Nothing)
                        Continue For
                    End If

                    ' Matching is case-insensitive on the type text; several types accept both
                    ' singular and plural spellings.
                    Select Case dataRow.ObjectType.ToUpper()
                        Case "SWSELDIMENSIONS"
                            swxObjectDataSetter.SetDimensionData(dataRow)
                        Case "SWREADDIMENSIONS"
                            swxObjectDataSetter.SetReadOnlyDimensionData(dataRow)
                            ' Copies the identifying fields and the read-only value so the writer
                            ' can update this row in the sheet after the setter has run.
                            Dim changedDataRow As New IO.MacroSheetDataRow With {
                                .ObjectName = dataRow.ObjectName,
                                .ObjectType = dataRow.ObjectType,
                                .ObjectValueType = dataRow.ObjectValueType,
                                .RowNumber = dataRow.RowNumber,
                                .ObjectReadOnlyValue = dataRow.ObjectReadOnlyValue
                            }
                            _macroSheetWriter.EditExcelDataRow(dataRow, changedDataRow)
                            wasReadOnlyChanged = True
                            ' Processing stops here and resumes at the next row in a recursive
                            ' call that re-reads the sheet, because the edit may have changed the
                            ' rows.
                            startIndex = i + 1
                            Exit For
                        Case "SWSELPROPERTY"
                            swxObjectDataSetter.SetPropertyData(dataRow)
                        Case "SWSELCOMPONENTS"
                            swxObjectDataSetter.SetComponentSuppressionData(dataRow)
                        Case "SWSELMATES"
                            swxObjectDataSetter.SetMateSuppressionData(dataRow)
                        Case "SWSELCOMPPATTERN"
                            swxObjectDataSetter.SetComponentPatternSuppressionData(dataRow)
                        Case "SWSELSKETCH", "SWSELSKETCHES"
                            swxObjectDataSetter.SetSketchSuppressionData(dataRow)
                        Case "SWSELBODYFEATURE", "SWSELBODYFEATURES"
                            swxObjectDataSetter.SetBodySuppressionData(dataRow)
                        Case "SWSELCONFIGURATIONS"
                            swxObjectDataSetter.SetConfigurationData(dataRow)
                        Case "FTRFOLDER", "SWSELFTRFOLDER"
                            swxObjectDataSetter.SetFeatureFolderSuppressionData(dataRow)
                        Case "SWHIDECOMPONENT"
                            swxObjectDataSetter.SetComponentVisibiltyData(dataRow)
                        Case "SWCOMMAND"
                            MacroSheetCommands.ExecuteSwxCommand(dataRow)
                        Case "SWLIBPOSFOLDER"
                            swxObjectDataSetter.SetLibraryFeatureData(dataRow)
                        Case "SWREPLACE"
                            swxObjectDataSetter.ReplaceComponent(dataRow)
                        Case Else
                            MacroSheetLog.WriteLogMessage(String.Format(My.Resources.Languages.Language.Warning_UnsupportedObjectType, dataRow.ObjectType), LogLevel.Warn, 0, Nothing)
                    End Select

                Catch ex As Exception
                    ' A failure on one row is logged and the loop goes on with the next row, so
                    ' one bad row does not stop the run.
                    MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Error_SettingSwxValuesFailed, LogLevel.Error, 0, Nothing)
                Finally
                    MacroSheetMain.GetInstance().GetActiveModelDoc.ClearSelection2(True)
                End Try
            Next

            'If read-only-cell changed
            If wasReadOnlyChanged Then
                ' The result of the restart is not used; the return value below comes from this
                ' call's own dataRows and endIndex.
                SetValuesOfSelectedSwxObjectsLoop(startIndex, endIndex)
            End If

            ' The restriction notice appears as a message box and also in the log after every run
            ' under a non-full license.
            If (MacroSheetMain.GetInstance().Settings.LocalSettings.LicenseMode <> LocalSettings.LicenseModeEnum.Full) Then
                MsgBox(String.Format(My.Resources.Languages.Language.License_TestVersionRestrictionInformation, TestLicenseMaxRowCount))
                MacroSheetLog.WriteLogMessage(String.Format(My.Resources.Languages.Language.License_TestVersionRestrictionInformation, TestLicenseMaxRowCount), LogLevel.Warn, 0, Nothing)
            End If

            Dim nextCellToWrite As Integer
            ' For the last row, the next cell is one past its row number; for an empty list
            ' (endIndex -1) it is 0. Otherwise it is the row number of the next unprocessed row,
            ' e.g. 8 when rows are 3, 5, 8 and endIndex is 1.
            If endIndex = dataRows.Count - 1 Then
                If endIndex >= 0 Then
                    nextCellToWrite = dataRows(endIndex).RowNumber + 1
                Else
                    nextCellToWrite = 0
                End If
            Else
                nextCellToWrite = dataRows(endIndex + 1).RowNumber
            End If

            Return nextCellToWrite
        End Function

        ''' <summary>
        ''' Returns True only when a component can be selected by the row's ComponentSelectionString
        ''' and the selected component reports that it is suppressed.
        ''' </summary>
        Private Shared Function CheckComponentSuppression(ByVal dataRow As IO.MacroSheetDataRow) As Boolean
            Dim componentIsSuppressed = False
            Dim modelDoc = MacroSheetMain.GetInstance().GetActiveModelDoc()
            Dim modelDocEx As ModelDocExtension = modelDoc.Extension
            Select Case dataRow.ObjectType.ToUpper()
                ' These types return False without any check.
                Case "SWSELCOMPONENTS", "SWSELBODYFEATURE", "SWSELSKETCH", "SWSELSKETCHES", "SWSELDIMENSIONS"
                Case Else
                    ' Append is False, so this replaces the current selection; the caller clears
                    ' it afterward in Finally.
                    If modelDocEx.SelectByID2(dataRow.ComponentSelectionString, "COMPONENT", 0, 0, 0, False, 0, Nothing, 0) Then
                        'Get Component
                        Dim componentInfoCollection = SelectionInfo.GetSelectionInfos(modelDoc, SelectionInfo.GetPropertyFlag.SelectType Or SelectionInfo.GetPropertyFlag.[Object] Or SelectionInfo.GetPropertyFlag.Component)
                        If componentInfoCollection.Count > 0 Then
                            Dim swComponent As Component2 = componentInfoCollection(0).Component()
                            If swComponent IsNot Nothing Then
                                'Check if Component is suppressed
                                If swComponent.IsSuppressed() Then
                                    componentIsSuppressed = True
                                End If
                            End If
                        End If
                    End If
            End Select
            Return componentIsSuppressed
        End Function

#End Region

#End Region

        ''' <summary>
        ''' Carries a percentage and an optional tag; the handler passes Nothing as the tag.
        ''' </summary>
        Public Class ProgressEventArgs
            Inherits EventArgs
            Public Tag As Object
            Public Sub New(progressPercentage As Integer, tag As Object)
                Me.ProgressPercentage = progressPercentage
                Me.Tag = tag
            End Sub

            Public ReadOnly ProgressPercentage As Integer
        End Class


        Public Delegate Sub ProgressEventHandler(sender As Object, e As ProgressEventArgs)
    End Class

End Namespace
