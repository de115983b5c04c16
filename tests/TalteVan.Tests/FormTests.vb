' Drives the add-in's windows through the object returned by Join, with a DialogDriver callback
' that looks at each dialog, fills it in and returns the result to give it. Each test builds its
' own models. For the exchange tests it also builds a vault folder under Dir, with files added
' through EdmVault5. Each test then checks the outcome in saved sheets, custom properties,
' assembly components or config files. The vault tests set EPDM_VAULTS and the vault name in the
' global settings before the window is run.
Imports System.IO
Imports EPDM.Interop.epdm
Imports SolidWorks.Interop.sldworks
Imports TalteVan.Forms
Imports TalteVan.MacroSheet
Imports Xunit

''' <summary>The windows the add-in opens, driven as a user would; each test runs the job behind one of them.</summary>
Public Class FormTests
    ''' <summary>
    ''' xUnit builds a new FormTests instance for each test, so each test gets its own SldWorks
    ''' object.
    ''' </summary>
    Private ReadOnly _app As New SldWorks()

    ''' <summary>A model without a sheet: the admin window creates one from the template, captures the selected dimension and saves the sheet as the model's master.</summary>
    <Fact>
    Public Sub AdminWindowCreatesCapturesAndSavesMasterSheet()
        ' The part is opened before Join, and the assertions later read its custom properties and
        ' root component.
        Dim part As ModelDoc2 = _app.OpenDoc6(MakePart(_app, "Gear"), 1, 1, "", 0, 0)
        Dim main = Join(_app)
        ' Any dialog without a combo box is answered Yes; the naming dialog gets "Gear" in its
        ' first combo box and is confirmed with OK.
        Using New DialogDriver(Function(f)
                                   Dim nameBox = f.Controls.OfType(Of ComboBox)().FirstOrDefault()
                                   If nameBox Is Nothing Then Return DialogResult.Yes
                                   nameBox.Text = "Gear"
                                   Return DialogResult.OK
                               End Function)
            main.RunAdminUi()
            ' RunAdminUi returns with the admin window still open, so it is taken from the open
            ' forms; Single fails the test if there is none, or more than one.
            Dim admin = Application.OpenForms.OfType(Of ExcelAdmin)().Single()
            ' The dimension is selected in the model first, so Capture has a selection to take.
            part.Extension.SelectByID2("D1@Boss-Extrude1", "DIMENSION", 0, 0, 0, False, 0, Nothing, 0)
            admin.tsbCapture.PerformClick()
            admin.tsbSave.PerformClick()
            admin.Close()
        End Using

        ' The sheet is read back from the work folder as Gear.msf. The captured row is in A2 of
        ' the second worksheet, with "@Gear.Part" appended to the selection name.
        Dim saved = SpreadsheetGear.Factory.GetWorkbook(Path.Combine(main.Settings.GlobalSettings.SolrotiaMsWorkPath, "Gear.msf"))
        Assert.Equal("D1@Boss-Extrude1@Gear.Part", CStr(saved.Worksheets(1).Range("A2").Value))
        Assert.Equal("Gear", SwxCommon.SwxCustomProperties.GetPropertyValueFromModel(part, "DPSMS_TYPE"))
        ' DPSMS_COMPNAME must equal the name of the active configuration's root component.
        Assert.Equal(CType(part.ConfigurationManager.ActiveConfiguration.GetRootComponent3(True), Component2).Name2,
                     SwxCommon.SwxCustomProperties.GetPropertyValueFromModel(part, "DPSMS_COMPNAME"))
    End Sub

    ''' <summary>The exchange dialog lists both parts found in the vault; the one set to "no action" stays, OK exchanges the other.</summary>
    <Fact>
    Public Sub ExchangeDialogCarriesOutOnlyTheChosenRows()
        ' The parts are made under the Lager\Parts subfolder of this folder and then added to the
        ' vault named Lager.
        Dim vaults = Path.Combine(Dir, "vaults")
        Environment.SetEnvironmentVariable("EPDM_VAULTS", vaults)
        ' Each vault part carries its own name as UIID, and the worn parts reuse those UIIDs, so
        ' both worn parts have a vault match, which the two "austauschen" rows confirm.
        Dim vaultParts = {"Bolt", "Nut"}.Select(Function(uiid) MakePart(_app, uiid, New Dictionary(Of String, String) From {{"UIID", uiid}}, Path.Combine(vaults, "Lager", "Parts"))).ToList()
        Dim vault As New EdmVault5()
        vault.LoginAuto("Lager", 0)
        vaultParts.ForEach(Sub(p) vault.GetFolderFromPath(Path.GetDirectoryName(p)).AddFile(0, p, "", 0))
        Dim asm = MakeAssembly(_app, MakePart(_app, "WornBolt", New Dictionary(Of String, String) From {{"UIID", "Bolt"}}),
                               MakePart(_app, "WornNut", New Dictionary(Of String, String) From {{"UIID", "Nut"}}))
        Dim main = Join(_app)
        main.Settings.GlobalSettings.EpdmVaultName = "Lager"
        ' Filled in by the callback so the rows can still be checked after the dialog has closed.
        Dim actions As String() = Nothing

        ' Any other dialog is cancelled. The callback records every row's action first, then makes
        ' the WornNut row current and picks action index 0 before pressing OK.
        Using New DialogDriver(Function(f)
                                   Dim dialog = TryCast(f, EPDM.PartExchangeDialog)
                                   If dialog Is Nothing Then Return DialogResult.Cancel
                                   Dim rows = dialog.dgvExchanges.Rows.Cast(Of DataGridViewRow)()
                                   actions = rows.Select(Function(r) CStr(r.Cells("colAction").Value)).ToArray()
                                   dialog.dgvExchanges.CurrentCell = rows.Single(Function(r) CStr(r.Cells("colComponentName").Value) = "WornNut.sldprt").Cells(0)
                                   dialog.cboAction.SelectedIndex = 0
                                   Return DialogResult.OK
                               End Function)
            main.RunPartExchangeUi()
        End Using

        ' Before the change, both rows showed the exchange action.
        Assert.Equal(2, actions.Count(Function(a) a = "austauschen"))
        Dim components = CType(asm.GetComponents(True), Object()).Cast(Of Component2)().ToList()
        ' WornBolt-1 is now the vault part Bolt-1 in first place, while WornNut-1, set to no
        ' action, is unchanged.
        Assert.Equal({"Bolt-1", "WornNut-1"}, components.Select(Function(c) c.Name2).ToArray())
    End Sub

    ''' <summary>A vault sub-assembly whose UIID the vault lacks is saved as a new file; its drawing is listed once.</summary>
    <Fact>
    Public Sub ExchangeDialogListsDrawingOfNewSubAssemblyOnce()
        Dim vaults = Path.Combine(Dir, "vaults")
        Environment.SetEnvironmentVariable("EPDM_VAULTS", vaults)
        Dim folder = Path.Combine(vaults, "Werk", "Frames")
        Directory.CreateDirectory(folder)
        Dim vault As New EdmVault5()
        vault.LoginAuto("Werk", 0)
        Dim frame As AssemblyDoc = _app.NewDocument("asm.asmdot", 0, 0, 0)
        frame.AddComponent5(MakePart(_app, "Pin"), 0, "", False, "", 0, 0, 0)
        Dim framePath = Path.Combine(folder, "Frame.sldasm")
        frame.Extension.SaveAs(framePath, 0, 1, Nothing, 0, 0)
        vault.GetFolderFromPath(folder).AddFile(0, framePath, "", 0)
        Dim drawing As ModelDoc2 = _app.NewDocument("drawing.drwdot", 0, 0, 0)
        drawing.CreateDrawViewFromModelView3(framePath, "*Front", 0, 0, 0)
        drawing.Extension.SaveAs(Path.Combine(folder, "Frame.slddrw"), 0, 1, Nothing, 0, 0)
        vault.GetFolderFromPath(folder).AddFile(0, Path.Combine(folder, "Frame.slddrw"), "", 0)
        ' The UIID F-1 is written and saved only after the assembly and its drawing were added to
        ' the vault.
        frame.Extension.CustomPropertyManager("").Add2("UIID", 30, "F-1")
        frame.Extension.SaveAs(framePath, 0, 1, Nothing, 0, 0)
        ' Both files are closed before MakeAssembly uses the frame as a sub-assembly of a new
        ' assembly.
        _app.CloseDoc(framePath)
        _app.CloseDoc(Path.Combine(folder, "Frame.slddrw"))
        MakeAssembly(_app, framePath)
        Dim main = Join(_app)
        main.Settings.GlobalSettings.EpdmVaultName = "Werk"
        Dim names As String() = Nothing

        ' The callback only records the component names of the rows and cancels, so nothing is
        ' exchanged.
        Using New DialogDriver(Function(f)
                                   Dim dialog = TryCast(f, EPDM.PartExchangeDialog)
                                   If dialog IsNot Nothing Then names = dialog.dgvExchanges.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("colComponentName").Value)).ToArray()
                                   Return DialogResult.Cancel
                               End Function)
            main.RunPartExchangeUi()
        End Using

        Assert.Contains("Frame.sldasm", names)
        ' Assert.Single with a value demands exactly one row named Frame.slddrw.
        Assert.Single(names, "Frame.slddrw")
    End Sub

    ''' <summary>A part saved as a new file whose taken name holds a zero-padded number in brackets gets the next number.</summary>
    <Fact>
    Public Sub ExchangeDialogCountsUpZeroPaddedInstanceNumber()
        Dim vaults = Path.Combine(Dir, "vaults")
        Environment.SetEnvironmentVariable("EPDM_VAULTS", vaults)
        Dim folder = Path.Combine(vaults, "Depot", "Parts")
        ' The vault holds Bolt (01) with UIID B-1. The part made again under the same name and
        ' folder carries UIID B-2, so the assembly's part is saved as a new file whose name is
        ' already taken.
        Dim bolt = MakePart(_app, "Bolt (01)", New Dictionary(Of String, String) From {{"UIID", "B-1"}}, folder)
        Dim vault As New EdmVault5()
        vault.LoginAuto("Depot", 0)
        vault.GetFolderFromPath(folder).AddFile(0, bolt, "", 0)
        MakePart(_app, "Bolt (01)", New Dictionary(Of String, String) From {{"UIID", "B-2"}}, folder)
        MakeAssembly(_app, bolt)
        Dim main = Join(_app)
        main.Settings.GlobalSettings.EpdmVaultName = "Depot"
        Dim newName As String = Nothing

        ' The run gets its own STA thread, as WinForms needs, and IsBackground keeps a dialog that
        ' never closes from holding the process open.
        Dim run As New Threading.Thread(Sub()
                                            Using New DialogDriver(Function(f)
                                                                       Dim dialog = TryCast(f, EPDM.PartExchangeDialog)
                                                                       ' Rows(1) is the second row; its proposed new file
                                                                       ' name is kept for the assert.
                                                                       If dialog IsNot Nothing Then newName = CStr(dialog.dgvExchanges.Rows(1).Cells("colExchangeComponentName").Value)
                                                                       Return DialogResult.Cancel
                                                                   End Function)
                                                main.RunPartExchangeUi()
                                            End Using
                                        End Sub) With {.IsBackground = True}
        run.SetApartmentState(Threading.ApartmentState.STA)
        run.Start()

        ' The 30 second limit turns a dialog that never closes into a failed test instead of a
        ' hang.
        Assert.True(run.Join(TimeSpan.FromSeconds(30)))
        ' From "Bolt (01)" the number 1 is counted up to 2, and the new name carries no zero
        ' padding.
        Assert.Equal("Bolt (2).sldprt", newName)
    End Sub

    ''' <summary>With a drawing active after an assembly, the part exchange answers that it works only in assemblies.</summary>
    <Fact>
    Public Sub PartExchangeRefusesDrawingActivatedAfterAssembly()
        ' The assembly is made and Join runs first; only then is a drawing created, which is the
        ' document active when the exchange starts.
        MakeAssembly(_app, MakePart(_app, "Rod"))
        Dim main = Join(_app)
        _app.NewDocument("drawing.drwdot", 0, 0, 0)
        ' No callback is given; the test only checks the titles the driver recorded.
        Using driver As New DialogDriver()
            main.RunPartExchangeUi()
            Assert.Contains("Nur in Baugruppen", driver.Titles)
        End Using
    End Sub

    ''' <summary>OK in the settings editor saves the edited global settings into their config file.</summary>
    <Fact>
    Public Sub SettingsEditorSavesEditedSettings()
        Dim main = Join(_app)
        ' Both config files are kept as bytes, with Nothing where a file does not exist yet.
        ' Finally restores them, so the test leaves the settings as it found them.
        Dim files = {main.Settings.GlobalSettings.FilePath, main.Settings.LocalSettings.FilePath}
        Dim originals = files.Select(Function(f) If(File.Exists(f), File.ReadAllBytes(f), Nothing)).ToArray()
        Try
            Using New DialogDriver(Function(f)
                                       Dim editor = TryCast(f, Configuration.SettingsEditor)
                                       If editor Is Nothing Then Return DialogResult.Cancel
                                       ' The editor is filled in and OK is pressed inside the
                                       ' callback. The editor's own DialogResult is returned, so
                                       ' the callback reports what the button set.
                                       editor.txtVaultName.Text = "Archiv"
                                       editor.cboDrawingSaveMode.SelectedItem = DialogEnums.DrawingSaveModeEnum.OwnName
                                       editor.btnOK.PerformClick()
                                       Return editor.DialogResult
                                   End Function)
                main.RunOptionsUi()
            End Using
            ' A new AppConfig reads the settings from file, so the asserts check what was stored
            ' rather than the edited object in memory.
            Dim stored = New Configuration.AppConfig().GlobalSettings
            Assert.Equal("Archiv", stored.EpdmVaultName)
            Assert.Equal(DialogEnums.DrawingSaveModeEnum.OwnName, stored.DrawingSaveMode)
        Finally
            For i = 0 To files.Length - 1
                ' A file that did not exist before is deleted; otherwise its old bytes are written
                ' back.
                If originals(i) Is Nothing Then File.Delete(files(i)) Else File.WriteAllBytes(files(i), originals(i))
            Next
        End Try
    End Sub
End Class
