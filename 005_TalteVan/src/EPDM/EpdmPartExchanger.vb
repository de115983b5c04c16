' Connects to a PDM vault and drives a part exchange in the active assembly, either through a
' dialog or directly. Each run logs into the vault named in the global settings and stores the
' handle in a shared property that other classes read. It then builds an SwxAssembly, collects its
' dialog data and either shows the dialog or processes the exchanges. Shared helpers search the
' vault for a file by the value of a file variable, fetch the matching version locally and add new
' files to the vault.
Imports System.IO
Imports EPDM.Interop.epdm
Imports TalteVan.Configuration
Imports TalteVan.MacroSheet

Namespace EPDM
Friend NotInheritable Class EpdmPartExchanger
    Private ReadOnly _debugMode As Boolean
    Private ReadOnly _applicationSettings As AppConfig
    Private ReadOnly _exchangeDialog As PartExchangeDialog
    Private _swxAssembly As SwxAssembly
    ''' <summary>
    ''' Shared so that the helpers here and EpdmFilenames reach the vault without an instance; each
    ''' run overwrites it, with Nothing after a failed login.
    ''' </summary>
    Private Shared _epdmVault As EdmVault5

    Public Shared Property EpdmVault As EdmVault5
        Get
            Return _epdmVault
        End Get
        Private Set(value As EdmVault5)
            _epdmVault = value
        End Set
    End Property

    Public ReadOnly Property SwxAssembly As SwxAssembly
        Get
            Return _swxAssembly
        End Get
    End Property

    Friend Sub New(settings As AppConfig)
        _debugMode = settings.LocalSettings.IsDebugMode
        _applicationSettings = settings
        ' The dialog is created once here and reused by every RunExchangeDialog call.
        _exchangeDialog = New PartExchangeDialog(Me)
    End Sub

    Friend Sub RunExchangeDialog()
        ' A failed login is reported and stops the run before any assembly data is read.
        EpdmVault = AutoConnectToEpdm(_applicationSettings.GlobalSettings.EpdmVaultName)
        If EpdmVault Is Nothing Then
            MessageBox.Show(My.Resources.Languages.Language.Error_EpdmLoginFailed, My.Resources.Languages.Language.Error_EpdmLoginFailed_Header, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        _swxAssembly = New SwxAssembly(_debugMode)
        _swxAssembly.GetDialogData()
        _exchangeDialog.ShowDialog()
    End Sub

    Public Sub RunExchange()
        EpdmVault = AutoConnectToEpdm(_applicationSettings.GlobalSettings.EpdmVaultName)
        ' Unlike RunExchangeDialog, a failed login ends the run without a message.
        If EpdmVault Is Nothing Then
            Exit Sub
        End If
        _swxAssembly = New SwxAssembly(_debugMode)
        _swxAssembly.GetDialogData()
        _swxAssembly.ProcessExchanges()
    End Sub

    ''' <summary>
    ''' A new vault object is made on each call and logged in automatically with the given vault
    ''' name; any exception, including a failed login, yields Nothing.
    ''' </summary>
    Private Shared Function AutoConnectToEpdm(vaultName As String) As EdmVault5
        Dim vault As EdmVault5 = Nothing
        Try
            If vault Is Nothing Then
                vault = New EdmVault5
            End If
            If Not vault.IsLoggedIn Then
                vault.LoginAuto(vaultName, 0)
            End If
        Catch ex As Exception
            vault = Nothing
        End Try
        Return vault
    End Function

    Public Class SearchResult
        Public Sub New(sr As IEdmSearchResult5)
            File = sr.Path
            FileId = sr.ID
            FolderId = sr.ParentFolderID
            ' VersionCount is read only when the hit also enumerates versions; otherwise Version
            ' stays 0. LatestVersion keeps this count while SearchInVault may later move Version
            ' to an older matching version.
            Version = TryCast(sr, IEdmEnumeratorVersion5)?.VersionCount
            LatestVersion = Version
        End Sub

        Public Property File As String
        Public Property Version As Integer = 0
        Public Property LatestVersion As Integer = 0
        Public Property FileId As Integer
        Public Property FolderId As Integer
    End Class

    ''' <summary>
    ''' Returns the first hit whose variable equals searchItem exactly, after copying the chosen
    ''' version locally, or Nothing when no hit qualifies.
    ''' </summary>
    Friend Shared Function SearchInVault(searchItem As String, searchVariable As String, onlyInLastVersion As Boolean) As SearchResult
        Dim sSearch = CType(EpdmVault.CreateSearch(), IEdmSearch6)

        ' With onlyInLastVersion False the search also matches older versions, which is why each
        ' hit is checked again below.
        sSearch.SetToken(EdmSearchToken.Edmstk_AllVersions, Not onlyInLastVersion)
        sSearch.FindFiles = True
        sSearch.FindFolders = False
        sSearch.AddVariable(searchVariable, searchItem)
        Dim sr As IEdmSearchResult5 = sSearch.GetFirstResult

        While Not sr Is Nothing
            Dim file = CType(sr, IEdmFile5)
            Dim result As New SearchResult(sr)

            ' Each search hit is checked again against the exact value in its latest version, or,
            ' when all versions are searched, in any of its versions.
            If CheckFileVariable(file, result.FolderId, result.Version, searchVariable, searchItem) OrElse (Not onlyInLastVersion AndAlso FindVersion(file, searchVariable, searchItem) > -1) Then
                Try
                    Dim versionNo = file.GetLocalVersionNo(sr.ParentFolderID)
                    ' A local copy is only fetched when the file has a local version number or is
                    ' not locked on this computer.
                    If versionNo <> -1 OrElse file.LockedOnComputer <> My.Computer.Name Then
                        If onlyInLastVersion Then
                            ' Neueste Version lokal holen
                            If result.Version <> versionNo Then
                                file.GetFileCopy(0, 0, sr.ParentFolderID, 0, "")
                            End If
                        Else
                            ' Neueste Version mit passendem Variablenwert heraussuchen und lokal holen
                            Dim version = FindVersion(CType(sr, IEdmFile5), searchVariable, searchItem)
                            ' Example: the latest version is 5 but the value only matches in
                            ' version 3, so Version becomes 3 and version 3 is fetched unless it
                            ' is already the local one.
                            If version > -1 Then
                                result.Version = version
                                If result.Version <> versionNo Then
                                    file.GetFileCopy(0, version, sr.ParentFolderID, 0, "")
                                End If
                            End If
                        End If
                    End If
                    ' The first qualifying hit is returned; an exception while fetching drops this
                    ' hit and the loop moves on to the next one.
                    Return result
                Catch ex As Exception
                End Try

            End If
            sr = sSearch.GetNextResult

        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Walks versions from the newest down to 1 and returns the first whose variable, read for the
    ''' "@" configuration in the file's first folder, equals the given value exactly and
    ''' case-sensitively; -1 when none does. Example: current version 5 with matches in 3 and 2
    ''' returns 3.
    ''' </summary>
    Private Shared Function FindVersion(file As IEdmFile5, variableName As String, variableValue As String) As Integer
        Dim enumVar As IEdmEnumeratorVariable7 = file.GetEnumeratorVariable("")
        Dim folderId = file.GetNextFolder(file.GetFirstFolderPosition).ID
        Dim values As Object() = Nothing
        Dim getVarData As New EdmGetVarData
        Dim configs As String() = Nothing

        For version = file.CurrentVersion To 1 Step -1
            file.GetFirstFolderPosition()
            enumVar.GetVersionVars(version, folderId, values, configs, getVarData)

            For Each VariableData In values
                Dim varData As IEdmVariableValue6 = CType(VariableData, IEdmVariableValue6)
                If varData.VariableName.Equals(variableName) Then
                    If varData.GetValue("@").ToString().Equals(variableValue) Then
                        Return version
                    End If
                End If
            Next VariableData
        Next

        Return -1


    End Function

    ''' <summary>
    ''' Same comparison as FindVersion, but only for the given version and folder, without walking
    ''' older versions.
    ''' </summary>
    Private Shared Function CheckFileVariable(file As IEdmFile5, folderId As Integer, version As Integer, variableName As String, variableValue As String) As Boolean

        Dim enumVar As IEdmEnumeratorVariable7 = file.GetEnumeratorVariable("")
        Dim values As Object() = Nothing
        Dim getVarData As New EdmGetVarData
        Dim configs As String() = Nothing

        enumVar.GetVersionVars(version, folderId, values, configs, getVarData)

        For Each VariableData In values
            Dim varData As IEdmVariableValue6 = CType(VariableData, IEdmVariableValue6)
            If varData.VariableName.Equals(variableName) Then
                If varData.GetValue("@").ToString().Equals(variableValue) Then
                    Return True
                End If
            End If
        Next VariableData

        Return False
    End Function

    Friend Shared Sub PutDocumentToVault(filePath As String)
        Dim folder = EpdmVault.GetFolderFromPath(System.IO.Path.GetDirectoryName(filePath))
        ' The file's directory must already be a vault folder, since the folder returned for it is
        ' used directly.
        folder.AddFile(0, filePath, "", 0)
    End Sub

End Class
End Namespace
