Imports System.IO
Imports System.Windows.Forms
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports TalteVan.Forms
Imports TalteVan.MacroSheet

''' <summary>
''' Does what SolidWorks and the add-in's host do for 005: makes a part on the stand-in SolidWorks,
''' gives it a macro sheet whose row drives the part's D1 from input cell B2, loads the add-in class
''' and connects it to SolidWorks, and runs the public call WriteValuesToMacroSheet (or clicks one of
''' the add-in's menu entries: with "ui", the admin window; with "user", the user window; with
''' "options", the settings editor; with "exchange", the PDM part exchange of an assembly of the part
''' and an old bolt against a local vault), then prints the model's state. Without a licence the
''' registration screen and the evaluation notice show: click "Weiter testen" / OK.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim dir = Path.Combine(Path.GetTempPath(), "SolidWorksHost")
        Dim app As New SldWorks()
        Dim part As ModelDoc2 = app.NewDocument("part.prtdot", 0, 0, 0)
        part.AddFeature("Boss-Extrude1", "Extrusion").AddDimension("D1", 0.01)
        Directory.CreateDirectory(dir)
        part.Extension.SaveAs(Path.Combine(dir, "Bracket.sldprt"), swSaveAsVersion_e.swSaveAsCurrentVersion, swSaveAsOptions_e.swSaveAsOptions_Silent, Nothing, 0, 0)

        ' As SolidWorks loads an add-in: the class registered for it (assembly and class name), connected.
        CType(Activator.CreateInstance("TalteVan", "TalteVan.SwAddin").Unwrap(), ISwAddin).ConnectToSW(app, 1)
        Dim main = MacroSheetMain.GetInstance()
        main.Settings.GlobalSettings.SolrotiaMsWorkPath = Path.Combine(dir, "MacroSheets")
        Directory.CreateDirectory(main.Settings.GlobalSettings.SolrotiaMsWorkPath)

        ' The admin's sheet for this part: the master template with one row.
        Dim sheetPath = Path.Combine(main.Settings.GlobalSettings.SolrotiaMsWorkPath, "Bracket.msf")
        File.Copy(Path.Combine(My.Application.Info.DirectoryPath, "Templates", main.Settings.GlobalSettings.MasterSheetFileName), sheetPath, True)
        Dim sheet = SpreadsheetGear.Factory.GetWorkbook(sheetPath)
        sheet.Worksheets(0).Cells("B2").Value = 10
        sheet.Worksheets(1).Cells("A2").Value = "D1@Boss-Extrude1"
        sheet.Worksheets(1).Cells("B2").Value = "SWSELDIMENSIONS"
        sheet.Worksheets(1).Cells("C2").Formula = "=Eingabe!B2"
        sheet.Worksheets(1).Cells("E2").Value = "MM"
        sheet.Worksheets(4).Cells("A2").Value = "B2"
        sheet.Save()
        TalteVan.SwxCommon.SwxCustomProperties.WriteProperty(part, "DPSMS_TYPE", "Bracket")

        If args.Contains("ui") Then
            ClickMenu(app, "Admin@MacroSheet")
            ' As in SolidWorks, the admin window is no main form: "Master kopieren" closes it and opens another.
            While Application.OpenForms.OfType(Of ExcelAdmin)().Any()
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
        ElseIf args.Contains("user") Then
            ClickMenu(app, "Benutzer@MacroSheet")
        ElseIf args.Contains("options") Then
            ClickMenu(app, "Optionen@MacroSheet")
            Console.WriteLine("EpdmVaultName = {0} ({1})", main.Settings.GlobalSettings.EpdmVaultName, main.Settings.GlobalSettings.FilePath)
        ElseIf args.Contains("exchange") Then
            ' The vault "Tresor" (a folder under EPDM_VAULTS) holds Bolt with UIID B-1; the assembly
            ' uses an old copy with that UIID, which the exchange replaces by the vault's file.
            If Environment.GetEnvironmentVariable("EPDM_VAULTS") Is Nothing Then Environment.SetEnvironmentVariable("EPDM_VAULTS", Path.Combine(dir, "vaults"))
            Dim vaultBolt = MakeBolt(app, Path.Combine(Environment.GetEnvironmentVariable("EPDM_VAULTS"), "Tresor", "Parts", "Bolt.sldprt"))
            Dim vault As New EPDM.Interop.epdm.EdmVault5()
            vault.LoginAuto("Tresor", 0)
            vault.GetFolderFromPath(Path.GetDirectoryName(vaultBolt)).AddFile(0, vaultBolt, "", 0)
            Dim asm As AssemblyDoc = app.NewDocument("asm.asmdot", 0, 0, 0)
            asm.AddComponent5(part.GetPathName(), 0, "", False, "", 0, 0, 0)
            asm.AddComponent5(MakeBolt(app, Path.Combine(dir, "OldBolt.sldprt")), 0, "", False, "", 0, 0, 0)
            asm.Extension.SaveAs(Path.Combine(dir, "Frame.sldasm"), swSaveAsVersion_e.swSaveAsCurrentVersion, swSaveAsOptions_e.swSaveAsOptions_Silent, Nothing, 0, 0)
            main.Settings.GlobalSettings.EpdmVaultName = "Tresor"
            ClickMenu(app, "PDM Teiletausch@MacroSheet")
            For Each component As Component2 In CType(asm.GetComponents(True), Object())
                Console.WriteLine("{0}: {1}", component.Name2, component.GetPathName())
            Next
            Return
        Else
            main.WriteValuesToMacroSheet(New Dictionary(Of String, String) From {{"B2", If(args.FirstOrDefault(), "30")}})
        End If

        Dim d1 As Dimension = part.Parameter("D1@Boss-Extrude1")
        Console.WriteLine("D1@Boss-Extrude1 = {0} mm", d1.GetSystemValue3(swInConfigurationOpts_e.swThisConfiguration, Nothing)(0) * 1000)
        Console.WriteLine("DPSMS_TYPE = {0}, DPSMS_VAL_B2 = {1}", TalteVan.SwxCommon.SwxCustomProperties.GetPropertyValueFromModel(part, "DPSMS_TYPE"),
                          TalteVan.SwxCommon.SwxCustomProperties.GetPropertyValueFromModel(part, "DPSMS_VAL_B2"))
    End Sub

    ''' <summary>A click on the add-in's menu entry of the active document's type; a failing command is reported (under Mono the user window cannot load: WPF).</summary>
    Private Sub ClickMenu(app As SldWorks, entry As String)
        Try
            app.MenuItems.Single(Function(m) m.DocumentType = CType(app.ActiveDoc, ModelDoc2).GetType() AndAlso m.Text = entry).Click()
        Catch ex As Reflection.TargetInvocationException
            Console.Error.WriteLine("{0}: {1}", entry, ex.InnerException.Message)
        End Try
    End Sub

    Private Function MakeBolt(app As SldWorks, filePath As String) As String
        Dim bolt As ModelDoc2 = app.NewDocument("part.prtdot", 0, 0, 0)
        bolt.AddFeature("Boss-Extrude1", "Extrusion").AddDimension("D1", 0.008)
        bolt.Extension.CustomPropertyManager("").Add2("UIID", swCustomInfoType_e.swCustomInfoText, "B-1")
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        bolt.Extension.SaveAs(filePath, swSaveAsVersion_e.swSaveAsCurrentVersion, swSaveAsOptions_e.swSaveAsOptions_Silent, Nothing, 0, 0)
        app.CloseDoc(filePath)
        Return filePath
    End Function
End Module
