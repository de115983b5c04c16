Imports System.IO
Imports EPDM.Interop.epdm
Imports NLog
Imports SolidWorks.Interop.sldworks
Imports TalteVan.MacroSheet
Imports Xunit

Public Class AddInTests
    ''' <summary>A component whose UIID is found in the vault is replaced by the vault's file; one without UIID stays.</summary>
    <Fact>
    Public Sub ReplaceComponentsExternalExchangesPartsFoundInVault()
        Dim vaults = Path.Combine(Dir, "vaults")
        Environment.SetEnvironmentVariable("EPDM_VAULTS", vaults)
        Dim app As New SldWorks()
        Dim vaultBolt = MakePart(app, "Bolt", New Dictionary(Of String, String) From {{"UIID", "U-1"}}, Path.Combine(vaults, "Tresor", "Parts"))
        Dim vault As New EdmVault5()
        vault.LoginAuto("Tresor", 0)
        vault.GetFolderFromPath(Path.GetDirectoryName(vaultBolt)).AddFile(0, vaultBolt, "", 0)
        Dim asm = MakeAssembly(app, MakePart(app, "OldBolt", New Dictionary(Of String, String) From {{"UIID", "U-1"}}), MakePart(app, "Spacer"))
        Dim main = Join(app)
        main.Settings.GlobalSettings.EpdmVaultName = "Tresor"

        Using driver As New DialogDriver()
            main.ReplaceComponentsExternal()
            Assert.NotEmpty(driver.Titles)
        End Using

        Dim components = CType(asm.GetComponents(True), Object()).Cast(Of Component2)().ToList()
        Assert.Equal({"Bolt-1", "Spacer-1"}, components.Select(Function(c) c.Name2).ToArray())
        Assert.Equal(vaultBolt, components(0).GetPathName())
    End Sub

    <Fact>
    Public Sub LogMessagesReachViewerTargetWithRowNumber()
        MacroSheetLog.InitializeViewerCtrlLogger("TestTarget")
        Dim target = CType(MacroSheetLog.Logger.Factory.Configuration.FindTargetByName("TestTarget"), NlogViewerCtrlTarget)
        Dim received As New List(Of Common.AsyncLogEventInfo)
        AddHandler target.LogReceived, Sub(e) received.Add(e)
        MacroSheetLog.WriteLogMessage("Achtung", LogLevel.Warn, 7)
        MacroSheetLog.RemoveViewerCtrlLogger("TestTarget")
        MacroSheetLog.WriteLogMessage("danach", LogLevel.Warn)

        Dim message = Assert.Single(received).LogEvent
        Assert.Equal("- Zeile 7" & Environment.NewLine & "Achtung" & Environment.NewLine, message.FormattedMessage)
        Assert.Equal(-1L, message.Properties("maxLines"))
    End Sub

    <Fact>
    Public Sub IndentationRendererPadsOncePerLevelPlusOne()
        Dim renderer As New IndentationLayoutRenderer With {.IndentationPadding = ">"}
        Assert.Equal(">>>", renderer.Render(New LogEventInfo(LogLevel.Info, "", Nothing, "{0}", {2})))
        Assert.Equal(">", renderer.Render(New LogEventInfo(LogLevel.Info, "", "text")))
    End Sub

    ''' <summary>No stored key, nor a made-up one, leaves evaluation mode.</summary>
    <Fact>
    Public Sub LicenceStaysInEvaluationWithoutMakersSerial()
        Dim settings = New Configuration.AppConfig().LocalSettings
        Assert.Equal(Configuration.LocalSettings.LicenseModeEnum.Eval, settings.LicenseMode)
        settings.LicenseKey = Convert.ToBase64String(New Byte(255) {})
        Assert.Equal(Configuration.LocalSettings.LicenseModeEnum.Eval, settings.LicenseMode)
    End Sub
End Class
