' Drives the add-in end to end through the SolidWorks, PDM vault and NLog objects it imports.
' Fixture saves parts, builds an open assembly, joins MacroSheetMain and fills macro sheets.
' MacroSheetMain is a singleton, so each test destroys the old instance before joining, and models
' are made first because joining reads the active document. Calls that open modal windows run
' inside a DialogDriver, which cancels them and records their titles. Vault tests set EPDM_VAULTS
' to the test folder and set the vault name and version search in GlobalSettings before replacing
' components.
Imports System.IO
Imports EPDM.Interop.epdm
Imports NLog
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swpublished
Imports TalteVan.MacroSheet
Imports TalteVan.Selection
Imports Xunit

Public Class AddInTests
    ''' <summary>Loaded as SOLIDWORKS loads it, the add-in's menu commands call its windows, and rows of mates and component patterns apply to the model it joined.</summary>
    <Fact>
    Public Sub AddInConnectsCommandsAndAppliesMateAndPatternRows()
        Dim app As New SldWorks()
        Dim asm = MakeAssembly(app, MakePart(app, "Axle"))
        Dim mate = asm.AddFeature("Concentric1", "Mate")
        Dim pattern = asm.AddFeature("LocalLPattern1", "LocalLPattern")
        ' Destroying the previous instance makes ConnectToSW set up a fresh MacroSheetMain instead
        ' of reusing one left by another test.
        MacroSheetMain.GetInstance().DestroyInstance()
        Dim addin As ISwAddin = New SwAddin()
        Assert.True(addin.ConnectToSW(app, 7))
        Dim main = MacroSheetMain.GetInstance()
        main.Settings.GlobalSettings.SolrotiaMsWorkPath = Directory.CreateDirectory(Path.Combine(Dir, "MacroSheets")).FullName
        main.GetActiveModelDoc()
        ' Each row gives a feature name, a selection type and the value 0 in column C; applying
        ' them is expected to suppress both the mate and the component pattern.
        Dim workbook = NewSheet("Asm", {"Concentric1", "SWSELMATES", "0"}, {"LocalLPattern1", "SWSELCOMPPATTERN", "0"})

        Using driver As New DialogDriver()
            Call New SwxSelectionHandler(workbook).SetValuesOfSelectedSwxObjects()
            ' The driver cancels the options window, and its title in driver.Titles proves the
            ' menu command opened it.
            app.MenuItems.Single(Function(m) m.DocumentType = 2 AndAlso m.Text = "Optionen@MacroSheet").Click()
            Assert.Contains("MacroSheet - Optionen", driver.Titles)
        End Using
        Assert.True(mate.IsSuppressed())
        Assert.True(pattern.IsSuppressed())
        addin.DisconnectFromSW()
        ' Disconnecting removes every menu item the add-in added.
        Assert.Empty(app.MenuItems)
    End Sub

    ''' <summary>A component whose UIID is found in the vault is replaced by the vault's file; one without UIID stays.</summary>
    <Fact>
    Public Sub ReplaceComponentsExternalExchangesPartsFoundInVault()
        Dim vaults = Path.Combine(Dir, "vaults")
        Environment.SetEnvironmentVariable("EPDM_VAULTS", vaults)
        Dim app As New SldWorks()
        ' The vault's file is saved under Tresor\Parts below the folder named by EPDM_VAULTS,
        ' matching the vault name set in GlobalSettings later.
        Dim vaultBolt = MakePart(app, "Bolt", New Dictionary(Of String, String) From {{"UIID", "U-1"}}, Path.Combine(vaults, "Tresor", "Parts"))
        Dim vault As New EdmVault5()
        vault.LoginAuto("Tresor", 0)
        vault.GetFolderFromPath(Path.GetDirectoryName(vaultBolt)).AddFile(0, vaultBolt, "", 0)
        ' OldBolt shares UIID U-1 with the vault's Bolt, while Spacer has no UIID.
        Dim asm = MakeAssembly(app, MakePart(app, "OldBolt", New Dictionary(Of String, String) From {{"UIID", "U-1"}}), MakePart(app, "Spacer"))
        Dim main = Join(app)
        main.Settings.GlobalSettings.EpdmVaultName = "Tresor"

        Using driver As New DialogDriver()
            main.ReplaceComponentsExternal()
            Assert.NotEmpty(driver.Titles)
        End Using

        Dim components = CType(asm.GetComponents(True), Object()).Cast(Of Component2)().ToList()
        ' The matched component takes the vault file's name, Bolt-1, and keeps first place;
        ' Spacer-1 is unchanged.
        Assert.Equal({"Bolt-1", "Spacer-1"}, components.Select(Function(c) c.Name2).ToArray())
        Assert.Equal(vaultBolt, components(0).GetPathName())
    End Sub

    ''' <summary>Searching all versions, a UIID held only by an older version of the vault's file still finds it.</summary>
    <Fact>
    Public Sub ReplaceComponentsExternalFindsUiidOfOlderVaultVersion()
        Dim vaults = Path.Combine(Dir, "vaults")
        Environment.SetEnvironmentVariable("EPDM_VAULTS", vaults)
        Dim app As New SldWorks()
        Dim folder = Path.Combine(vaults, "Archiv", "Parts")
        Dim vaultPin = MakePart(app, "Pin", New Dictionary(Of String, String) From {{"UIID", "P-1"}}, folder)
        Dim vault As New EdmVault5()
        vault.LoginAuto("Archiv", 0)
        vault.GetFolderFromPath(folder).AddFile(0, vaultPin, "", 0)
        ' A second Pin saved over the same path with UIID P-2 and added again leaves P-1 on the
        ' older version only.
        MakePart(app, "Pin", New Dictionary(Of String, String) From {{"UIID", "P-2"}}, folder)
        vault.GetFolderFromPath(folder).AddFile(0, vaultPin, "", 0)
        Dim asm = MakeAssembly(app, MakePart(app, "OldPin", New Dictionary(Of String, String) From {{"UIID", "P-1"}}))
        Dim main = Join(app)
        main.Settings.GlobalSettings.EpdmVaultName = "Archiv"
        ' False lets older versions be searched, which is the only way P-1 can still match.
        main.Settings.GlobalSettings.OnlyInLastVersion = False

        Using New DialogDriver()
            main.ReplaceComponentsExternal()
        End Using

        ' Single also proves that no extra component was added.
        Assert.Equal(vaultPin, Assert.Single(CType(asm.GetComponents(True), Object()).Cast(Of Component2)()).GetPathName())
    End Sub

    <Fact>
    Public Sub LogMessagesReachViewerTargetWithRowNumber()
        MacroSheetLog.InitializeViewerCtrlLogger("TestTarget")
        Dim target = CType(MacroSheetLog.Logger.Factory.Configuration.FindTargetByName("TestTarget"), NlogViewerCtrlTarget)
        Dim received As New List(Of Common.AsyncLogEventInfo)
        AddHandler target.LogReceived, Sub(e) received.Add(e)
        MacroSheetLog.WriteLogMessage("Achtung", LogLevel.Warn, 7)
        MacroSheetLog.RemoveViewerCtrlLogger("TestTarget")
        ' This message is written after the target is removed, so it must not arrive; Single below
        ' checks that.
        MacroSheetLog.WriteLogMessage("danach", LogLevel.Warn)

        Dim message = Assert.Single(received).LogEvent
        ' Row number 7 becomes a "- Zeile 7" line ahead of the message, each followed by a new
        ' line, and maxLines on the event is -1.
        Assert.Equal("- Zeile 7" & Environment.NewLine & "Achtung" & Environment.NewLine, message.FormattedMessage)
        Assert.Equal(-1L, message.Properties("maxLines"))
    End Sub

    <Fact>
    Public Sub IndentationRendererPadsOncePerLevelPlusOne()
        Dim renderer As New IndentationLayoutRenderer With {.IndentationPadding = ">"}
        ' The first parameter, 2, is the level: 2 + 1 pads give three, and a message without
        ' parameters gets one pad.
        Assert.Equal(">>>", renderer.Render(New LogEventInfo(LogLevel.Info, "", Nothing, "{0}", {2})))
        Assert.Equal(">", renderer.Render(New LogEventInfo(LogLevel.Info, "", "text")))
    End Sub

    ''' <summary>No stored key, nor a made-up one, leaves evaluation mode.</summary>
    <Fact>
    Public Sub LicenceStaysInEvaluationWithoutMakersSerial()
        ' A fresh configuration starts in evaluation mode, and setting LicenseKey alone does not
        ' change LicenseMode.
        Dim settings = New Configuration.AppConfig().LocalSettings
        Assert.Equal(Configuration.LocalSettings.LicenseModeEnum.Eval, settings.LicenseMode)
        settings.LicenseKey = Convert.ToBase64String(New Byte(255) {})
        Assert.Equal(Configuration.LocalSettings.LicenseModeEnum.Eval, settings.LicenseMode)
    End Sub
End Class
