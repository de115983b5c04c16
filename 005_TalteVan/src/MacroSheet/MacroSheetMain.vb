' Serves as the add-in's central object: it holds the SolidWorks application, the settings, the
' license and the window handles, and opens the admin, user, part-exchange and options windows
' owned by the SolidWorks main window. A shared instance is set by the SldWorks constructor, read
' through GetInstance and cleared by DestroyInstance. SetSwApp must receive a non-null application
' before any window opens, since it builds the owner window they all use. GetActiveModelDoc also
' refreshes ActiveDocumentType, which the part-exchange paths check right after calling it. Each
' path that opens a window calls ShowAnnoyingRegisterScreen first.
Imports System.Windows.Forms
Imports System.Threading
Imports SOLROTIA.FrameWork.Common
Imports TalteVan.Helper
Imports NLog
Imports NLog.Config
Imports NLog.LogManager
Imports NLog.Targets
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swdocumentmgr
Imports TalteVan.Forms
Imports TalteVan.EPDM
Imports TalteVan.SwxCommon
Imports TalteVan.Configuration
Imports TalteVan.My

Namespace MacroSheet
Public NotInheritable Class MacroSheetMain
    Private ReadOnly _settings As New AppConfig
    Private _license As License
    Private ReadOnly _external As New ExternalAccess
    ' Typed as Form and made on first use: under Mono ExcelUser's type (its WPF log host) cannot be loaded.
    Private _userUi As Form
    ''' <summary>
    ''' Kept so that RestartAdminUi can close the current admin window; AdminUi exposes it to the
    ''' forms.
    ''' </summary>
    Private _adminUi As ExcelAdmin
    Private _swApp As SldWorks
    Private _activeDocumentType As swDocumentTypes_e = swDocumentTypes_e.swDocNONE
    Private _clickedAdminMode As Boolean
    Private _epdmPartExchanger As EpdmPartExchanger
    Private _solidWorksWindow As Win32Window
    ''' <summary>
    ''' Owner for every window shown here; stays Nothing until SetSwApp gets a non-null application,
    ''' and is built from the handle of _solidWorksWindow.
    ''' </summary>
    Private _ownerWindow As Win32Window
    ''' <summary>
    ''' The shared instance that GetInstance returns and that the SldWorks constructor overwrites.
    ''' </summary>
    Private Shared _instance As MacroSheetMain

    Public ReadOnly Property Settings() As AppConfig
        Get
            Return _settings
        End Get
    End Property

    Public ReadOnly Property SwApp() As SldWorks
        Get
            Return _swApp
        End Get
    End Property

    Public Property ActiveDocumentType() As swDocumentTypes_e
        Get
            Return _activeDocumentType
        End Get
        Private Set(ByVal value As swDocumentTypes_e)
            _activeDocumentType = value
        End Set
    End Property

    Public Property ClickedAdminMode() As Boolean
        Get
            Return _clickedAdminMode
        End Get
        Private Set(ByVal value As Boolean)
            _clickedAdminMode = value
        End Set
    End Property

    Public ReadOnly Property License() As License
        Get
            ' Built lazily on first read from the application id, a key computed for this computer
            ' and the stored license key, then reused.
            If _license Is Nothing Then
                _license = New License(Settings.LocalSettings.ApplicationIdFull, License.GetKey1ForComputer(True), Settings.LocalSettings.LicenseKey)
            End If
            Return _license
        End Get
    End Property

    'Internal Properties:

    Friend ReadOnly Property AdminUi() As ExcelAdmin
        Get
            Return _adminUi
        End Get
    End Property

    ''' <summary>
    ''' After this, GetInstance makes a new instance with the parameterless constructor, which sets
    ''' neither SwApp nor logging, so SetSwApp must be called again.
    ''' </summary>
    Public Sub DestroyInstance()
        _instance = Nothing
    End Sub

    Public Shared Function GetInstance() As MacroSheetMain
        If _instance Is Nothing Then
            _instance = New MacroSheetMain()
        End If
        Return _instance
    End Function

    Public Sub SetSwApp(ByVal solidWorks As SldWorks)
        ' A Nothing argument is ignored, so the earlier application and windows stay in place.
        If solidWorks IsNot Nothing Then
            _swApp = solidWorks
            'register adminnui to solidworks
            _solidWorksWindow = New Win32Window(_swApp)
            _ownerWindow = New Win32Window(_solidWorksWindow.Handle)
        End If

    End Sub

    Public Sub InitLogHelper()
        MacroSheetLog.Init()
    End Sub

    'Constructors:
    Public Sub New()
        'nnop
    End Sub

    Public Sub New(ByVal swApp As SldWorks)
        _instance = Me ' the add-in's start: the windows reach this instance through GetInstance
        _swApp = swApp
        Me.SetSwApp(_swApp)
        Me.InitLogHelper()
    End Sub


    ''' <summary>
    ''' gets the the active modeldoc2 object
    ''' </summary>
    ''' <returns>if no document is open, nothing is returned</returns>
    ''' <remarks></remarks>
    Public Function GetActiveModelDoc() As ModelDoc2
        ' Needs SwApp to be set, since it is read without a check.
        Dim doc As ModelDoc2 = SwApp.ActiveDoc
        If doc IsNot Nothing Then
            ' ActiveDocumentType follows the active document, so a drawing is never taken for the
            ' assembly or part that was active before it.
            Select Case doc.GetType
                Case swDocumentTypes_e.swDocASSEMBLY
                    ActiveDocumentType = swDocumentTypes_e.swDocASSEMBLY
                Case swDocumentTypes_e.swDocPART
                    ActiveDocumentType = swDocumentTypes_e.swDocPART
                ' Any other type is cast straight across, so a drawing yields swDocDRAWING.
                Case Else
                    ActiveDocumentType = CType(doc.GetType, swDocumentTypes_e)
            End Select
        Else
            ' With no open document callers see swDocNONE, which makes the part-exchange paths
            ' refuse to run.
            ActiveDocumentType = swDocumentTypes_e.swDocNONE
        End If

        Return doc
    End Function

    Public Function GetActiveCustomPropMan() As CustomPropertyManager
        Dim activeDoc As ModelDoc2 = Me.GetActiveModelDoc()
        Dim customPropMan As CustomPropertyManager = Nothing
        If activeDoc IsNot Nothing Then
            ' The empty configuration name selects the document-level custom properties rather
            ' than those of one configuration.
            customPropMan = activeDoc.Extension.CustomPropertyManager("")
        End If
        Return customPropMan
    End Function

    Public Function GetActiveSelectionMan() As SelectionMgr
        Dim activeDoc As ModelDoc2 = Me.GetActiveModelDoc()
        Dim selectionManager As SelectionMgr = Nothing
        If activeDoc IsNot Nothing Then
            selectionManager = CType(activeDoc.SelectionManager, SelectionMgr)
        End If
        Return selectionManager
    End Function


    ''' <summary>
    ''' shows annoying screen if version is in eval mode
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowAnnoyingRegisterScreen()
        ' Only eval mode shows the splash; other modes return at once.
        If Settings.LocalSettings.LicenseMode = LocalSettings.LicenseModeEnum.Eval Then
            'change sreen language
            Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(Settings.LocalSettings.Language)
            SplashScreen.Register(Settings.LocalSettings.ApplicationIdFull, My.Resources.Languages.Language.MenuHint, My.Application.Info.Version.ToString, My.Application.Info.Copyright, License, System.Threading.Thread.CurrentThread.CurrentUICulture, Me)
            ' Both operands of And are evaluated; the serial number is stored and saved only when
            ' it is non-empty and differs from the saved key.
            If License.Sn.Length > 0 And Not Settings.LocalSettings.LicenseKey.Equals(License.Sn) Then
                Settings.LocalSettings.LicenseKey = License.Sn
                Settings.LocalSettings.Save()
            End If
        End If
    End Sub


    Public Sub RunAdminUi()
        Me.RunAdminUi(False)
    End Sub

    Private Sub RunAdminUi(ByVal saveMacroSheetAfterWindowIsLoaded As Boolean)
        Dim openedExcelAdmin As Boolean = False
        ' If an ExcelAdmin is already open, nothing happens and ClickedAdminMode keeps its old
        ' value.
        openedExcelAdmin = Application.OpenForms.OfType(Of ExcelAdmin).Any

        If openedExcelAdmin = False Then
            ClickedAdminMode = True
            _adminUi = New ExcelAdmin(saveMacroSheetAfterWindowIsLoaded)
            _adminUi.scExcelAndLogAndToolstrip.Panel2Collapsed = True 'might be dome already in desinger 
            ShowAnnoyingRegisterScreen()

            ' Shown modeless, so SolidWorks stays usable while the admin window is open.
            AdminUi.Show(_ownerWindow)
        End If
    End Sub

    ''' <summary>
    ''' Closes the current admin window and opens a new one, passing True to the ExcelAdmin
    ''' constructor; the plain RunAdminUi passes False.
    ''' </summary>
    Friend Sub RestartAdminUi()
        _adminUi.Close()
        RunAdminUi(True)
    End Sub


    Public Sub RunUserUi()
        ClickedAdminMode = False
        ' The user window is made once and reused across calls, so its state carries over between
        ' openings; it is shown modally.
        If _userUi Is Nothing Then _userUi = New ExcelUser
        CType(_userUi, ExcelUser).scTableLog.Panel2Collapsed = True
        ShowAnnoyingRegisterScreen()
        _userUi.ShowDialog(_ownerWindow)
    End Sub

    Public Sub RunPartExchangeUi()
        ' Called only to refresh _activeDocumentType for the check below.
        Me.GetActiveModelDoc()
        If _activeDocumentType = swDocumentTypes_e.swDocASSEMBLY Then
            Dim masterPartName As String = SwxCustomProperties.GetMacroSheetProperty("DPSMS_COMPNAME")
            Dim topLevelComponent As Component2 = Me.GetActiveModelDoc().ConfigurationManager.ActiveConfiguration.GetRootComponent3(True)
            ' Compares without case: with DPSMS_COMPNAME "Frame" and root component "frame" the
            ' exchange is refused; And evaluates Name2 even when the property is empty.
            If masterPartName.Length > 0 And String.Compare(masterPartName, topLevelComponent.Name2, True) = 0 Then
                MessageBox.Show(My.Resources.Languages.Language.Error_CantExchangeMasterParts, My.Resources.Languages.Language.Error_CantExchangeMasterParts_Header, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                ' A new exchanger with the current settings is made for each request.
                _epdmPartExchanger = New EpdmPartExchanger(_settings)
                ShowAnnoyingRegisterScreen()
                _epdmPartExchanger.RunExchangeDialog()
            End If
        Else
            MessageBox.Show(My.Resources.Languages.Language.Info_WorksOnlyInAssemblies, My.Resources.Languages.Language.Info_WorksOnlyInAssemblies_Header, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Public Sub RunOptionsUi()
        Dim openedSettingsEditor As Boolean
        openedSettingsEditor = Application.OpenForms.OfType(Of Configuration.SettingsEditor).Any
        ' Only one settings editor may be open; a second request does nothing.
        If Not openedSettingsEditor Then
            Dim settingEditor As New Configuration.SettingsEditor
            ShowAnnoyingRegisterScreen()
            settingEditor.ShowDialog(_ownerWindow)
        End If
    End Sub

    ''' <summary>
    ''' Saves the active document silently as copyPath, then copies its macro sheet. Example:
    ''' copyPath ...\Pump2.SLDASM, DPSMS_TYPE "Pump" and work path W copy W\Pump.msf to W\Pump2.msf
    ''' and set DPSMS_TYPE to "Pump2"; with newMasterSheetName "Custom" the target is W\Custom.msf.
    ''' </summary>
    Friend Sub CopyMasterAssembly(ByVal copyPath As String, Optional ByVal newMasterSheetName As String = "")
        Dim doc As ModelDoc2 = Me.GetActiveModelDoc
        Dim ext As ModelDocExtension = doc.Extension
        Dim errors As swFileSaveError_e
        Dim warnings As swFileSaveWarning_e

        'assign properties to new file
        Dim ret As Boolean = ext.SaveAs(copyPath, swSaveAsVersion_e.swSaveAsCurrentVersion, swSaveAsOptions_e.swSaveAsOptions_Silent, Nothing, errors, warnings)
        ' If the save fails, a warning is logged and no sheet is copied.
        If Not ret Then
            MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Warning_MasterAssemblyCouldntBeCopied, LogLevel.Warn, 0, Nothing)
            Return
        End If

        Dim assemblyType As String = SwxCustomProperties.GetPropertyValueFromModel(doc, "DPSMS_TYPE")
        Dim dpsmsMsPath As String = Settings.GlobalSettings.SolrotiaMsWorkPath
        Dim fileInfoOldSheet As New System.IO.FileInfo(System.IO.Path.Combine(dpsmsMsPath, assemblyType & ".msf"))

        If fileInfoOldSheet.Exists Then

            Dim newName As String = System.IO.Path.GetFileNameWithoutExtension(copyPath)
            If newMasterSheetName.Length > 0 Then newName = newMasterSheetName

            Dim newSheetPath As String = System.IO.Path.Combine(dpsmsMsPath, newName & ".msf")
            ' An existing sheet of the new name is overwritten.
            fileInfoOldSheet.CopyTo(newSheetPath, True)
            SwxCustomProperties.WriteProperty(doc, "DPSMS_TYPE", newName) 'change type to new master part assembly
            doc.Save3(swSaveAsOptions_e.swSaveAsOptions_Silent, errors, warnings)
        Else
            ' Without a matching sheet the saved copy keeps its old DPSMS_TYPE and only an info
            ' entry is logged.
            MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Info_NoMatchingMacroSheetForThisFile, LogLevel.Info, 0, Nothing)
        End If

    End Sub

    Public Sub WriteValuesToMacroSheet(ByVal cellsAndValues As Dictionary(Of String, String))
        ' Forwards the cell-to-value map to the shared ExternalAccess instance unchanged.
        _external.WriteValuesToSheet(cellsAndValues)
    End Sub

    Public Sub RefreshModel()
        _external.RefreshModel()
    End Sub

    ''' <summary>
    ''' Follows the same checks as RunPartExchangeUi, but writes log entries in place of message
    ''' boxes and runs the exchange without its dialog.
    ''' </summary>
    Public Sub ReplaceComponentsExternal()
        Me.GetActiveModelDoc()
        If _activeDocumentType = swDocumentTypes_e.swDocASSEMBLY Then
            Dim masterPartName As String = SwxCustomProperties.GetMacroSheetProperty("DPSMS_COMPNAME")
            Dim topLevelComponent As Component2 = Me.GetActiveModelDoc().ConfigurationManager.ActiveConfiguration.GetRootComponent3(True)
            If masterPartName.Length > 0 And String.Compare(masterPartName, topLevelComponent.Name2, True) = 0 Then
                MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Error_CantExchangeMasterParts, LogLevel.Warn, 0, Nothing)
            Else
                _epdmPartExchanger = New EpdmPartExchanger(_settings)
                ShowAnnoyingRegisterScreen()
                _epdmPartExchanger.RunExchange()
            End If
        Else
            MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Info_WorksOnlyInAssemblies, LogLevel.Warn, 0, Nothing)
        End If
    End Sub



End Class
End Namespace
