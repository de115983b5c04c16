' Holds Model Maker's user options and persists nearly all of them as text in one registry section
' through Visual Basic's SaveSetting and GetSetting. Each getter supplies its own default, and
' implicit conversion turns the stored string back into a Boolean, Integer, Double or enum. A few
' values live only in memory: Shared auto-properties, per-instance column overrides that fall back
' to the Excel template when unset, and a cached icon flag. Column and row positions come from an
' XLTemplateBook opened from ExcelTemplateLocation. That book is cached in Shared fields and
' reopened when the path changes or the book reports IsModified. The XML constructor and
' ExportAsXML move a subset of options between an XElement and this store; because the constructor
' calls the setters, loading a definition overwrites the stored values seen by every instance.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq

''' <summary>
''' Option values are strings in the registry, and each getter hands that string to an implicit
''' conversion. A stored value that cannot be converted, such as "yes" for a Boolean, throws
''' InvalidCastException when read rather than falling back to the default. Boolean defaults appear
''' as "false", "FALSE" or "False", and they all convert the same way. Setters pass through
''' writeOneLineToRegistry's String parameter, so a Boolean is stored as "True" or "False".
''' </summary>
Public Class ModelMakerOptions

    ''' <summary>
    ''' Raised only by the RecoveryBackupEnabled setter, after the new value has been written. It
    ''' carries no arguments, so handlers read RecoveryBackupEnabled to learn the value. It fires
    ''' even when the value written equals the old one.
    ''' </summary>
    Public Shared Event RecoveryBackupEnabledChanged()

#Region "Properties stored outside the options cache"
    ''' <summary>
    ''' A plain in-memory value: it starts at 0 each run, is never written to the registry and is
    ''' untouched by ResetToDefault.
    ''' </summary>
    Public Shared Property FirstScenarioInputColumn As Integer
#End Region

   

