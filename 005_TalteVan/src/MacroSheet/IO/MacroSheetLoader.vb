Imports TalteVan.MacroSheet.IO
Imports SpreadsheetGear.Windows.Forms
Imports TalteVan.MacroSheet.Enums
Imports System.IO
Imports TalteVan.SwxCommon.SwxCustomProperties

Namespace MacroSheet.IO
Friend NotInheritable Class MacroSheetLoader

    Private Sub New()
        ' This class cannot be instantiated.
    End Sub

    ''' <summary>
    ''' These fields are set by GetMacroSheetLoadInfo and read by LoadSheet, so that method must run
    ''' first.
    ''' </summary>
    Private Shared _dpsmsPath As String
    Private Shared _dpsmsType As String
    Private Shared _sheetPath As String

    ''' <summary>
    ''' Return the load state of the macro sheet currently active:
    ''' CanLoadMacroSheet - SLDXML file exists, central macro sheet exists.
    ''' HasToCreateNewMacroSheet - SLDXML file does not exists, but central macro sheet exists. New macro sheet can be
    ''' created.
    ''' NoSwxFileOpen - If ModelDoc2 object is not present the user hasn't opened a sldxml file and
    '''                 can begin designing a new product.
    ''' </summary>
    ''' <param name="activeWorkbookView">The active macro sheet which should be checked.</param>
    ''' <returns>Enumeration value of the macro sheets load state.</returns>
    Friend Shared Function GetMacroSheetLoadInfo(ByVal activeWorkbookView As WorkbookView) As MacroSheetLoadInfo
        Dim loadState = MacroSheetLoadInfo.NoMatchingMacroSheetFound
        _dpsmsPath = MacroSheetMain.GetInstance().Settings.GlobalSettings.SolrotiaMsWorkPath
        _dpsmsType = GetMacroSheetProperty("DPSMS_TYPE")
        ' The path is built even when DPSMS_TYPE is empty. It is then only used if that bare file
        ' exists.
        _sheetPath = Path.Combine(_dpsmsPath, _dpsmsType & MacroSheetMain.GetInstance().Settings.GlobalSettings.ExcelExtension)

        If _dpsmsType.Length > 0 Then
            loadState = MacroSheetLoadInfo.CanLoadMacroSheet
        ElseIf _dpsmsType.Length = 0 And MacroSheetMain.GetInstance().ClickedAdminMode Then
            If MacroSheetMain.GetInstance().GetActiveModelDoc() Is Nothing Then
                loadState = MacroSheetLoadInfo.NoSwxFileOpen
            Else
                loadState = MacroSheetLoadInfo.HasToCreateNewMacroSheet
            End If
        ElseIf _dpsmsType.Length = 0 And Not MacroSheetMain.GetInstance().ClickedAdminMode Then
            loadState = MacroSheetLoadInfo.NoMatchingMacroSheetFound
        End If
        Return loadState
    End Function

    ''' <summary>
    ''' We try to load the macro sheet given by its path into the UI.
    ''' </summary>
    ''' <param name="activeWorkbookView">The currently loaded macro sheet.</param>
    Friend Shared Function LoadSheet(ByVal activeWorkbookView As WorkbookView) As MacroSheetLoadState
        Dim loadState = MacroSheetLoadState.NotLoaded
        ' Aktives Tabellenblatt wechseln
        If File.Exists(_sheetPath) Then
            MacroSheetBasics.CloseActiveSheet(activeWorkbookView)
            activeWorkbookView.ActiveWorkbook = SpreadsheetGear.Factory.GetWorkbook(_sheetPath, Globalization.CultureInfo.CurrentCulture)

            ' Parameter values are pushed to the model before the component-name comparison
            ' decides between master and derived.
            WriteParameterTableValuesToModelDoc(activeWorkbookView.ActiveWorkbook)

            ' Compontentnames und Dateinamen in SolidWorks Properties übertragen, ansonsten geht's im SolidWorks
            ' nicht richtig ran.
            If IsSolrotiaMsCompnameAndRootCompSame() Then
                loadState = MacroSheetLoadState.LoadedCentralMasterSheet
            Else
                loadState = MacroSheetLoadState.LoadedDerivedSheet
            End If
        End If
        Return loadState
    End Function
End Class
End Namespace
