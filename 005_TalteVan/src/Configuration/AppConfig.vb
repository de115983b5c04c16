' Loads and saves the add-in's settings as key/value pairs from the appSettings section of two XML
' config files. AppConfig builds one GlobalSettings and one LocalSettings when it is constructed,
' and each reads its file once into an in-memory dictionary through SettingsFile. Property getters
' return the stored text or a default. Setters change only that dictionary, and nothing reaches
' disk until Save is called on the same settings object. Save rewrites just the appSettings
' element, so any other sections of the file are kept.
Imports System.IO
Imports System.Xml.Linq
Imports TalteVan.MacroSheet

Namespace Configuration
''' <summary>
''' The add-in's settings: the global ones (work path, PDM, property names) in the config file
''' beside the add-in assembly (MacroSheetConstants.ConfigFileNameMacroSheet), the local ones
''' (language, licence key, debug mode) in the user's application data folder
''' (MacroSheetConstants.ConfigFileNameAddin). Both are appSettings of a .config file.
''' </summary>
Public Class AppConfig
    Private ReadOnly _globalSettings As GlobalSettings
    Private ReadOnly _localSettings As LocalSettings

    Public Sub New()
        ' The path is built from the running application's folder. The file need not exist; in
        ' that case every getter returns its default until Save creates the file.
        _globalSettings = New GlobalSettings(Path.Combine(My.Application.Info.DirectoryPath, MacroSheetConstants.ConfigFileNameMacroSheet))
        ' The TalteVan subfolder may not exist yet. SettingsFile.Save creates it before the first
        ' write.
        _localSettings = New LocalSettings(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TalteVan", MacroSheetConstants.ConfigFileNameAddin))
    End Sub

    Public ReadOnly Property GlobalSettings As GlobalSettings
        Get
            Return _globalSettings
        End Get
    End Property

    Public ReadOnly Property LocalSettings As LocalSettings
        Get
            Return _localSettings
        End Get
    End Property

    ''' <summary>
    ''' Makes a file that several users share writable (clears its read-only flag).
    ''' </summary>
    Public Shared Sub SetFileAccess(filePath As String)
        If File.Exists(filePath) Then
            ' Only the read-only bit is cleared, because And Not keeps every other attribute as it
            ' was. A missing file is skipped without an error.
            File.SetAttributes(filePath, File.GetAttributes(filePath) And Not FileAttributes.ReadOnly)
        End If
    End Sub
End Class

''' <summary>
''' The appSettings of one .config file; a key that is missing gives its default.
''' </summary>
Public MustInherit Class SettingsFile
    Private ReadOnly _filePath As String
    ''' <summary>
    ''' Keys compare case-insensitively, so "isdebugmode" in the file and NameOf(IsDebugMode) hit
    ''' the same entry. If a key repeats in the file, the last occurrence wins because the indexer
    ''' overwrites.
    ''' </summary>
    Private ReadOnly _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Protected Sub New(filePath As String)
        _filePath = filePath
        If File.Exists(filePath) Then
            ' When the file has no appSettings element under its root, the dictionary stays empty
            ' and every property gives its default.
            Dim settings = XDocument.Load(filePath).Root.Element("appSettings")
            If settings IsNot Nothing Then
                For Each item In settings.Elements("add")
                    ' An add element without a value attribute stores Nothing. GetValue then
                    ' returns Nothing for that key, not the default.
                    _values(CStr(item.Attribute("key"))) = CStr(item.Attribute("value"))
                Next
            End If
        End If
    End Sub

    Public ReadOnly Property FilePath As String
        Get
            Return _filePath
        End Get
    End Property

    Protected Function GetValue(key As String, defaultValue As String) As String
        Dim value As String = Nothing
        ' A key that is present wins over the default even when its value is empty; only an absent
        ' key yields defaultValue. For example, FileNameProp stored as "" returns "", and
        ' UiidPropName stored as "" returns "" rather than "UIID".
        Return If(_values.TryGetValue(key, value), value, defaultValue)
    End Function

    Protected Sub SetValue(key As String, value As String)
        ' This changes memory only; the file changes when Save runs.
        _values(key) = value
    End Sub

    ''' <summary>
    ''' Writes the values into the file's appSettings; the file's other sections (such as nlog) stay.
    ''' </summary>
    Public Sub Save()
        ' A missing file starts as a new document with a bare configuration root, which the next
        ' lines extend with appSettings.
        Dim doc = If(File.Exists(_filePath), XDocument.Load(_filePath), New XDocument(New XElement("configuration")))
        Dim settings = doc.Root.Element("appSettings")
        If settings Is Nothing Then
            settings = New XElement("appSettings")
            doc.Root.Add(settings)
        End If
        ' RemoveAll drops every existing add entry before the dictionary is written back. Keys
        ' that were read from the file but that no property uses are therefore written out again,
        ' not lost.
        settings.RemoveAll()
        For Each kvp In _values
            settings.Add(New XElement("add", New XAttribute("key", kvp.Key), New XAttribute("value", kvp.Value)))
        Next
        ' This creates the folder when it is missing, for example on the first save of the local
        ' settings, and does nothing if the folder already exists.
        Directory.CreateDirectory(Path.GetDirectoryName(_filePath))
        doc.Save(_filePath)
    End Sub
End Class

Public Class GlobalSettings
    Inherits SettingsFile

    Public Sub New(filePath As String)
        MyBase.New(filePath)
    End Sub

    ''' <summary>Folder of the macro sheets (default: the user's documents + "MacroSheets").</summary>
    Public Property SolrotiaMsWorkPath As String
        Get
            ' The default is computed on each read from the current user's Documents folder and
            ' MacroSheetsDirectoryName. It is stored only once the setter runs and Save is called.
            Return GetValue(NameOf(SolrotiaMsWorkPath), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), MacroSheetConstants.MacroSheetsDirectoryName))
        End Get
        Set(value As String)
            SetValue(NameOf(SolrotiaMsWorkPath), value)
        End Set
    End Property

    Public Property ExcelExtension As String
        Get
            Return GetValue(NameOf(ExcelExtension), ".msf")
        End Get
        Set(value As String)
            SetValue(NameOf(ExcelExtension), value)
        End Set
    End Property

    ''' <summary>The master template in the add-in's Templates folder.</summary>
    Public Property MasterSheetFileName As String
        Get
            Return GetValue(NameOf(MasterSheetFileName), "MasterSheet.msf")
        End Get
        Set(value As String)
            SetValue(NameOf(MasterSheetFileName), value)
        End Set
    End Property

    Public Property FileNameProp As String
        Get
            Return GetValue(NameOf(FileNameProp), "")
        End Get
        Set(value As String)
            SetValue(NameOf(FileNameProp), value)
        End Set
    End Property

    Public Property FilePathProp As String
        Get
            Return GetValue(NameOf(FilePathProp), "")
        End Get
        Set(value As String)
            SetValue(NameOf(FilePathProp), value)
        End Set
    End Property

    Public Property EpdmVaultName As String
        Get
            Return GetValue(NameOf(EpdmVaultName), "")
        End Get
        Set(value As String)
            SetValue(NameOf(EpdmVaultName), value)
        End Set
    End Property

    Public Property EpdmSerialGenerator As String
        Get
            Return GetValue(NameOf(EpdmSerialGenerator), "")
        End Get
        Set(value As String)
            SetValue(NameOf(EpdmSerialGenerator), value)
        End Set
    End Property

    ''' <summary>Custom property of a model that holds its unique id.</summary>
    Public Property UiidPropName As String
        Get
            Return GetValue(NameOf(UiidPropName), "UIID")
        End Get
        Set(value As String)
            SetValue(NameOf(UiidPropName), value)
        End Set
    End Property

    ''' <summary>PDM variable that holds the unique id.</summary>
    Public Property UiidEpdmName As String
        Get
            Return GetValue(NameOf(UiidEpdmName), "UIID")
        End Get
        Set(value As String)
            SetValue(NameOf(UiidEpdmName), value)
        End Set
    End Property

    Public Property OnlyInLastVersion As Boolean
        Get
            ' The setter writes value.ToString(), that is "True" or "False", which CBool reads
            ' back. Stored text that CBool cannot convert throws InvalidCastException here.
            Return CBool(GetValue(NameOf(OnlyInLastVersion), "True"))
        End Get
        Set(value As Boolean)
            SetValue(NameOf(OnlyInLastVersion), value.ToString())
        End Set
    End Property

    Public Property UseFingerprint As Boolean
        Get
            Return CBool(GetValue(NameOf(UseFingerprint), "False"))
        End Get
        Set(value As Boolean)
            SetValue(NameOf(UseFingerprint), value.ToString())
        End Set
    End Property

    Public Property DrawingSaveMode As Forms.DialogEnums.DrawingSaveModeEnum
        Get
            ' The setter stores the member name, so the value round-trips through Enum.Parse. This
            ' overload is case-sensitive and throws ArgumentException for any other text. The
            ' default "ModelName" parses to DrawingSaveModeEnum.ModelName.
            Return CType([Enum].Parse(GetType(Forms.DialogEnums.DrawingSaveModeEnum), GetValue(NameOf(DrawingSaveMode), "ModelName")), Forms.DialogEnums.DrawingSaveModeEnum)
        End Get
        Set(value As Forms.DialogEnums.DrawingSaveModeEnum)
            SetValue(NameOf(DrawingSaveMode), value.ToString())
        End Set
    End Property

    ''' <summary>Folders (separated by ";") whose components the part exchange leaves alone, e.g. toolbox parts.</summary>
    Public Property IgnorePaths As String
        Get
            Return GetValue(NameOf(IgnorePaths), "")
        End Get
        Set(value As String)
            SetValue(NameOf(IgnorePaths), value)
        End Set
    End Property
End Class

Public Class LocalSettings
    Inherits SettingsFile

    Public Enum LicenseModeEnum
        Eval = 0
        Full = 1
    End Enum

    Public Sub New(filePath As String)
        MyBase.New(filePath)
    End Sub

    Public ReadOnly Property ApplicationIdFull As String
        Get
            ' This fixed identifier is not read from the file. It is one of the three inputs of
            ' the License check in LicenseMode.
            Return "SOLROTIA.TalteVan.MacroSheet"
        End Get
    End Property

    Public Property LicenseKey As String
        Get
            Return GetValue(NameOf(LicenseKey), "")
        End Get
        Set(value As String)
            SetValue(NameOf(LicenseKey), value)
        End Set
    End Property

    ''' <summary>
    ''' Full only when the stored licence key is valid for this computer; nothing else sets it.
    ''' </summary>
    Public ReadOnly Property LicenseMode As LicenseModeEnum
        Get
            ' The check runs on every read. A new License is built from ApplicationIdFull, the
            ' result of License.GetKey1ForComputer(True) and the in-memory LicenseKey. A key that
            ' was set but not yet saved already counts here.
            If New License(ApplicationIdFull, License.GetKey1ForComputer(True), LicenseKey).IsValid Then
                Return LicenseModeEnum.Full
            End If
            Return LicenseModeEnum.Eval
        End Get
    End Property

    Public Property Language As String
        Get
            ' Without a Language key, the culture name "de-DE" is returned.
            Return GetValue(NameOf(Language), "de-DE")
        End Get
        Set(value As String)
            SetValue(NameOf(Language), value)
        End Set
    End Property

    Public Property IsDebugMode As Boolean
        Get
            Return CBool(GetValue(NameOf(IsDebugMode), "False"))
        End Get
        Set(value As Boolean)
            SetValue(NameOf(IsDebugMode), value.ToString())
        End Set
    End Property
End Class
End Namespace
