Imports TalteVan.SwxCommon.ComponentHandling
Imports TalteVan.SwxCommon.SwxCustomProperties
Imports TalteVan.solrotiaComponents
Imports SpreadsheetGear.Windows.Forms
Imports TalteVan.MacroSheet.Enums
Imports System.Windows.Forms
Imports TalteVan.My.Resources.Languages

Namespace MacroSheet.IO
Friend NotInheritable Class MacroSheetSaver

    Private Sub New()
        ' This class cannot be instantiated.
    End Sub

    ''' <summary>
    ''' Return the save state of the macro sheet currently active:
    ''' HasToSaveAsNewMasterSheet - If current SolidWorks assembly has no reference to a findable macro sheet 
    '''                             (custom property DPSMS_COMPNAME is empty), we have to save as a new sheet
    ''' SaveMacroSheetCentral - The current SolidWorks assembly has the same name as the macro sheet given by the
    '''                         DPSMS_COMPNAME custom property
    ''' </summary>
    ''' <param name="adminWorkbook">The active macro sheet which should be checked.</param>
    ''' <returns>An enumeration which indicates whether or not we have to save the macro sheet as a new central macro
    '''          sheet or not and how we should proceed with it.
    ''' </returns>
    Friend Shared Function GetMacroSheetSaveInfo(ByVal adminWorkbook As WorkbookView) As MacroSheetSaveInfo
        Dim msCompName As String = GetMacroSheetProperty("DPSMS_COMPNAME")
        Dim swxRootComp = MacroSheetMain.GetInstance().GetActiveModelDoc().ConfigurationManager.ActiveConfiguration.GetRootComponent3(True)

        If msCompName.Length = 0 Then
            Return MacroSheetSaveInfo.HasToSaveAsNewMasterSheet
        Else
            ' This comparison ignores case, as does the one in GetSaveInfoForClosingMacroSheet.
            If String.Compare(msCompName, swxRootComp.Name2, True) = 0 Then
                Return MacroSheetSaveInfo.SaveMacroSheetCentral
            Else
                Return MacroSheetSaveInfo.HasToSaveAsNewMasterSheet
            End If
        End If
    End Function

    ''' <param name="userClosesApplicationOnStartUp">Indicates whether or not the administrator clicked in the 'Those components do not belong to the model'-dialog on
    ''' the 'Close application'-button.</param>
    Friend Shared Function GetSaveInfoForClosingMacroSheet(ByVal adminWorkbook As WorkbookView, Optional ByVal userClosesApplicationOnStartUp As Boolean = False) As MacroSheetSaveInfo
        ' DontSaveBeforeClosing is the result when closing on startup, when no model is open, or
        ' when the sheet belongs to another component.
        Dim msaveState As MacroSheetSaveInfo = MacroSheetSaveInfo.DontSaveBeforeClosing
        If Not userClosesApplicationOnStartUp Then
            Dim msCompName As String = GetMacroSheetProperty("DPSMS_COMPNAME")
            Dim activeModelDoc = MacroSheetMain.GetInstance().GetActiveModelDoc()
            If activeModelDoc Is Nothing Then
                Return msaveState
            End If
            Dim swxRootComp = activeModelDoc.ConfigurationManager.ActiveConfiguration.GetRootComponent3(True)

            If msCompName.Length = 0 Then
                msaveState = MacroSheetSaveInfo.HasToSaveAsNewMasterSheet
            Else
                ' This comparison ignores case, matching GetMacroSheetSaveInfo.
                If String.Compare(msCompName, swxRootComp.Name2, True) = 0 Then
                    ' IsModified is read under the workbook set lock. The lock is released before
                    ' any return.
                    adminWorkbook.ActiveWorkbook.WorkbookSet.GetLock()
                    If adminWorkbook.ActiveWorkbook.IsModified Then
                        msaveState = MacroSheetSaveInfo.MacroSheetWasModified
                    End If
                    adminWorkbook.ActiveWorkbook.WorkbookSet.ReleaseLock()
                End If
            End If
        End If
        Return msaveState
    End Function

    ''' <summary>
    ''' Tries to save the given macro sheet as new master. By default, the macro sheets are saved under macro sheets name in the
    ''' currently used work directory.
    ''' </summary>
    ''' <param name="adminWorkbook">Teh macro sheet which should be saved.</param>
    Friend Shared Sub SaveAsNewMaster(ByVal adminWorkbook As WorkbookView)
        ' Fall 1: Es gibt bereits ein Excel File zu der aktuell geöffneten SolidWorks-Datei iSt_... wird gesetzt
        ' Abfrage ob trotzdem neu angelegt werden soll
        If MessageBox.Show(Language.Warning_NotAnMacroSheetAssembly, Language.Warning_NotAnMacroSheetAssembly_Header,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            ' Answering No leaves the sheet unsaved and the component properties unchanged.
            Save(adminWorkbook)
        End If
    End Sub

    Friend Shared Sub Save(ByVal adminWorkbook As WorkbookView)
        ' Fall 2: Der aktuell geöffneten SolidWorks-Datei z.B.: "xy.SldPrt" ist aber kein Excel File zugewiesen 
        ' oder eine neue Excel-Datei soll erzeugt werden
        adminWorkbook.ActiveWorkbook.WorkbookSet.GetLock()
        Try
            adminWorkbook.ActiveWorkbook.Save()
        Finally
            adminWorkbook.ActiveWorkbook.WorkbookSet.ReleaseLock()
        End Try
        ' Component names are written to the model only after the workbook save returns.
        WriteComponentNamesInSwxProperties()
    End Sub
End Class
End Namespace