#Region "Properties stored directly in regsistry - normally set by power user"

    'in 4.3. Use serial number format for date values on actuals
    Public Shared Property ActualsInputsInReportFormat As Boolean
        Get
            Return getSharedSetting("ActualsInputsInReportFormat", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ActualsInputsInReportFormat", value)
        End Set
    End Property
    Public Shared Property ContentsOffset As Integer
        Get
            Return getSharedSetting("ContentsOffset", "0")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("ContentsOffset", value)
        End Set
    End Property

    'in 4.2. Add blank row between periods
    Public Shared Property BlankRowAfterFilledRow As Boolean
        Get
            Return getSharedSetting("BlankRowAfterFilledRow", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("BlankRowAfterFilledRow", value)
        End Set
    End Property

    'in 3.2, add compare to actuals
    Public Property ApplyFASTImportFormatToReports As Boolean
        Get
            Return getSharedSetting("ApplyFASTImportFormatToReports", "FALSE")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ApplyFASTImportFormatToReports", value)
        End Set
    End Property

    ''' <summary>
    ''' API Key associated with ChatGPT. Stored locally only for security reasons.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property OpenAIKey As String
        Get
            ' A non-empty stored key always wins. Only when the stored value is empty or absent is
            ' the OPENAI_API_KEY environment variable read. That result is not written back, so
            ' changing the variable takes effect on the next read, while a stored key hides it
            ' until the key is cleared.
            Dim key As String = getSharedSetting("OpenAIKey", "")
            If String.IsNullOrEmpty(key) Then
                key = Environment.GetEnvironmentVariable("OPENAI_API_KEY")
                ' GetEnvironmentVariable gives Nothing for an unset variable; coalescing makes the
                ' getter return a String in every case, which is empty when no key exists
                ' anywhere.
                key = If(key, "")
            End If
            Return key
        End Get
        Set(value As String)
            ' Storing an empty string brings back the environment-variable fallback, because the
            ' getter treats empty the same as missing.
            writeOneLineToRegistry("OpenAIKey", value)
        End Set
    End Property

    ''' <summary>
    ''' API Key for Claude. Env var selection occurs at point of use so this
    ''' does not cache the env-var fallback (which would defeat future var changes).
    ''' </summary>
    Public Shared Property ClaudeKey As String
        Get
            ' Same precedence as OpenAIKey: the registry value first, then ANTHROPIC_API_KEY, then
            ' an empty string.
            Dim key As String = getSharedSetting("ClaudeKey", "")
            If String.IsNullOrEmpty(key) Then
                key = Environment.GetEnvironmentVariable("ANTHROPIC_API_KEY")
                key = If(key, "")
            End If
            Return key
        End Get
        Set(value As String)
            writeOneLineToRegistry("ClaudeKey", value)
        End Set
    End Property

    Public Shared Property ClaudeModel As String
        Get
            Return getSharedSetting("ClaudeModel", "claude-opus-4-8")
        End Get
        Set(value As String)
            writeOneLineToRegistry("ClaudeModel", value)
        End Set
    End Property

    Public Shared Property ClaudeMaxTokens As Integer
        Get
            Dim mt As Integer
            ' TryParse guards against an empty or hand-edited value, unlike the plain Integer
            ' options elsewhere in this class, which throw. For example, a stored "abc" or ""
            ' reads as 8192. A negative number still parses and is returned as it is.
            If Integer.TryParse(getSharedSetting("ClaudeMaxTokens", "8192"), mt) Then
                Return mt
            Else
                Return 8192
            End If
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("ClaudeMaxTokens", value)
        End Set
    End Property
    ''' <summary>
    ''' Which LLM provider Amy uses for the chat section. Lets the user
    ''' compare Claude vs ChatGPT directly — addresses the "is the LLM
    ''' choice the variable?" question without coupling it to the rest
    ''' of the bot's machinery.
    ''' </summary>
    Public Shared Property LLMUsedForAmy As LLMToUse
        Get
            ' The enum is stored as its numeric code. The text goes through CInt and then converts
            ' to LLMToUse, so non-numeric text throws. A number with no matching member is still
            ' returned as that number.
            Return CInt(getSharedSetting("LLMUsedForAmy", "1"))
        End Get
        Set(value As LLMToUse)
            ' Writes the numeric code rather than the member name. Renaming enum members therefore
            ' keeps stored choices, while renumbering them changes what existing users get.
            writeOneLineToRegistry("LLMUsedForAmy", CInt(value))
        End Set
    End Property

    ''' <summary>
    ''' Do we want to try to open Excel files that are ingested and present them to the LLM?
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property OpenExcelFilesWhenReviewingIngested As Boolean
        Get
            Return getSharedSetting("OpenExcelFilesWhenReviewingIngested", "FALSE")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("OpenExcelFilesWhenReviewingIngested", value)
        End Set
    End Property

    Public Shared Property UseNamedRangesIfExist As Boolean
        Get
            Return getSharedSetting("UseNamedRangesIfExist", "FALSE")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("UseNamedRangesIfExist", value)
        End Set
    End Property

    ''' <summary>
    ''' Do reports default to including all timelines?
    ''' </summary>
    ''' <returns></returns>

    Public Property AllReportTimelines As Boolean
        Get
            Return getSharedSetting("AllReportTimelines", "FALSE")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AllReportTimelines", value)
        End Set
    End Property
    ''' <summary>
    ''' Besides its own use, this is the ceiling applied to BlankRowsBeforeSubSection on every read.
    ''' </summary>
    Public Property BlankRowsBeforeSection As Integer
        Get
            Return getSharedSetting("BlankRowsBeforeSection", "0")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("BlankRowsBeforeSection", value)
        End Set
    End Property
    Public Property BlankRowsBeforeSubSection As Integer
        Get
            ' On read, the subsection spacing never exceeds the section spacing, whatever is
            ' stored. Example: stored 3 with BlankRowsBeforeSection 1 gives Min(3, 1) = 1; stored
            ' 0 with section 2 gives 0. The stored number itself is not changed, so raising
            ' BlankRowsBeforeSection later lets the larger stored value through.
            Return Math.Min(CInt(getSharedSetting("BlankRowsBeforeSubSection", "0")), BlankRowsBeforeSection)
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("BlankRowsBeforeSubSection", value)
        End Set
    End Property

    Public Property ForecastSuffix As String
        Get
            Return getSharedSetting("ForecastSuffix", "forecast")
        End Get
        Set(value As String)
            writeOneLineToRegistry("ForecastSuffix", value)
        End Set
    End Property

    Public Property ActualsSuffix As String
        Get
            Return getSharedSetting("ActualsSuffix", "actual")
        End Get
        Set(value As String)
            writeOneLineToRegistry("ActualsSuffix", value)
        End Set
    End Property

    ''' <summary>
    ''' On first access, create a unique ID for this computer. Then consistently give back that UID.
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property UniqueID As String
        Get
            ' The literal "none" is the not-yet-created marker. The first read finds it, makes a
            ' 36-character hyphenated GUID string, stores it and returns it; later reads return
            ' that stored string. ResetToDefault removes the key, so the next read creates a fresh
            ' ID.
            Dim uid As String = getSharedSetting("UniqueID", "none")
            If uid = "none" Then
                uid = Guid.NewGuid.ToString
                writeOneLineToRegistry("UniqueID", uid)
            End If
            Return uid
        End Get
    End Property


    ''' <summary>
    ''' The egg name itself is used as the registry key. Egg names therefore share the key space of
    ''' the options in this class and are cleared by ResetToDefault.
    ''' </summary>
    Public Shared Sub MarkEggAsShown(eggFound As String)
        writeOneLineToRegistry(eggFound, "TRUE")
    End Sub
    ''' <summary>
    ''' Any non-empty stored value counts as shown, not only the "TRUE" written by MarkEggAsShown;
    ''' an absent key yields "" and so False.
    ''' </summary>
    Public Shared Function EggAlreadyShown(whichEgg As String) As Boolean
        Return Not String.IsNullOrEmpty(getSharedSetting(whichEgg, ""))
    End Function


    ''' <summary>
    ''' When nothing is stored, the default chains through LibraryLocation and
    ''' DefaultLibraryLocation, so the result is the component library folder. The default argument
    ''' is evaluated before the lookup, so that folder probing runs on every read even when a
    ''' location is stored.
    ''' </summary>
    Public Shared Property LastModelSaveLocation As String
        Get
            Return getSharedSetting("LastModelSaveLocation", LibraryLocation)
        End Get
        Set(value As String)
            writeOneLineToRegistry("LastModelSaveLocation", value)
        End Set
    End Property

    ''' <summary>
    ''' Same default chain as LastModelSaveLocation. The LibraryLocation setter overwrites this key
    ''' each time the library moves.
    ''' </summary>
    Public Shared Property LastComponentSaveLocation As String
        Get
            Return getSharedSetting("LastComponentSaveLocation", LibraryLocation)
        End Get
        Set(value As String)
            writeOneLineToRegistry("LastComponentSaveLocation", value)
        End Set
    End Property

    ''' <summary>
    ''' Compute the default location for component libraries:
    '''   1. My Documents / "OBX components"
    '''   2. The user's home directory / "OBX components"
    ''' Until the user has an "OBX components" folder there, the library shipped beside the program
    ''' (its flag, index and discount templates) is used.
    ''' Raises CalmetoReportException only when neither location is usable.
    ''' </summary>
    Public Shared Function DefaultLibraryLocation() As String
        ' The "OBX components" folder itself is never created.
        ' If My Documents is empty or missing, an issue is sent through Telemetry before the user
        ' profile is tried.
        Dim shipped As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(ModelMakerOptions).Assembly.CodeBase).LocalPath), "OBX components")
        ' CodeBase is turned into a local path so the shipped folder is the one beside where the
        ' assembly was loaded from. Trace when My Documents exists: if its "OBX components"
        ' subfolder is absent and the shipped folder exists, the shipped folder is returned. If
        ' the subfolder exists, it is returned. If both are absent, the My Documents path is still
        ' returned even though that folder does not exist.
        Dim myDocs As String = FileIO.SpecialDirectories.MyDocuments
        If Not String.IsNullOrEmpty(myDocs) AndAlso Directory.Exists(myDocs) Then
            If Not Directory.Exists(Path.Combine(myDocs, "OBX components")) AndAlso Directory.Exists(shipped) Then Return shipped
            Return Path.Combine(myDocs, "OBX components")
        End If

        Telemetry.SubmitIssue("could not find the my documents folder. falling back to user home ", Nothing)
        ' The user-profile branch never considers the shipped folder. It returns the "OBX
        ' components" path under the profile whether or not that folder exists; only a missing or
        ' empty profile path reaches the exception.
        Dim userHome As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        If Not String.IsNullOrEmpty(userHome) AndAlso Directory.Exists(userHome) Then
            Return Path.Combine(userHome, "OBX components")
        End If

        Throw New CalmetoReportException("Can't find the default location for the components library")
    End Function

    ''' <summary>
    ''' Used by defaultExcelTemplateLocation both for the copy in the library folder and for the
    ''' copy in the Templates subfolder beside the assembly.
    ''' </summary>
    Public Const DefaultExcelTemplateName As String = "Gridlines template.xlsx"

    ''' <summary>
    ''' Reading this evaluates the whole default chain before the stored value is looked up: the
    ''' file check, then LibraryLocation, then DefaultLibraryLocation. It can therefore throw
    ''' CalmetoReportException even when a template path is stored. GetTemplateIfOK reads it on
    ''' every TemplateBook access.
    ''' </summary>
    Public Shared Property ExcelTemplateLocation As String
        Get
            ' The default is the template file inside the library folder, so changing
            ' LibraryLocation also moves the default template unless a template location is
            ' stored. Without one there, the template shipped beside this assembly is used.
            Return getSharedSetting("ExcelTemplateLocation", defaultExcelTemplateLocation())
        End Get
        Set(value As String)
            writeOneLineToRegistry("ExcelTemplateLocation", value)
        End Set
    End Property

    Private Shared Function defaultExcelTemplateLocation() As String
        ' A template file in the library folder takes precedence over the one shipped with the
        ' program.
        Dim inLibrary As String = Path.Combine(LibraryLocation, DefaultExcelTemplateName)
        ' The shipped path below is returned without checking that the file exists;
        ' GetTemplateIfOK(String) reports a missing file through MostRecentTemplateIssue.
        If File.Exists(inLibrary) Then Return inLibrary
        ' CodeBase is where the assembly was loaded from, even when it runs from a shadow copy.
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(ModelMakerOptions).Assembly.CodeBase).LocalPath), "Templates", DefaultExcelTemplateName)
    End Function
    ''' <summary>
    ''' Stored as a bare file name, not a path.
    ''' </summary>
    Public Shared Property DefaultTemplateName As String
        Get
            'by default use the basic fcf model
            Return getSharedSetting("DefaultTemplateName", "basic project finance model.obz")
        End Get
        Set(value As String)
            writeOneLineToRegistry("DefaultTemplateName", value)
        End Set
    End Property

    ''' <summary>
    '''  - True: Model Maker will write the opening balances for all periods on one line
    '''  - False: It will write the opening balance on this period alone
    ''' </summary>
    ''' <returns></returns>
    Public Property OpeningBalancesTogether As Boolean
        Get
            Return getSharedSetting("OpeningBalancesTogether", "TRUE")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("OpeningBalancesTogether", value)
        End Set
    End Property

    ''' <summary>
    ''' All options share the one section ModelMaker\Options under the current user's registry key
    ''' that SaveSetting uses. The option name becomes the value name, so any two callers passing
    ''' the same name share one stored value.
    ''' </summary>
    Private Shared Sub writeOneLineToRegistry(optionName As String, optionValue As String)
        SaveSetting("ModelMaker", "Options", optionName, optionValue)
    End Sub

    ''' <summary>
    ''' Returns defaultValue when the value is absent. Every default lives only in its getter and is
    ''' never written to the registry by this function.
    ''' </summary>
    Private Shared Function getSharedSetting(settingName As String, defaultValue As String) As String
        Return GetSetting("ModelMaker", "Options", settingName, defaultValue)
    End Function

    ''' <summary>
    ''' Deletes the whole Options section at once. That covers every persisted option, including
    ''' UniqueID, shown-egg flags, stored API keys, Version and the colour channels. In-memory state
    ''' is left as it was: the column overrides, FlagAllChanges, StripTrailingScenarioInLabels, the
    ''' ShowEquationNodeIcons cache and the cached template.
    ''' </summary>
    Public Sub ResetToDefault()
        DeleteSetting("ModelMaker", "Options")
    End Sub


#End Region

#Region "Properties stored in the FAST template"

    ''' <summary>
    ''' Despite the region name, this is read from and written to the registry like the others.
    ''' </summary>
    Public Shared Property AllInputsNA As Boolean
        Get
            Return getSharedSetting("AllInputsNA", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AllInputsNA", value)
        End Set
    End Property

    ''' <summary>
    ''' The file name of a VBA file that will be included in the model if found
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>

    Public Property VBAMacroFile As String
        Get
            Return getSharedSetting("VBAMacroFile", "")
        End Get
        Set(value As String)
            writeOneLineToRegistry("VBAMacroFile", value)
        End Set
    End Property

    Private _templateBook As XLTemplateBook
    Private _templateBookName As String

    ''' <summary>
    ''' Returns a new empty list when no template book is held, so callers can iterate without a
    ''' null check. Anything they add to that list is discarded.
    ''' </summary>
    Public ReadOnly Property ExpectedHeaderNames As List(Of String)
        Get
            If _templateBook Is Nothing Then
                Return New List(Of String)
            Else
                Return _templateBook.HeadingNames
            End If
        End Get
    End Property

    ''' <summary>
    ''' How many seconds between recovery backups? 0 means no backup required.
    ''' </summary>
    Public Shared Property RecoveryBackupInterval As Integer
        Get
            Return getSharedSetting("RecoveryBackupInterval", "0")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("RecoveryBackupInterval", value)
        End Set
    End Property

    ''' <summary>
    ''' If a model has three input scenarios, should we include a "review" column listing which are changed?
    ''' </summary>
    ''' <returns></returns>
    Public Property ReviewColumn As Boolean
        Get
            Return getSharedSetting("ReviewColumn", "False")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ReviewColumn", value)
        End Set
    End Property

#Region "Properties stored in the registry but set primarily in FAST excel template"
    Public Property SpacingRowsSmall As Boolean
        Get
            Return getSharedSetting("SpacingRowsSmall", "False")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("SpacingRowsSmall", value)
        End Set
    End Property
    Public Property BalancesStartPeriod0 As Boolean
        Get
            Return getSharedSetting("BalancesStartPeriod0", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("BalancesStartPeriod0", value)
        End Set
    End Property
    Public Property SpacingRowsSize As Integer
        Get
            Return getSharedSetting("SpacingRowsSize", "4")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("SpacingRowsSize", value)
        End Set
    End Property
    Public Property EnforceOneFormulaPerBlock As Boolean
        Get
            Return getSharedSetting("EnforceOneFormulaPerBlock", "False")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("EnforceOneFormulaPerBlock", value)
        End Set
    End Property

    Public Property FASTRowAnchorAllLinks As Boolean
        Get
            Return getSharedSetting("FASTRowAnchorAllLinks", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FASTRowAnchorAllLinks", value)
        End Set
    End Property

    Public Property FASTPyramidStructure As Boolean
        Get
            Return getSharedSetting("FASTPyramidStructure", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FASTPyramidStructure", value)
        End Set
    End Property

    Public Property AddVBA As Boolean
        Get
            Return getSharedSetting("AddVBA", "False")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AddVBA", value)
        End Set
    End Property

    Public Property HideGridlines As Boolean
        Get
            Return getSharedSetting("HideGridlines", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("HideGridlines", value)
        End Set
    End Property
    Public Property InsertNameOfFormulaForAllRows As Boolean
        Get
            Return getSharedSetting("InsertNameOfFormulaForAllRows", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("InsertNameOfFormulaForAllRows", value)
        End Set
    End Property
    ''' <summary>
    ''' Integer.MinValue means there is no override. Any other value pins the constants column for
    ''' this instance only and is not persisted; assigning Integer.MinValue again restores the
    ''' template-derived column. _firstTimeOverride, _inputNameColumn, _unitsColumnOverride and
    ''' _rowTotalOverride follow the same pattern.
    ''' </summary>
    Private _constColOverride As Integer = Integer.MinValue
    Public Property ConstantsColumn As Integer
        Get
            ' Without an override, the template's column letter is converted by
            ' XLTemplateBook.columnNumber. This requires TemplateBook to hold a template that
            ' passed its checks, because TemplateBook is Nothing when loading fails.
            If _constColOverride = Integer.MinValue Then Return XLTemplateBook.columnNumber(TemplateBook.ConstantsColumn)
            Return _constColOverride
        End Get
        Set(value As Integer)
            _constColOverride = value
        End Set
    End Property
    Public Property FlagVariablesAs01 As Boolean
        Get
            Return getSharedSetting("FlagVariablesAs01", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FlagVariablesAs01", value)
        End Set
    End Property

    Public Property GroupCalcResultBlocks As Boolean
        Get
            Return getSharedSetting("GroupCalcResultBlocks", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("GroupCalcResultBlocks", value)
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Shared by all instances: the last template that passed its checks and the full name it was
    ''' loaded under. A failed load leaves goodTemplate as Nothing and expectedTemplateName empty.
    ''' </summary>
    Private Shared goodTemplate As XLTemplateBook
    Private Shared expectedTemplateName As String
    ''' <summary>
    ''' Every read runs the cache test in GetTemplateIfOK, which may open the workbook from disk.
    ''' Repeated reads can therefore be slow while the template keeps failing.
    ''' </summary>
    Public ReadOnly Property TemplateBook As XLTemplateBook
        Get
            Return GetTemplateIfOK()

        End Get
    End Property

    Private Function GetTemplateIfOK() As XLTemplateBook
        ' The cached book is reused only while it exists, ExcelTemplateLocation still equals its
        ' FullName, and it does not report IsModified. Otherwise ExcelTemplateLocation is opened
        ' and validated again. Example: changing ExcelTemplateLocation from a.xlsx to b.xlsx fails
        ' the location test on the next read, so b.xlsx is opened.
        If goodTemplate Is Nothing OrElse
            goodTemplate.FullName IsNot expectedTemplateName OrElse
            ExcelTemplateLocation <> goodTemplate.FullName OrElse
            goodTemplate.IsModified Then
            'assume a new good template or the existing good template has been updated
            goodTemplate = GetTemplateIfOK(ExcelTemplateLocation)
            ' On failure the previous good template is dropped rather than kept, so TemplateBook
            ' returns Nothing and each later read tries the open again.
            If goodTemplate Is Nothing Then
                expectedTemplateName = ""
            Else
                expectedTemplateName = goodTemplate.FullName
            End If
        End If
        Return goodTemplate
    End Function

    ''' <summary>
    ''' Opens and validates the named file through the Shared overload without touching the cached
    ''' template; when it returns False, MostRecentTemplateIssue holds the reason.
    ''' </summary>
    Public Shared Function IsTemplateOK(templateName As String) As Boolean
        Return GetTemplateIfOK(templateName) IsNot Nothing
    End Function

    ''' <summary>
    ''' Written through its backing field _MostRecentTemplateIssue only on failure paths: a missing
    ''' file, an open error or failed XLTemplateBook checks. It is never cleared on success, so it
    ''' describes the latest failure, not the latest check.
    ''' </summary>
    Public Shared ReadOnly Property MostRecentTemplateIssue As String

    Private Shared Function GetTemplateIfOK(templateName As String) As XLTemplateBook
        ' A missing file returns at once, with no open attempt and no retry delay.
        If Not File.Exists(templateName) Then
            _MostRecentTemplateIssue = $"The template {templateName} cannot be found."
            Return Nothing
        End If

        ' If every attempt fails, tryOpenWorkbook has already recorded the error text, so nothing
        ' more is recorded here.
        Dim ss As SpreadsheetGear.IWorkbook = tryOpenWorkbook(WorkbookSetWithCustomFunctions.WorkBookSetFactory(True), templateName)
        If ss Is Nothing Then
            Return Nothing
        End If
        ' XLTemplateBook decides validity. An invalid book is discarded and only its
        ' MostRecentIssue text is kept.
        Dim modelChecker As New XLTemplateBook(ss)
        If modelChecker.IsOK Then Return modelChecker
        _MostRecentTemplateIssue = modelChecker.MostRecentIssue
        Return Nothing
    End Function

    Private Shared Function tryOpenWorkbook(tSet As SpreadsheetGear.IWorkbookSet, templateName As String) As SpreadsheetGear.IWorkbook
        Dim wb As SpreadsheetGear.IWorkbook = Nothing
        Dim attemptCount As Integer
        ' Retry policy: up to 5 open attempts. An IOException waits 1000 ms before the next try,
        ' so a file that stays locked costs about 5 seconds in all. Any other exception is sent to
        ' Telemetry and retried at once with no wait, so one unreadable file can submit up to 5
        ' issues.
        Dim maxAttempts As Integer = 5
        Dim pauseBetweenAttempts As Integer = 1000 'say how many milliseconds' pause between attempts?
        Try
            ' The set's lock is held across every attempt and every wait, so other users of the
            ' same workbook set wait until the loop ends. The Finally releases the lock whether
            ' the loop ends by success, by running out of attempts or by an exception.
            tSet.GetLock()                  'get a lock on the set
            Do While attemptCount < maxAttempts AndAlso wb Is Nothing
                Try
                    attemptCount += 1
                    wb = tSet.Workbooks.Open(templateName)
                Catch ex As IOException
                    _MostRecentTemplateIssue = ex.Message
                    System.Threading.Thread.Sleep(pauseBetweenAttempts) 'busy holding locks, go away for a bit
                Catch ex As Exception
                    Telemetry.SubmitIssue($"Couldn't load the template because {ex.Message}", Nothing)
                    _MostRecentTemplateIssue = ex.Message
                End Try
                ' Set after every attempt, successful or not, so the set is in automatic
                ' calculation when this returns.
                tSet.Calculation = SpreadsheetGear.Calculation.Automatic
            Loop
        Finally
            tSet.ReleaseLock()
        End Try
        ' Nothing after 5 failed attempts; otherwise the first workbook that opened.
        Return wb
    End Function

    Public Property SaveFormat As SpreadsheetGear.FileFormat
        Get
            ' The default is the numeric code of OpenXMLWorkbook, turned into text for GetSetting,
            ' and the stored text is turned back into the enum with CInt. OutputFileName accepts
            ' only OpenXMLWorkbook, Excel8 and OpenXMLWorkbookMacroEnabled, so storing any other
            ' format makes OutputFileName throw.
            Return CInt(getSharedSetting("SaveFormat", CInt(SpreadsheetGear.FileFormat.OpenXMLWorkbook)))
        End Get
        Set(value As SpreadsheetGear.FileFormat)
            writeOneLineToRegistry("SaveFormat", CInt(value))
        End Set
    End Property

    Public Property DimensionsInSeparateColumn As Boolean
        Get
            Return getSharedSetting("DimensionsInSeparateColumn", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("DimensionsInSeparateColumn", value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as the LayoutOption numeric code. The input layout defaults to code 3 and the calc
    ''' and result layouts to code 1. ExportAsXML maps only certain members to text and throws
    ''' ArgumentOutOfRangeException for any other stored code.
    ''' </summary>
    Public Property InputSheetLayout As LayoutOption
        Get
            Return CInt(getSharedSetting("InputSheetLayout", "3"))
        End Get
        Set(value As LayoutOption)
            writeOneLineToRegistry("InputSheetLayout", CInt(value))
        End Set
    End Property

    Public Property CalcSheetLayout As LayoutOption
        Get
            Return CInt(getSharedSetting("CalcSheetLayout", "1"))
        End Get
        Set(value As LayoutOption)
            writeOneLineToRegistry("CalcSheetLayout", CInt(value))
        End Set
    End Property

    Public Property ResultSheetLayout As LayoutOption
        Get
            Return CInt(getSharedSetting("ResultSheetLayout", "1"))
        End Get
        Set(value As LayoutOption)
            writeOneLineToRegistry("ResultSheetLayout", CInt(value))
        End Set
    End Property

    Private _firstTimeOverride As Integer = Integer.MinValue
    Public Property FirstTimeColumn As Integer
        Get
            ' Same override-then-template pattern as ConstantsColumn, using the template's
            ' FirstTimeColumn.
            If _firstTimeOverride = Integer.MinValue Then Return XLTemplateBook.columnNumber(TemplateBook.FirstTimeColumn)
            Return _firstTimeOverride
        End Get
        Set(value As Integer)
            _firstTimeOverride = value
        End Set
    End Property

    Private _inputNameColumn As Integer = Integer.MinValue
    Public Property InputNameColumn As Integer
        Get
            ' Same pattern, falling back to the template's LabelColumn.
            If _inputNameColumn = Integer.MinValue Then Return XLTemplateBook.columnNumber(TemplateBook.LabelColumn)
            Return _inputNameColumn
        End Get
        Set(value As Integer)
            _inputNameColumn = value
        End Set
    End Property

    Private _unitsColumnOverride As Integer = Integer.MinValue
    Public Property InputUnitsColumn As Integer
        Get
            ' Same pattern, falling back to the template's UnitsColumn.
            If _unitsColumnOverride = Integer.MinValue Then Return XLTemplateBook.columnNumber(TemplateBook.UnitsColumn)
            Return _unitsColumnOverride
        End Get
        Set(value As Integer)
            _unitsColumnOverride = value
        End Set
    End Property

    ''' <summary>
    ''' Has no override: it always comes from the template, so it needs TemplateBook to be loaded.
    ''' </summary>
    Public ReadOnly Property FirstInputFunctionRow As Integer
        Get
            Return TemplateBook.FirstCalculationRow
        End Get

    End Property

    Public ReadOnly Property ScenariosColumn As Integer
        Get
            ' An empty ScenarioColumn in the template yields Integer.MinValue, the same no-column
            ' marker the override fields use. Callers must test for it before using the result as
            ' a column number.
            If TemplateBook.ScenarioColumn = "" Then
                Return Integer.MinValue
            Else
                Return XLTemplateBook.columnNumber(TemplateBook.ScenarioColumn)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Like FirstInputFunctionRow, read straight from the template with no override.
    ''' </summary>
    Public ReadOnly Property TimeRow As Integer
        Get
            Return TemplateBook.FirstTimeRow
        End Get
    End Property

    ''' <summary>
    ''' The three spacing settings are stored as integers. SpacingBetweenBlocks defaults to 1 and
    ''' the inputs and formulae spacings to 0. All three are carried by the XML constructor and
    ''' ExportAsXML.
    ''' </summary>
    Public Property SpacingBetweenBlocks As Integer
        Get
            Return getSharedSetting("SpacingBetweenBlocks", "1")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("SpacingBetweenBlocks", value)
        End Set
    End Property

    Public Property SpacingBetweenInputs As Integer
        Get
            Return getSharedSetting("SpacingBetweenInputs", "0")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("SpacingBetweenInputs", value)
        End Set
    End Property
    Public Property SpacingBetweenFormulae As Integer
        Get
            Return getSharedSetting("SpacingBetweenFormulae", "0")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("SpacingBetweenFormulae", value)
        End Set
    End Property

    Public Property OutputFileName As String
        Get
            Dim xlf As String = getSharedSetting("OutputFileName", "")
            ' The extension is made to match SaveFormat each time the name is read. The stored
            ' name is left unchanged, so switching SaveFormat changes the returned extension
            ' without rewriting the setting.
            Select Case SaveFormat
                Case SpreadsheetGear.FileFormat.OpenXMLWorkbook
                    Return checkExtensionCorrect(xlf, "xlsx")
                Case SpreadsheetGear.FileFormat.Excel8
                    Return checkExtensionCorrect(xlf, "xls")
                Case SpreadsheetGear.FileFormat.OpenXMLWorkbookMacroEnabled
                    Return checkExtensionCorrect(xlf, "xlsm")
                Case Else
                    ' Any other save format throws, and ExportAsXML throws with it because it
                    ' reads this property.
                    Throw New InvalidOperationException()
            End Select
        End Get
        Set(value As String)
            writeOneLineToRegistry("OutputFileName", value)
        End Set
    End Property
    Private Function checkExtensionCorrect(testName As String, expectedExtension As String) As String
        ' With "xlsx" expected, "model.xlsx" is returned unchanged. "model.xls" fails the
        ' last-four-characters test (".xls"), so it becomes "model.xlsx". With "xls" expected,
        ' "book.xlsx" ends in "lsx" and becomes "book.xls". A name with no dot, such as "report",
        ' becomes "report.xlsx", and an empty stored name becomes ".xlsx".
        If Right(testName, Len(expectedExtension)) = expectedExtension Then Return testName
        Dim position As Integer = InStr(testName, ".")
        If position = 0 Then Return testName & "." & expectedExtension
        ' Everything from the first dot onward is replaced, so a name with several dots is cut at
        ' the first one: "plan.v2.xls" becomes "plan.xlsx" under the xlsx format.
        Return Left(testName, position - 1) & "." & expectedExtension
    End Function

    Public Property SourceModelFormat As SourceModelFormat
        Get
            Return CInt(getSharedSetting("SourceModelFormat", "1"))
        End Get
        Set(value As SourceModelFormat)
            writeOneLineToRegistry("SourceModelFormat", CInt(value))
        End Set
    End Property

    Public Property OpeningBalanceTextPrefix As String
        Get
            Return getSharedSetting("OpeningBalanceTextPrefix", "")
        End Get
        Set(value As String)
            writeOneLineToRegistry("OpeningBalanceTextPrefix", value)
        End Set
    End Property

    Public Property ClosingBalanceTextPrefix As String
        Get
            Return getSharedSetting("ClosingBalanceTextPrefix", "")
        End Get
        Set(value As String)
            writeOneLineToRegistry("ClosingBalanceTextPrefix", value)
        End Set
    End Property

    ''' <summary>
    ''' The opening-balance suffix defaults to "BEG", while the closing prefix and suffix default to
    ''' empty. Only the two prefixes are carried by the XML constructor and ExportAsXML.
    ''' </summary>
    Public Property OpeningBalanceTextSuffix As String
        Get
            Return getSharedSetting("OpeningBalanceTextSuffix", "BEG")
        End Get
        Set(value As String)
            writeOneLineToRegistry("OpeningBalanceTextSuffix", value)
        End Set
    End Property

    Public Property ClosingBalanceTextSuffix As String
        Get
            Return getSharedSetting("ClosingBalanceTextSuffix", "")
        End Get
        Set(value As String)
            writeOneLineToRegistry("ClosingBalanceTextSuffix", value)
        End Set
    End Property


    ''' <summary>
    ''' While this is False, FastImportColour, FastExportColour, FastLiveLabels and
    ''' FastColourCounterFlowsGrey all read as False whatever is stored. Their stored values are
    ''' kept, so turning block structure back on restores them.
    ''' </summary>
    Public Property FastBlockStructure As Boolean
        Get
            Return getSharedSetting("FastBlockStructure", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FastBlockStructure", value)
        End Set
    End Property


    ''' <summary>
    ''' The setter stores the value even while FastBlockStructure is False; it simply cannot be read
    ''' back until block structure is on.
    ''' </summary>
    Public Property FastImportColour As Boolean
        Get
            If FastBlockStructure Then Return getSharedSetting("FastImportColour", "true")
            Return False
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FastImportColour", value)
        End Set
    End Property

    Public Property FastImportColourWith As String
        Get
            ' Colour names are kept as plain text, Blue and Red by default, with no validation
            ' here.
            Return getSharedSetting("FastImportColourWith", "Blue")
        End Get
        Set(value As String)
            writeOneLineToRegistry("FastImportColourWith", value)
        End Set
    End Property


    Public Property FastExportColour As Boolean
        Get
            If FastBlockStructure Then Return getSharedSetting("FastExportColour", "true")
            Return False
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FastExportColour", value)
        End Set
    End Property

    Public Property FastExportColourWith As String
        Get
            Return getSharedSetting("FastExportColourWith", "Red")
        End Get
        Set(value As String)
            writeOneLineToRegistry("FastExportColourWith", value)
        End Set
    End Property

    Public Property FastSpacesBetweenArguments As Boolean
        Get
            Return getSharedSetting("FastSpacesBetweenArguments", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FastSpacesBetweenArguments", value)
        End Set
    End Property

    Public Property FastLiveLabels As Boolean
        Get
            If FastBlockStructure Then Return getSharedSetting("FastLiveLabels", "true")
            Return False
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FastLiveLabels", value)
        End Set
    End Property

    Public Property FastRowTotals As Boolean
        Get
            ' Row totals need a totals column past column 1. FastTotalsColumn returns 1 when no
            ' template is loaded, so without a usable template this reads False even when the
            ' stored value is True. When the stored value is False, AndAlso skips FastTotalsColumn
            ' and so never loads the template. Example: stored "true" with a template totals
            ' column that converts to 5 gives True; an override of 1 gives False.
            Return getSharedSetting("FastRowTotals", "true") AndAlso FastTotalsColumn > 1
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FastRowTotals", value)
        End Set
    End Property

    ''' <summary>
    ''' When changes provided, do we put calculations in purple and the resulting factor formulas in black?
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property FastColourCounterFlowsGrey As Boolean
        Get
            If FastBlockStructure Then Return getSharedSetting("FastColourCounterFlowsGrey", "false")
            Return False
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FastColourCounterFlowsGrey", value)
        End Set
    End Property

    Private _rowTotalOverride As Integer = Integer.MinValue
    ''' <summary>
    ''' where should new FAST totals be built?
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property FastTotalsColumn As Integer
        Get
            If _rowTotalOverride = Integer.MinValue Then
                ' Unlike the other template-derived columns, this one accepts a missing template
                ' and falls back to column 1, which FastRowTotals treats as having no totals
                ' column.
                If TemplateBook Is Nothing Then Return(1)
                Return XLTemplateBook.columnNumber(TemplateBook.TotalsColumn)
            End If
            Return _rowTotalOverride
        End Get
        Set(value As Integer)
            _rowTotalOverride = value
        End Set
    End Property

    Public Property FreezeFrames As Boolean
        Get
            Return getSharedSetting("FreezeFrames", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FreezeFrames", value)
        End Set
    End Property

    ''' <summary>
    ''' Per instance and in memory only: every new object starts False, and the value is never
    ''' persisted or exported.
    ''' </summary>
    Private _FlagAllChanges As Boolean
    ''' <summary>
    ''' if set to true, formulas compare across all three scenarios/normalcases when possible
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property FlagAllChanges As Boolean
        Get
            Return _FlagAllChanges
        End Get
        Set(value As Boolean)
            _FlagAllChanges = value
        End Set
    End Property
#End Region

#Region "Properties mirrored from JSON model definition"
    Public Property TwoDConstantsInTables As Boolean
        Get
            Return getSharedSetting("TwoDConstantsInTables", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("TwoDConstantsInTables", value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 1 sheet, and the getter does not re-check what is stored.
    ''' </summary>
    Public Property NumberOfInputSheets As Integer
        Get
            Return getSharedSetting("NumberOfInputSheets", "1")
        End Get
        Set(value As Integer)
            ' Values below 1 are rejected with ArgumentOutOfRangeException before anything is
            ' written, so this setter never stores 0 or a negative.
            If value < 1 Then Throw New ArgumentOutOfRangeException
            writeOneLineToRegistry("NumberOfInputSheets", value)
        End Set
    End Property
    Public Property SpacerRowsBetweenIngredients As Boolean
        Get
            Return getSharedSetting("SpacerRowsBetweenIngredients", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("SpacerRowsBetweenIngredients", value)
        End Set
    End Property

    Public Shared Property LibraryLocation As String
        Get
            ' The default, DefaultLibraryLocation, is evaluated on every read before the stored
            ' value is consulted. Its folder checks, its possible Telemetry issue and its possible
            ' CalmetoReportException therefore occur even when a library location is stored.
            Return getSharedSetting("LibraryLocation", DefaultLibraryLocation())
        End Get
        Set(value As String)
            writeOneLineToRegistry("LibraryLocation", value)
            ' After a new library is stored, the component save location is overwritten with an
            ' empty string, so a folder chosen under the old library is not reused.
            LastComponentSaveLocation = ""
        End Set
    End Property

    Public Property AutoFitColumns As Boolean
        Get
            Return getSharedSetting("AutoFitColumns", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AutoFitColumns", value)
        End Set
    End Property

    Public Property SpacerRowAfterIngredients As Boolean
        Get
            Return getSharedSetting("SpacerRowAfterIngredients", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("SpacerRowAfterIngredients", value)
        End Set
    End Property


    Public Property HideUnusedRows As Boolean
        Get
            Return getSharedSetting("HideUnusedRows", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("HideUnusedRows", value)
        End Set
    End Property
    Public Property HideUnusedColumns As Boolean
        Get
            Return getSharedSetting("HideUnusedColumns", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("HideUnusedColumns", value)
        End Set
    End Property

    Public Property StripUnnecessarySheetRefs As Boolean
        Get
            Return getSharedSetting("StripUnnecessarySheetRefs", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("StripUnnecessarySheetRefs", value)
        End Set
    End Property

    Public Shared Property ApplyFASTNumberFormatsAndColours As Boolean
        Get
            Return getSharedSetting("ApplyFASTNumberFormatsAndColours", "True")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ApplyFASTNumberFormatsAndColours", value)
        End Set
    End Property
    Public Property FAST7RowBalances As Boolean
        Get
            Return getSharedSetting("FAST7RowBalances", "True")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("FAST7RowBalances", value)
        End Set
    End Property

    Public Property GroupSections As Boolean
        Get
            Return getSharedSetting("GroupSections", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("GroupSections", value)
        End Set
    End Property

    Public Shared Property RecoveryBackupEnabled As Boolean
        Get
            Return getSharedSetting("RecoveryBackupEnabled", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("RecoveryBackupEnabled", value)
            ' Raised after the write, so handlers already see the stored value.
            RaiseEvent RecoveryBackupEnabledChanged()
        End Set
    End Property


    ''' <summary>
    ''' Do we want to switch the mode to manual calculation when making and updating Excel files?
    ''' The benefit of "manual" calculation is the speed improvement of updating fewer files.
    ''' The downside is we have to remember to do this again next calculation.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property UseManualCalculationInExcel As Boolean
        Get
            Return getSharedSetting("UseManualCalculationInExcel", "True")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("UseManualCalculationInExcel", value)
        End Set
    End Property

    ''' <summary>
    ''' Do we show a window showing how model display has changed?
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property UsePreviewWindow As Boolean
        Get
            Return getSharedSetting("UsePreviewWindow", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("UsePreviewWindow", value)
        End Set
    End Property
    Public Shared Property EnableMCPServer As Boolean
        Get
            Return getSharedSetting("EnableMCPServer", "FALSE")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("EnableMCPServer", value)
        End Set
    End Property


#End Region

#Region "Properties that have not yet been attached to the UI"

    Private Shared _instance As ModelMakerOptions

    Public Shared ReadOnly Property Instance As ModelMakerOptions
        Get
            ' Created on the first read of Instance and reused afterwards. It is an ordinary
            ' object: instances made with New or the XML constructor are separate from it and
            ' share only the registry-backed and Shared state.
            If _instance Is Nothing Then _instance = New ModelMakerOptions()
            Return _instance
        End Get
    End Property

    Public Shared Property OpenBoxVersion As String
        Get
            Return getSharedSetting("Version", "0.0.0.0")
        End Get
        Set(value As String)
            SaveSetting("ModelMaker", "Options", "Version", value)
        End Set
    End Property

    Public Property SaveAsXLSB As Boolean
        Get
            Return getSharedSetting("SaveAsXLSB", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("SaveAsXLSB", value)
        End Set
    End Property
    Public ReadOnly Property AllAxesHaveSameNumberOfPeriods As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Do we show the lines "Insert data now" and "Building block appears here"?
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property ShowPlaceholdersInPlace As Boolean
        Get
            Return getSharedSetting("ShowPlaceholdersInPlace", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ShowPlaceholdersInPlace", value)
        End Set
    End Property
    ''' <summary>
    ''' For reports where we just want to see changes, if you click on the report title, does the report disappear?
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property HideOnReportClick As Boolean
        Get
            Return getSharedSetting("HideOnReportClick", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("HideOnReportClick", value)
        End Set
    End Property

    Public Shared Property PowerBITable As Boolean
        Get
            Return getSharedSetting("PowerBITable", "True")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("PowerBITable", value)
        End Set
    End Property

    Public Shared Property PowerBITableReportsOnly As Boolean
        Get
            Return getSharedSetting("PowerBITableReportsOnly", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("PowerBITableReportsOnly", value)
        End Set
    End Property
    Public Shared Property PowerBITableSeparatedTables As Boolean
        Get
            Return getSharedSetting("PowerBITableSeparatedTables", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("PowerBITableSeparatedTables", value)
        End Set
    End Property

    Public Shared Property ReportExceptions As Boolean
        Get
            Return getSharedSetting("ReportExceptions", "True")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ReportExceptions", value)
        End Set
    End Property

    Public Property NumberOfInputScenarios As Integer
        Get
            Return getSharedSetting("NumberOfInputScenarios", "4")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("NumberOfInputScenarios", value)
        End Set
    End Property
    Public Property NumberOfInputCases As Integer
        Get
            Return getSharedSetting("NumberOfInputCases", "3")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("NumberOfInputCases", value)
        End Set
    End Property

    Public Shared Property IncludeNavigationSheet As Boolean
        Get
            Return getSharedSetting("IncludeNavigationSheet", "True")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("IncludeNavigationSheet", value)
        End Set
    End Property

    ''' <summary>
    ''' Fixed at True. Any assignment throws InvalidOperationException, so callers can only read it.
    ''' </summary>
    Public Shared Property SumOfAboveCanHaveDimensions As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
            Throw New InvalidOperationException
        End Set
    End Property

    Public Shared Property PowerBIFormatChosen As PowerBIFormat
        Get
            Return PowerBIFormat.StandardTable
        End Get
        Set(value As PowerBIFormat)
            writeOneLineToRegistry("PowerBIFormatChosen", CInt(value))
        End Set
    End Property

    Public Shared Property PowerBISingleColumnForVariesBy As Boolean
        Get
            Return getSharedSetting("PowerBISingleColumnForVariesBy", "False")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("PowerBISingleColumnForVariesBy", value)
        End Set
    End Property

    Public Shared Property PowerBISingleValuesColumn As Boolean
        Get
            Return getSharedSetting("PowerBISingleValuesColumn", "False")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("PowerBISingleValuesColumn", value)
        End Set
    End Property
    Public Shared Property BalanceSignSwitchOutsideMainCorkscrew As Boolean
        Get
            Return getSharedSetting("BalanceSignSwitchOutsideMainCorkscrew", "False")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("BalanceSignSwitchOutsideMainCorkscrew", value)
        End Set
    End Property

    ''' <summary>
    ''' If turned on, do not summarise level of timelines - export all available timelines to PowerBI.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property IncludeAllTimelinesOnPowerBI As Boolean
        Get
            Return getSharedSetting("IncludeAllTimelinesOnPowerBI", "False")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("IncludeAllTimelinesOnPowerBI", value)
        End Set
    End Property
    Public Shared ReadOnly Property SheetEndText As String
        Get
            Return "END"
        End Get
    End Property

    Public Shared Property MaxCopyPasteIterations As Integer
        Get
            Return getSharedSetting("MaxCopyPasteIterations", "50")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("MaxCopyPasteIterations", value)
        End Set
    End Property

    Public Shared Property AllowedTolerance As Double
        Get
            Dim tol As String = getSharedSetting("AllowedTolerance", "")
            ' An absent or empty value yields 0.0001; anything else goes through CDbl. Both the
            ' setter's text and that parse follow the current culture's number format.
            If String.IsNullOrEmpty(tol) Then Return(0.0001)
            Return CDbl(tol)
        End Get
        Set(value As Double)
            writeOneLineToRegistry("AllowedTolerance", value)
        End Set
    End Property

    Public Shared Property MarkExcelChangesAutomatically As Boolean
        Get
            ' The default is passed as the Boolean True, which converts to the text "True" for
            ' GetSetting; the result converts back the same way. AllowReportUserName does the same
            ' with False.
            Return getSharedSetting("MarkExcelChangesAutomatically", True)
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("MarkExcelChangesAutomatically", value)
        End Set
    End Property

    Public Shared Property AllowReportUserName As Boolean
        Get
            Return getSharedSetting("AllowReportUserName", False)
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AllowReportUserName", value)
        End Set
    End Property

    Public Shared ReadOnly Property ReleaseChannel As String
        Get
            Return "beta"
        End Get
    End Property

    Public Shared Property MoveDownAfterEnter As Boolean

    Public ReadOnly Property MultipleInputSheets As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Include messages from the LLM that tend to be something like "Your question included an incorrect name or a magnitude that cannot be reconciled"
    ''' These variants have included
    ''' "You misnamed something or the change is too large to perform reliably, generating.
    ''' "Your question included something that was misnamed, missing or out of scale, generating.
    ''' </summary>
    Public Shared Property MostRecentBroadCastMessage As String
        Get
            Return getSharedSetting("MostRecentBroadCastMessage", "")
        End Get
        Set(value As String)
            writeOneLineToRegistry("MostRecentBroadCastMessage", value)
        End Set
    End Property
    Private Shared _showEqnNodeIcons As Boolean?
    Public Shared Property ShowEquationNodeIcons As Boolean
        Get
#Disable Warning BC42016 ' Conversion from 'Boolean?' to 'Boolean' is implicit.
            ' The registry is read only on the first get, and the value is cached in the nullable
            ' field for the rest of the process. Later registry changes and ResetToDefault do not
            ' affect the cached value, but the setter updates both the store and the cache.
            If Not _showEqnNodeIcons.HasValue Then _showEqnNodeIcons = getSharedSetting("ShowEquationNodeIcons", False)
#Enable Warning BC42016 ' Conversion from 'Boolean?' to 'Boolean' is implicit.
            Return _showEqnNodeIcons
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ShowEquationNodeIcons", value)
            _showEqnNodeIcons = value
        End Set
    End Property

    Public Property ExtendMultiValueInputsToFillColumns As Boolean
        Get
            Return getSharedSetting("ExtendMultiValueInputsToFillColumns", False)
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ExtendMultiValueInputsToFillColumns", value)
        End Set
    End Property
#End Region

#Region "Functions will mirror what can be applied to the JSON"
    ''' <summary>
    ''' Reads nothing: every value comes from the registry or the template on demand.
    ''' </summary>
    Public Sub New()
        'do nothing
    End Sub

    ''' <summary>
    ''' Every child element named below must be present with a Value attribute, or
    ''' getChildElementValue fails with a NullReferenceException. The setters write to the shared
    ''' registry store as each line runs. Loading a definition therefore changes the options for all
    ''' instances and later runs, and an exception part-way, such as an unknown layout, leaves the
    ''' earlier settings already written.
    ''' </summary>
    Public Sub New(XMLDefinition As XElement)
        ' TotalsColumn and FASTTotalsColumn both set the per-instance totals override; the later
        ' FASTTotalsColumn assignment is the one that remains.
        FastTotalsColumn = getChildElementValue(XMLDefinition, "TotalsColumn")
        OutputFileName = getChildElementValue(XMLDefinition, "OutputFileName")
        SpacingBetweenBlocks = getChildElementValue(XMLDefinition, "SpacingBetweenBlocks")
        SpacingBetweenFormulae = getChildElementValue(XMLDefinition, "SpacingBetweenFormulas")
        SpacingBetweenInputs = getChildElementValue(XMLDefinition, "SpacingBetweenInputs")
        SpacingRowsSmall = getChildElementValue(XMLDefinition, "SpacingRowsSmall")
        SpacingRowsSize = getChildElementValue(XMLDefinition, "SpacingRowsSize")

        ' Layout text maps to LayoutOption: Basic, Dimension and Group for all three sheet kinds,
        ' and ConstantsSeparate for inputs only. Any other text throws
        ' ArgumentOutOfRangeException. These strings match what ExportAsXML writes.
        Select Case getChildElementValue(XMLDefinition, "InputLayout")
            Case "Basic"
                InputSheetLayout = LayoutOption.OneSheet
            Case "Dimension"
                InputSheetLayout = LayoutOption.OneSheetPerElementKeyDimension
            Case "Group"
                InputSheetLayout = LayoutOption.OneSheetPerGroup
            Case "ConstantsSeparate"
                InputSheetLayout = LayoutOption.OneSheetForConstantsOneForSeries
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
        Select Case getChildElementValue(XMLDefinition, "CalcsLayout")
            Case "Basic"
                CalcSheetLayout = LayoutOption.OneSheet
            Case "Dimension"
                CalcSheetLayout = LayoutOption.OneSheetPerElementKeyDimension
            Case "Group"
                CalcSheetLayout = LayoutOption.OneSheetPerGroup
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
        ' ExcelFormat holds the numeric FileFormat code, as ExportAsXML writes it, not a format
        ' name.
        SaveFormat = CInt(getChildElementValue(XMLDefinition, "ExcelFormat"))
        SaveAsXLSB = getChildElementValue(XMLDefinition, "SaveAsXLSB")

        DimensionsInSeparateColumn = getChildElementValue(XMLDefinition, "DimensionsInSeparateColumn")
        GroupCalcResultBlocks = getChildElementValue(XMLDefinition, "GroupCalculationandResultBlocks")
        FlagVariablesAs01 = getChildElementValue(XMLDefinition, "FlagNotAsPercent")
        InsertNameOfFormulaForAllRows = getChildElementValue(XMLDefinition, "Formulanamesonallrows")
        OpeningBalanceTextPrefix = getChildElementValue(XMLDefinition, "OpeningBalancesText")
        ClosingBalanceTextPrefix = getChildElementValue(XMLDefinition, "ClosingBalancetext")
        FreezeFrames = getChildElementValue(XMLDefinition, "FreezeFrames")
        EnforceOneFormulaPerBlock = getChildElementValue(XMLDefinition, "EnforceOneFormula")
        HideGridlines = getChildElementValue(XMLDefinition, "HideGridlines")
        Select Case getChildElementValue(XMLDefinition, "ResultsLayout")
            Case "Basic"
                ResultSheetLayout = LayoutOption.OneSheet
            Case "Dimension"
                ResultSheetLayout = LayoutOption.OneSheetPerElementKeyDimension
            Case "Group"
                ResultSheetLayout = LayoutOption.OneSheetPerGroup
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select

        GroupSections = getChildElementValue(XMLDefinition, "GroupSections")
        FastBlockStructure = getChildElementValue(XMLDefinition, "FASTBlocks")
        ' These values are stored even when FASTBlocks is False. ExportAsXML reads the gated
        ' getters, though, so a definition exported with blocks off carries False for the import
        ' colour, export colour, live labels and counterflow settings.
        FastImportColour = getChildElementValue(XMLDefinition, "FASTImportColor")
        FastExportColour = getChildElementValue(XMLDefinition, "FASTExportColor")
        FastSpacesBetweenArguments = getChildElementValue(XMLDefinition, "FASTSpacing")
        FastColourCounterFlowsGrey = getChildElementValue(XMLDefinition, "FastColorCounterflows")
        FastTotalsColumn = getChildElementValue(XMLDefinition, "FASTTotalsColumn")
        FastLiveLabels = getChildElementValue(XMLDefinition, "FASTLiveLabels")
        AddVBA = getChildElementValue(XMLDefinition, "FASTVBAScenarios")
        FASTPyramidStructure = getChildElementValue(XMLDefinition, "FASTPyramidStructure")
        FASTRowAnchorAllLinks = getChildElementValue(XMLDefinition, "FASTRowAnchorLinks")
        ReviewColumn = getChildElementValue(XMLDefinition, "ReviewColumn")
    End Sub

    Private Function getChildElementValue(rootElement As XElement, elementName As String) As String
        ' Looks up the element by its exact, case-sensitive name and returns the text of its Value
        ' attribute. The names have no spaces because writeOneElementToXML strips them on export.
        Dim temp As XAttribute = rootElement.Element(elementName).Attribute("Value")
        Return temp.Value
    End Function

    ''' <summary>
    ''' Each option becomes a child element with a Value attribute, and spaces are stripped from the
    ''' names, so "Totals Column" becomes TotalsColumn, which is what the XML constructor reads.
    ''' Some elements are exported but not read back by that constructor: ConstantsColumn, InputRow,
    ''' FirstTimeColumn, UnitsColumn, InputName, TimeRow and GroupBlocks.
    ''' </summary>
    Public Function ExportAsXML(RootElementName As String) As XElement
        Dim RootNode As New XElement(RootElementName)
        writeOneElementToXML(RootNode, "Totals Column", FastTotalsColumn)
        ' These column and row values come from the template unless overridden, so exporting needs
        ' TemplateBook loaded. FirstInputFunctionRow and TimeRow have no override and always need
        ' it.
        writeOneElementToXML(RootNode, "Constants Column", ConstantsColumn)
        writeOneElementToXML(RootNode, "Input Row", FirstInputFunctionRow)
        writeOneElementToXML(RootNode, "First Time Column", FirstTimeColumn)
        writeOneElementToXML(RootNode, "UnitsColumn", InputUnitsColumn)
        writeOneElementToXML(RootNode, "Input Name", InputNameColumn)
        writeOneElementToXML(RootNode, "Output File Name", OutputFileName)
        writeOneElementToXML(RootNode, "Spacing Between Blocks", SpacingBetweenBlocks)
        writeOneElementToXML(RootNode, "Spacing Between Formulas", SpacingBetweenFormulae)
        writeOneElementToXML(RootNode, "Spacing Between Inputs", SpacingBetweenInputs)
        writeOneElementToXML(RootNode, "Spacing Rows Small", SpacingRowsSmall)
        writeOneElementToXML(RootNode, "Spacing Rows Size", SpacingRowsSize)
        writeOneElementToXML(RootNode, "Time Row", TimeRow)

        ' Mirrors the constructor's mapping. A stored code outside the mapped members throws, so
        ' the XML never carries a layout that the constructor cannot read back.
        Select Case InputSheetLayout
            Case LayoutOption.OneSheet : writeOneElementToXML(RootNode, "Input Layout", "Basic")
            Case LayoutOption.OneSheetPerElementKeyDimension : writeOneElementToXML(RootNode, "Input Layout", "Dimension")
            Case LayoutOption.OneSheetPerGroup : writeOneElementToXML(RootNode, "Input Layout", "Group")
            Case LayoutOption.OneSheetForConstantsOneForSeries : writeOneElementToXML(RootNode, "Input Layout", "ConstantsSeparate")
            Case Else : Throw New ArgumentOutOfRangeException("Invalid input sheet layout")
        End Select

        Select Case CalcSheetLayout
            Case LayoutOption.OneSheet : writeOneElementToXML(RootNode, "Calcs Layout", "Basic")
            Case LayoutOption.OneSheetPerElementKeyDimension : writeOneElementToXML(RootNode, "Calcs Layout", "Dimension")
            Case LayoutOption.OneSheetPerGroup : writeOneElementToXML(RootNode, "Calcs Layout", "Group")
            Case Else : Throw New ArgumentOutOfRangeException("Invalid input sheet layout")
        End Select

        ' Written as the numeric code so the constructor can convert it straight back with CInt.
        writeOneElementToXML(RootNode, "Excel Format", CInt(SaveFormat))
        writeOneElementToXML(RootNode, "SaveAsXLSB", SaveAsXLSB)

        writeOneElementToXML(RootNode, "Dimensions In Separate Column", DimensionsInSeparateColumn)
        writeOneElementToXML(RootNode, "Group Calculation and Result Blocks", GroupCalcResultBlocks)
        writeOneElementToXML(RootNode, "Group Sections", GroupSections)
        writeOneElementToXML(RootNode, "Flag Not As Percent", FlagVariablesAs01)
        writeOneElementToXML(RootNode, "Formula names on all rows", InsertNameOfFormulaForAllRows)
        writeOneElementToXML(RootNode, "Opening Balances Text", OpeningBalanceTextPrefix)
        writeOneElementToXML(RootNode, "Closing Balance text", ClosingBalanceTextPrefix)
        writeOneElementToXML(RootNode, "Freeze Frames", FreezeFrames)
        writeOneElementToXML(RootNode, "Enforce One Formula", EnforceOneFormulaPerBlock)
        writeOneElementToXML(RootNode, "Hide Gridlines", HideGridlines)

        Select Case ResultSheetLayout
            Case LayoutOption.OneSheet : writeOneElementToXML(RootNode, "Results Layout", "Basic")
            Case LayoutOption.OneSheetPerElementKeyDimension : writeOneElementToXML(RootNode, "Results Layout", "Dimension")
            Case LayoutOption.OneSheetPerGroup : writeOneElementToXML(RootNode, "Results Layout", "Group")
            Case Else : Throw New ArgumentOutOfRangeException("Invalid results sheet layout")
        End Select


        writeOneElementToXML(RootNode, "Group Blocks", GroupCalcResultBlocks)
        writeOneElementToXML(RootNode, "FAST Blocks", FastBlockStructure)
        writeOneElementToXML(RootNode, "FAST Import Color", FastImportColour)
        writeOneElementToXML(RootNode, "FAST Export Color", FastExportColour)
        writeOneElementToXML(RootNode, "FAST Spacing", FastSpacesBetweenArguments)
        writeOneElementToXML(RootNode, "Fast Color Counterflows", FastColourCounterFlowsGrey)
        ' Repeats the TotalsColumn value written at the top, so both constructor assignments
        ' receive the same number.
        writeOneElementToXML(RootNode, "FAST Totals Column", FastTotalsColumn)
        writeOneElementToXML(RootNode, "FAST Live Labels", FastLiveLabels)
        writeOneElementToXML(RootNode, "FAST VBA Scenarios", AddVBA)
        writeOneElementToXML(RootNode, "FAST Pyramid Structure", FASTPyramidStructure)
        writeOneElementToXML(RootNode, "FAST Row Anchor Links", FASTRowAnchorAllLinks)
        writeOneElementToXML(RootNode, "Review Column", ReviewColumn)

        Return RootNode
    End Function

    Private Sub writeOneElementToXML(rootElement As XElement, attribName As String, attribValue As String)
        ' Rejects an empty name and a Nothing value with ArgumentException. An empty value is
        ' allowed and written as an empty Value attribute. Numbers and Booleans arrive as text
        ' through the String parameter, so Booleans appear as True or False.
        If String.IsNullOrEmpty(attribName) Then Throw New ArgumentException($"'{NameOf(attribName)}' cannot be null or empty.", NameOf(attribName))
        If attribValue Is Nothing Then Throw New ArgumentException($"'{NameOf(attribValue)}' cannot be null.", NameOf(attribValue))

        ' XML element names cannot contain spaces, so they are removed: "Spacing Rows Small"
        ' becomes SpacingRowsSmall.
        attribName = Replace(attribName, " ", "")

        rootElement.Add(New XElement(attribName, New XAttribute("Value", attribValue)))
    End Sub

#End Region

#Region "Misc other settings"

    ''' <summary>
    ''' When building reports, we can make the groupings more or less obvious.
    ''' 0 is flat structure - no groups at all
    ''' 1 will group rows that are in a RowColGroup
    ''' 2 will greate subgroups
    ''' So provides a way to show a sequence from major outputs to the fine detailing
    ''' </summary>
    Public Shared Property MaximumGroupingDepth As Integer
        Get
            Return getSharedSetting("MaximumGroupingDepth", "2")
        End Get
        Set(value As Integer)
            writeOneLineToRegistry("MaximumGroupingDepth", value)
        End Set
    End Property

    ''' <summary>
    ''' In the FAST templates, there is only one column to write at for titles. These are shared names that
    ''' might be overwritten by the TemplateBook if it is not really a FAST template.
    ''' </summary>

    Public ReadOnly Property TitleColumn As Integer
        Get
            Return 1
        End Get
    End Property

    Private Const DefaultAnimationDuration As String = "2000"
    Public Shared Property AnimationDuration As TimeSpan
        Get
            Dim timeInMs As Integer = getSharedSetting("AnimationDuration", DefaultAnimationDuration)
            ' The value is stored in whole milliseconds. The default "2000" becomes 2000 ×
            ' TimeSpan.TicksPerMillisecond (10,000) = 20,000,000 ticks, a two-second span.
            ' Widening with CLng before multiplying keeps large values from overflowing Integer;
            ' for example, 300,000 ms is 3,000,000,000 ticks.
            Return New TimeSpan(CLng(timeInMs) * TimeSpan.TicksPerMillisecond)
        End Get
        Set(value As TimeSpan)
            ' CInt rounds TotalMilliseconds to a whole number, so 1.5 ms is stored as 2. A span
            ' longer than about 24.8 days exceeds Integer and throws OverflowException.
            writeOneLineToRegistry("AnimationDuration", CInt(value.TotalMilliseconds))
        End Set
    End Property

    Public Shared Property AutoCreatePreviewForNewModel As Boolean
        Get
            Return getSharedSetting("AutoCreatePreviewForNewModel", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AutoCreatePreviewForNewModel", value)
        End Set
    End Property

    Public Shared Property IncludeOBZFileName As Boolean
        Get
            Return getSharedSetting("IncludeOBZFileName", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("IncludeOBZFileName", value)
        End Set
    End Property


    Public Shared Property IncludeOBXVersion As Boolean
        Get
            Return getSharedSetting("IncludeOBXVersion", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("IncludeOBXVersion", value)
        End Set
    End Property

    Public Shared Property IncludeTemplateFileName As Boolean
        Get
            Return getSharedSetting("IncludeTemplateFileName", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("IncludeTemplateFileName", value)
        End Set
    End Property

    Public Property DontShowTableIngredientsInABlock As Boolean
        Get
            Return getSharedSetting("DontShowTableIngredientsInABlock", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("DontShowTableIngredientsInABlock", value)
        End Set
    End Property


    Public Shared Property DuplicateTimeSheets As Boolean
        Get
            Return getSharedSetting("DuplicateTimeSheets", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("DuplicateTimeSheets", value)
        End Set
    End Property

    ''' <summary> Whether the DOWNLOAD <calc model="..."> emitter is permitted to
    ''' wrap stores in <input model="Calcs"> rather than falling back to a raw
    ''' <store calc="..."> op. Hedge against whichever downstream interpreter
    ''' doesn't handle the calc-column variant -- emit in one place, flip a
    ''' switch to swap targets, no per-call edits across the 6 emit sites.
    ''' Default off: forces all calc stores through the robust <store calc="..."> path.</summary>
    Public Shared Property AllowSimpleCalcsInputs As Boolean
        Get
            Return getSharedSetting("AllowSimpleCalcsInputs", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AllowSimpleCalcsInputs", value)
        End Set
    End Property


    ''' <summary> Whether aftermarket-component report lines may have simple calc column
    ''' values (e.g. <line value="abccalc"/>) when the component itself contains
    ''' only simple calcs. Same scope concern as AllowSimpleCalcsInputs but on
    ''' the report side: the interpreter resolves a bare <line value="X"/> to the
    ''' FIRST alias declaration of X, ignoring the component's own name -- so when
    ''' the first register that aliased the calc is not the component's own
    ''' register, the masters-alias lookup reads the wrong value or NA. The robust
    ''' <line value="component:calc"/> form sidesteps the alias-lookup entirely.
    ''' Default off.</summary>
    Public Shared Property AllowSimpleCalcsReports As Boolean
        Get
            Return getSharedSetting("AllowSimpleCalcsReports", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AllowSimpleCalcsReports", value)
        End Set
    End Property

    Public Shared Property DontShowConstantNamedRangesInABlock As Boolean
        Get
            Return getSharedSetting("DontShowConstantNamedRangesInABlock", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("DontShowConstantNamedRangesInABlock", value)
        End Set
    End Property

    Public Shared Property ReportSuffixQuarterly As String
        Get
            Return getSharedSetting("ReportSuffixQuarterly", "Qly")
        End Get
        Set(value As String)
            writeOneLineToRegistry("ReportSuffixQuarterly", value)
        End Set
    End Property

    Public Shared Property ReportSuffixSemiAnnual As String
        Get
            Return getSharedSetting("ReportSuffixSemiAnnual", "SemiAnnually")
        End Get
        Set(value As String)
            writeOneLineToRegistry("ReportSuffixSemiAnnual", value)
        End Set
    End Property

    Public Shared Property ReportSuffixAnnual As String
        Get
            Return getSharedSetting("ReportSuffixAnnual", "Ann")
        End Get
        Set(value As String)
            writeOneLineToRegistry("ReportSuffixAnnual", value)
        End Set
    End Property

    ''' <summary>
    ''' When a user selects a cell to the left of a line, then estimates it, Model Maker parses all
    ''' cells to the right before it sees a blank cell that is above a header cell.
    ''' So if the user selects a cell, then immediately hits enter, one colored cell is created for every
    ''' cell where the corresponing time cell is filled, irrespective of whether they calculated the entire
    ''' block.
    ''' Which is fine unless you want a different color for the value entered and the value calculated.
    ''' Then you want the user to be able to select "enter", get the entire block in the estimate colour,
    ''' then enter one value, which needs to be in the value color, not the estimate colour.
    ''' Hence we need to be able to select the block that includes the consecutive coloured cells, but the
    ''' end of which is before any blank cells, but which will be used to make the next coloured block.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property SelectionBelowNotSeparateBlock As Boolean
        Get
            Return getSharedSetting("SelectionBelowNotSeparateBlock", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("SelectionBelowNotSeparateBlock", value)
        End Set
    End Property


    Public Shared Property RowTotalsBelowNotSeparateBlock As Boolean
        Get
            Return getSharedSetting("RowTotalsBelowNotSeparateBlock", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("RowTotalsBelowNotSeparateBlock", value)
        End Set
    End Property

    ''' <summary>
    ''' Do blank ranges show histories?
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property BlankOutForLookBack As Boolean
        Get
            Return getSharedSetting("BlankOutForLookBack", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("BlankOutForLookBack", value)
        End Set
    End Property

    ''' <summary>
    ''' In an input workbook, we offer the choice to have all excel ranges 
    ''' as named ranges preceded by a summary table, useful for an experienced modeller
    ''' who wants to operate scenarios themselves.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property IncludeTableOfNamedRanges As Boolean
        Get
            Return getSharedSetting("IncludeTableOfNamedRanges", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("IncludeTableOfNamedRanges", value)
        End Set
    End Property

    Public Shared Property ShowExceptionText As Boolean
        Get
            Return getSharedSetting("ShowExceptionText", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ShowExceptionText", value)
        End Set
    End Property

    Public Shared ReadOnly Property AddSomeButNotAllNamedRanges As Boolean
        Get
            ' True when any one of the three partial options is on; AddNamedRangeAll plays no part
            ' in this test. Example: inputs off, report lines on and standard time off gives True.
            Return AddNamedRangeInputs OrElse AddNamedRangeReportLines OrElse AddNamedRangeStandardTime
        End Get
    End Property

    Public Shared Property AddNamedRangeReportLines As Boolean
        Get
            ' Reads and writes the key AddSomeButNotAllNamedRanges rather than its own name.
            ' Renaming that key would lose the choice users have already stored.
            Return getSharedSetting("AddSomeButNotAllNamedRanges", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AddSomeButNotAllNamedRanges", value)
        End Set
    End Property
    Public Shared Property AddNamedRangeInputs As Boolean
        Get
            Return getSharedSetting("AddNamedRangeInputs", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AddNamedRangeInputs", value)
        End Set
    End Property

    ''' <summary>
    ''' In an input workbook, we offer the choice to have all excel ranges 
    ''' as named ranges preceded by a summary table, useful for an experienced modeller
    ''' who wants to operate scenarios themselves.
    ''' This setting says that at a minimum, we always have named ranges where the excel range represents
    ''' a calendar term, but we don't have every single input range if that is only useful in scenarios.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property AddNamedRangeStandardTime As Boolean
        Get
            Return getSharedSetting("AddNamedRangeStandardTime", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AddNamedRangeStandardTime", value)
        End Set
    End Property
    Public Shared Property AddNamedRangeAll As Boolean
        Get
            Return getSharedSetting("AddNamedRangeAll", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AddNamedRangeAll", value)
        End Set
    End Property


    Public Shared Property ReportsAtStart As Boolean
        Get
            Return getSharedSetting("ReportsAtStart", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ReportsAtStart", value)
        End Set
    End Property

    Public Shared Property OBXValuesToNamedRange As Boolean
        Get
            Return getSharedSetting("OBXValuesToNamedRange", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("OBXValuesToNamedRange", value)
        End Set
    End Property

    Public Shared Property DefaultAIBotURL As String
        Get
            Return getSharedSetting("DefaultAIBotURL", "")
        End Get
        Set(value As String)
            writeOneLineToRegistry("DefaultAIBotURL", value)
        End Set
    End Property
    Public Shared Property OverriddenDefaultAIURL As String
        Get
            Return getSharedSetting("OverriddenDefaultAIURL", "")
        End Get
        Set(value As String)
            writeOneLineToRegistry("OverriddenDefaultAIURL", value)
        End Set
    End Property

    Public Shared Property AddBlockTitles As Boolean
        Get
            Return getSharedSetting("AddBlockTitles", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("AddBlockTitles", value)
        End Set
    End Property

    Public Property BlankLineAfterTotalsOnReports As Boolean
        Get
            Return getSharedSetting("BlankLineAfterTotalsOnReports", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("BlankLineAfterTotalsOnReports", value)
        End Set
    End Property


    Public Property OutputZoomPercent As Double?
        Get
            ' An empty or absent value means no zoom is set, and the getter returns an empty
            ' Double?. Otherwise Double.Parse uses the current culture and throws on text it
            ' cannot parse.
            Dim zoomStr As String = getSharedSetting("OutputZoomPercent", "")
            If String.IsNullOrEmpty(zoomStr) Then
                Return New Double?
            End If
            Return Double.Parse(zoomStr)
        End Get
        Set(value As Double?)
            ' Clearing stores an empty string rather than deleting the value, and the getter reads
            ' that as no zoom.
            If Not value.HasValue Then
                writeOneLineToRegistry("OutputZoomPercent", "")
                Exit Property
            End If
            writeOneLineToRegistry("OutputZoomPercent", CDbl(value))
        End Set
    End Property

    ''' <summary>
    ''' Colours are kept as three separate keys, such as ExportFormulaColor_R, ExportFormulaColor_G
    ''' and ExportFormulaColor_B, rather than as one value.
    ''' </summary>
    Public Property ExportFormulaColor As SpreadsheetGear.Color
        Get
            Return getColorSetting("ExportFormulaColor")
        End Get
        Set(value As SpreadsheetGear.Color)
            setColorSetting("ExportFormulaColor", value)
        End Set
    End Property

    Private Sub setColorSetting(baseColorName As String, value As SpreadsheetGear.Color)
        ' Each channel is written as decimal text, so pure red is stored as 255, 0 and 0.
        writeOneLineToRegistry($"{baseColorName}_R", value.R.ToString)
        writeOneLineToRegistry($"{baseColorName}_G", value.G.ToString)
        writeOneLineToRegistry($"{baseColorName}_B", value.B.ToString)
    End Sub

    Private Function getColorSetting(baseColorName As String) As SpreadsheetGear.Color
        ' Each missing channel defaults to 0. A colour that was never stored reads as black (0, 0,
        ' 0), and a partly stored colour mixes its stored channels with zeros.
        Dim r As Integer = getSharedSetting($"{baseColorName}_R", 0)
        Dim g As Integer = getSharedSetting($"{baseColorName}_G", 0)
        Dim b As Integer = getSharedSetting($"{baseColorName}_B", 0)
        Return SpreadsheetGear.Color.FromArgb(r, g, b)
    End Function

    Public Property ImportFormulaColor As SpreadsheetGear.Color
        Get
            Return getColorSetting("ImportFormulaColor")
        End Get
        Set(value As SpreadsheetGear.Color)
            setColorSetting("ImportFormulaColor", value)
        End Set
    End Property

    Public Shared Property ProtectReports As Boolean
        Get
            Return getSharedSetting("ProtectReports", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ProtectReports", value)
        End Set
    End Property

    ''' <summary>
    ''' Shared and in memory only: it starts False each run, is not persisted and is not cleared by
    ''' ResetToDefault.
    ''' </summary>
    Private Shared _StripTrailingScenarioInLabels As Boolean
    Public Shared Property StripTrailingScenarioInLabels As Boolean
        Get
            Return _StripTrailingScenarioInLabels
        End Get
        Set(value As Boolean)
            _StripTrailingScenarioInLabels = value
        End Set
    End Property

    ''' <summary>
    ''' In a model where scenarios can be applied to all input lines, this tells us
    ''' whether to output inputs with scenario dimension descriptions.
    ''' Only applies to components that have no more than three scenarios - otherwise
    ''' the data has such a high data density that it is impractical to copy everything anyway.
    ''' </summary>
    ''' <returns></returns>
    Public Property ScenariosForAllInputs As Boolean
        Get
            Return getSharedSetting("ScenariosForAllInputs", "false")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("ScenariosForAllInputs", value)
        End Set
    End Property

    ''' <summary>
    ''' When a sheet is oriented as a table, should it use headers as row labels to provide the list of dimension choices?
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property UseHeadersForTableSheets As Boolean
        Get
            Return getSharedSetting("UseHeadersForTableSheets", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("UseHeadersForTableSheets", value)
        End Set
    End Property

    ''' <summary>
    ''' When exporting cross-tabulated inputs, 
    ''' </summary>
    ''' <returns></returns>
    Public Property TableCalculationsHaveFASTIngredients As Boolean
        Get
            Return getSharedSetting("TableCalculationsHaveFASTIngredients", "true")
        End Get
        Set(value As Boolean)
            writeOneLineToRegistry("TableCalculationsHaveFASTIngredients", value)
        End Set
    End Property

#End Region
End Class
