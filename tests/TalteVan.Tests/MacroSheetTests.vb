' Exercises the macro sheet code without its main window: creating, loading, saving and storing
' sheets, capturing selections into rows and applying rows to parts and assemblies. Each test
' opens or builds its models, calls Join and makes a workbook with NewSheet, whose rows start at
' sheet row 2 with name, type and value in columns A to C. The first worksheet holds input values
' that the =Eingabe!B2 formulas read, and the fifth lists input cell addresses from A2 down.
' Results are checked in dimensions, suppression, components, custom properties and saved files,
' while a DialogDriver answers any dialog that appears.
Imports System.IO
Imports SolidWorks.Interop.sldworks
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Forms
Imports TalteVan.Forms
Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.Enums
Imports TalteVan.MacroSheet.IO
Imports TalteVan.Selection
Imports Xunit

Public Class MacroSheetTests
    ''' <summary>
    ''' xUnit builds a new instance per test, so each test has its own SldWorks object.
    ''' </summary>
    Private ReadOnly _app As New SldWorks()

    ''' <summary>
    ''' Makes the part through MakePart and opens it, returning the open model for the asserts.
    ''' </summary>
    Private Function OpenPart(name As String) As ModelDoc2
        Dim partPath = MakePart(_app, name)
        Return _app.OpenDoc6(partPath, 1, 1, "", 0, 0)
    End Function

    ''' <summary>
    ''' Returns the first element of the array from GetSystemValue3, in system units. Lengths are
    ''' metres, so a row of 25 MM is expected as 0.025.
    ''' </summary>
    Private Shared Function DimensionValue(model As ModelDoc2, name As String) As Double
        Return CType(model.Parameter(name), Dimension).GetSystemValue3(1, Nothing)(0)
    End Function

    ''' <summary>
    ''' The new sheet's name is asked for in a dialog with a single combo box; the callback types
    ''' Bracket there and confirms. The sheet is then saved as Bracket.msf and named in the part's
    ''' DPSMS_TYPE.
    ''' </summary>
    <Fact>
    Public Sub CreatesSheetFromMasterTemplateAndLinksModel()
        Dim part = OpenPart("Bracket")
        Join(_app)
        Using view As New WorkbookView(), driver As New DialogDriver(Function(f)
                                                                      f.Controls.OfType(Of ComboBox)().Single().Text = "Bracket"
                                                                      Return DialogResult.OK
                                                                  End Function)
            Assert.True(MacroSheetCreator.CreateNewSheet(view))
            Assert.Equal("Bracket", Path.GetFileNameWithoutExtension(view.ActiveWorkbook.FullName))
        End Using
        Assert.True(File.Exists(Path.Combine(MacroSheetMain.GetInstance().Settings.GlobalSettings.SolrotiaMsWorkPath, "Bracket.msf")))
        Assert.Equal("Bracket", SwxCommon.SwxCustomProperties.GetPropertyValueFromModel(part, "DPSMS_TYPE"))
    End Sub

    ''' <summary>
    ''' A saved sheet named by DPSMS_TYPE loads first as a derived sheet and, after
    ''' MacroSheetSaver.Save, as the central master sheet. It is then stored in the model, and a
    ''' second SldWorks that reopens the saved part gets back a file with the same bytes as
    ''' Plate.msf.
    ''' </summary>
    <Fact>
    Public Sub LoadsSavesAndKeepsSheetInModelStorage()
        Dim part = OpenPart("Plate")
        Join(_app)
        NewSheet("Plate", {"D1@Boss-Extrude1", "SWSELDIMENSIONS", "12", "MM"}).Save()
        SwxCommon.SwxCustomProperties.WriteProperty(part, "DPSMS_TYPE", "Plate")
        Using view As New WorkbookView()
            Assert.Equal(MacroSheetLoadInfo.CanLoadMacroSheet, MacroSheetLoader.GetMacroSheetLoadInfo(view))
            Assert.Equal(MacroSheetLoadState.LoadedDerivedSheet, MacroSheetLoader.LoadSheet(view))
            MacroSheetSaver.Save(view)
            Assert.Equal(MacroSheetLoadState.LoadedCentralMasterSheet, MacroSheetLoader.LoadSheet(view))
            Assert.True(New ThirdPartyStorageHandler().SaveLocalMacroSheet(view.ActiveWorkbook.FullName))
        End Using
        ' The part is saved so that the copy reopened by otherApp holds the sheet stored just
        ' before.
        part.Save3(1, 0, 0)
        Dim sheetBytes = File.ReadAllBytes(Path.Combine(MacroSheetMain.GetInstance().Settings.GlobalSettings.SolrotiaMsWorkPath, "Plate.msf"))

        Dim otherApp As New SldWorks()
        otherApp.OpenDoc6(part.GetPathName(), 1, 1, "", 0, 0)
        Join(otherApp)
        Dim localSheet = ""
        ' The test relies on the call filling localSheet with the path of the restored file.
        Assert.True(New ThirdPartyStorageHandler().LoadLocalMacroSheet(localSheet))
        Assert.Equal(sheetBytes, File.ReadAllBytes(localSheet))
    End Sub

    ''' <summary>
    ''' A model in which no sheet was ever stored makes the load return False.
    ''' </summary>
    <Fact>
    Public Sub LoadLocalMacroSheetIsFalseForModelWithoutStoredSheet()
        OpenPart("Washer")
        Join(_app)
        Assert.False(New ThirdPartyStorageHandler().LoadLocalMacroSheet(""))
    End Sub

    ''' <summary>
    ''' Two selections are captured into consecutive rows. A 10 mm dimension gives value 10 with
    ''' unit MM in E2, its dialog answered Yes, and a feature folder gives value 1 in row 3.
    ''' </summary>
    <Fact>
    Public Sub CapturesSelectedDimensionAndFeatureFolderIntoRows()
        Dim part = OpenPart("Lever")
        Join(_app)
        Dim workbook = NewSheet("Lever")
        Dim handler As New SwxSelectionHandler(workbook)
        part.Extension.SelectByID2("D1@Boss-Extrude1", "DIMENSION", 0, 0, 0, False, 0, Nothing, 0)
        Using New DialogDriver(Function(f) DialogResult.Yes)
            handler.GetSelectedObject()
        End Using
        part.Extension.SelectByID2("Folder1", "FTRFOLDER", 0, 0, 0, False, 0, Nothing, 0)
        handler.GetSelectedObject()

        Dim variables = workbook.Worksheets(1)
        Assert.Equal({"D1@Boss-Extrude1@Lever.Part", "SWSELDIMENSIONS", "10", "MM"},
                     {"A2", "B2", "C2", "E2"}.Select(Function(c) CStr(variables.Range(c).Value)).ToArray())
        Assert.Equal({"Folder1", "SWSELFTRFOLDER", "1"}, {"A3", "B3", "C3"}.Select(Function(c) CStr(variables.Range(c).Value)).ToArray())
    End Sub

    ''' <summary>
    ''' A selected assembly component is captured with type SWSELCOMPONENTS and value 1, and any
    ''' dialog is confirmed with OK.
    ''' </summary>
    <Fact>
    Public Sub CapturesSelectedComponentOfAssemblyIntoRow()
        Dim asm = MakeAssembly(_app, MakePart(_app, "Hinge"))
        Join(_app)
        Dim workbook = NewSheet("Asm")
        asm.Extension.SelectByID2("Hinge-1@Asm", "COMPONENT", 0, 0, 0, False, 0, Nothing, 0)
        Using New DialogDriver(Function(f) DialogResult.OK)
            Call New SwxSelectionHandler(workbook).GetSelectedObject()
        End Using
        Assert.Equal({"Hinge-1@Asm", "SWSELCOMPONENTS", "1"}, {"A2", "B2", "C2"}.Select(Function(c) CStr(workbook.Worksheets(1).Range(c).Value)).ToArray())
    End Sub

    ''' <summary>Without a licence key only the first ten rows are applied; a read-only row is written back.</summary>
    <Fact>
    Public Sub AppliesPartRowsInUnitsAndOnlyTenRowsInEvaluation()
        Dim part = OpenPart("Shaft")
        Dim main = Join(_app)
        Dim rows As New List(Of String()) From {
            New String() {"D1@Boss-Extrude1", "SWSELDIMENSIONS", "25", "MM"},
            New String() {"Fillet1", "SWSELBODYFEATURE", "0"},
            New String() {"Folder1", "SWSELFTRFOLDER", "0"},
            New String() {"D2@Boss-Extrude1", "SWREADDIMENSIONS", "", "GRAD"}}
        ' Four rows, seven REBUILD rows and a last dimension make twelve rows. Only rows 1 to 10
        ' are applied, so six REBUILD rows run, the seventh and the D3 row are skipped, and D3
        ' keeps 0.005.
        For i = 1 To 7
            rows.Add({"REBUILD", "SWCOMMAND", ""})
        Next
        rows.Add({"D3@Boss-Extrude1", "SWSELDIMENSIONS", "99", "MM"})
        Dim workbook = NewSheet("Shaft", rows.ToArray())

        Using driver As New DialogDriver()
            ' Value 0 suppresses Fillet1 and Folder1. The read-only D2 row, in sheet row 5, gets
            ' the model's angle written back into D5 as 45.
            Call New SwxSelectionHandler(workbook).SetValuesOfSelectedSwxObjects()
            ' At least one dialog must appear during the run.
            Assert.NotEmpty(driver.Titles)
        End Using

        ' Confirms the run was in evaluation mode, the condition for the ten-row limit.
        Assert.Equal(Configuration.LocalSettings.LicenseModeEnum.Eval, main.Settings.LocalSettings.LicenseMode)
        Assert.Equal(0.025, DimensionValue(part, "D1@Boss-Extrude1"), 6)
        Assert.True(CType(CType(part, PartDoc).FeatureByName("Fillet1"), Feature).IsSuppressed())
        Assert.True(CType(CType(part, PartDoc).FeatureByName("Folder1"), Feature).IsSuppressed())
        Assert.Equal("45", CStr(workbook.Worksheets(1).Range("D5").Value))
        Assert.Equal(6, part.RebuildCount)
        Assert.Equal(0.005, DimensionValue(part, "D3@Boss-Extrude1"), 6)
    End Sub

    <Fact>
    Public Sub AppliesAssemblyRowsToComponents()
        Dim bolt = MakePart(_app, "Bolt")
        Dim nut = MakePart(_app, "Nut")
        Dim washer = MakePart(_app, "Washer")
        Dim washer2 = MakePart(_app, "Washer2")
        Dim asm = MakeAssembly(_app, bolt, nut, washer)
        Join(_app)
        ' One row per row type: a property of Bolt-1's model, Bolt-1's referenced configuration,
        ' Nut-1 suppressed by 0, Washer-1 replaced by the file washer2, and a Bolt dimension named
        ' with the ".Part" ending.
        Dim workbook = NewSheet("Asm",
            {"Material@Bolt-1", "SWSELPROPERTY", "Stahl"},
            {"Bolt-1@Asm", "SWSELCONFIGURATIONS", "Long"},
            {"Nut-1@Asm", "SWSELCOMPONENTS", "0"},
            {"Washer-1", "SWREPLACE", washer2},
            {"D1@Boss-Extrude1@Bolt.Part", "SWSELDIMENSIONS", "30", "MM"})

        Using New DialogDriver()
            Call New SwxSelectionHandler(workbook).SetValuesOfSelectedSwxObjects()
        End Using

        Dim components = CType(asm.GetComponents(True), Object()).Cast(Of Component2)().ToList()
        ' The replacement shows up as Washer2-1 in third place, and the order of the other
        ' components is unchanged.
        Assert.Equal({"Bolt-1", "Nut-1", "Washer2-1"}, components.Select(Function(c) c.Name2).ToArray())
        Assert.Equal("Stahl", SwxCommon.SwxCustomProperties.GetPropertyValueFromModel(components(0).GetModelDoc2(), "Material"))
        Assert.Equal("Long", components(0).ReferencedConfiguration)
        Assert.True(components(1).IsSuppressed())
        Assert.Equal(0.03, DimensionValue(components(0).GetModelDoc2(), "D1@Boss-Extrude1"), 6)
    End Sub

    ''' <summary>An assembly dimension row named as "D1@Feature@Component", without the ".Part" ending, reaches the component's dimension.</summary>
    <Fact>
    Public Sub AppliesAssemblyDimensionRowWithoutFileEnding()
        Dim asm = MakeAssembly(_app, MakePart(_app, "Peg"))
        Join(_app)
        Dim workbook = NewSheet("Asm", {"D1@Boss-Extrude1@Peg", "SWSELDIMENSIONS", "30", "MM"})
        Using New DialogDriver()
            Call New SwxSelectionHandler(workbook).SetValuesOfSelectedSwxObjects()
        End Using
        Dim peg = CType(CType(asm.GetComponents(True), Object())(0), Component2)
        Assert.Equal(0.03, DimensionValue(peg.GetModelDoc2(), "D1@Boss-Extrude1"), 6)
    End Sub

    ''' <summary>A dimension row of component "Part1" reaches Part1, not Part10 that comes first in the tree.</summary>
    <Fact>
    Public Sub AppliesAssemblyDimensionRowToComponentNotSharingItsPrefix()
        ' Part10 comes first in the tree and keeps 0.01, while Part1 gets 30 mm as 0.03, so the
        ' row is matched on the whole component name and not on a prefix.
        Dim asm = MakeAssembly(_app, MakePart(_app, "Part10"), MakePart(_app, "Part1"))
        Join(_app)
        Dim workbook = NewSheet("Asm", {"D1@Boss-Extrude1@Part1", "SWSELDIMENSIONS", "30", "MM"})
        Using New DialogDriver()
            Call New SwxSelectionHandler(workbook).SetValuesOfSelectedSwxObjects()
        End Using
        Dim components = CType(asm.GetComponents(True), Object()).Cast(Of Component2)().ToList()
        Assert.Equal(0.01, DimensionValue(components(0).GetModelDoc2(), "D1@Boss-Extrude1"), 6)
        Assert.Equal(0.03, DimensionValue(components(1).GetModelDoc2(), "D1@Boss-Extrude1"), 6)
    End Sub

    ''' <summary>The steps of RefreshModel's PerformRefresh: refresh the rows, apply them, keep the input values in the model.</summary>
    <Fact>
    Public Sub RefreshAppliesSheetAndStoresInputValues()
        Dim part = OpenPart("Pin")
        Join(_app)
        ' The value is the formula =Eingabe!B2 with B2 of the first worksheet set to 40, and the
        ' fifth worksheet lists B2 as an input cell.
        Dim workbook = NewSheet("Pin", {"D1@Boss-Extrude1", "SWSELDIMENSIONS", "=Eingabe!B2", "MM"})
        workbook.Worksheets(0).Range("B2").Value = 40
        workbook.Worksheets(4).Range("A2").Value = "B2"
        Using New DialogDriver()
            ' Refresh runs first and the rows are applied next; the input values are written to
            ' the model last. The value 40 reaches D1 as 0.04 and is kept in DPSMS_VAL_B2, a
            ' property name built from the cell address.
            Assert.True(New Refresher.PartSelectionStringRefresher().Refresh(workbook))
            Call New SwxSelectionHandler(workbook).SetValuesOfSelectedSwxObjects()
        End Using
        SwxCommon.SwxCustomProperties.WriteInputCellPropertiesToSwx(workbook)
        Assert.Equal(0.04, DimensionValue(part, "D1@Boss-Extrude1"), 6)
        Assert.Equal("40", SwxCommon.SwxCustomProperties.GetPropertyValueFromModel(part, "DPSMS_VAL_B2"))
    End Sub

    ''' <summary>
    ''' The sheet is saved and named in DPSMS_TYPE first. Writing 18 to B2 then drives D1 to 0.018,
    ''' and the saved Cover.msf holds 18 in B2.
    ''' </summary>
    <Fact>
    Public Sub WriteValuesToMacroSheetSavesAndAppliesSheet()
        Dim part = OpenPart("Cover")
        Dim main = Join(_app)
        NewSheet("Cover", {"D1@Boss-Extrude1", "SWSELDIMENSIONS", "=Eingabe!B2", "MM"}).Save()
        SwxCommon.SwxCustomProperties.WriteProperty(part, "DPSMS_TYPE", "Cover")
        Using New DialogDriver()
            main.WriteValuesToMacroSheet(New Dictionary(Of String, String) From {{"B2", "18"}})
        End Using
        Assert.Equal(0.018, DimensionValue(part, "D1@Boss-Extrude1"), 6)
        Dim saved = Factory.GetWorkbook(Path.Combine(main.Settings.GlobalSettings.SolrotiaMsWorkPath, "Cover.msf"))
        Assert.Equal("18", CStr(saved.Worksheets(0).Range("B2").Value))
    End Sub

    ''' <summary>A key that is no cell address fails the call, and the hidden admin window is closed all the same, so the admin window can be opened again.</summary>
    <Fact>
    Public Sub WriteValuesToMacroSheetWithBadAddressClosesAdminWindow()
        Dim part = OpenPart("Lid")
        Dim main = Join(_app)
        NewSheet("Lid", {"D1@Boss-Extrude1", "SWSELDIMENSIONS", "=Eingabe!B2", "MM"}).Save()
        SwxCommon.SwxCustomProperties.WriteProperty(part, "DPSMS_TYPE", "Lid")
        Using New DialogDriver()
            ' ThrowsAny accepts any exception type, because only the failure is checked, not its
            ' kind.
            Assert.ThrowsAny(Of Exception)(Sub() main.WriteValuesToMacroSheet(New Dictionary(Of String, String) From {{"no cell", "18"}}))
        End Using
        ' No ExcelAdmin form may remain open after the failed call.
        Assert.Empty(Application.OpenForms.OfType(Of ExcelAdmin)())
    End Sub

    ''' <summary>A changed sheet of its master model is offered for saving on closing, also when the stored component name differs in letter case only.</summary>
    <Fact>
    Public Sub ClosingOffersToSaveChangedSheetOfMasterNamedInOtherCase()
        Dim part = OpenPart("Flange")
        Join(_app)
        ' The stored name FLANGE differs from the part name Flange only in letter case.
        SwxCommon.SwxCustomProperties.WriteProperty(part, "DPSMS_COMPNAME", "FLANGE")
        Using view As New WorkbookView With {.ActiveWorkbook = NewSheet("Flange")}
            ' Changing one cell is what makes the sheet count as modified.
            view.ActiveWorkbook.Worksheets(0).Range("B2").Value = 1
            Assert.Equal(MacroSheetSaveInfo.MacroSheetWasModified, MacroSheetSaver.GetSaveInfoForClosingMacroSheet(view))
        End Using
    End Sub

    ''' <summary>
    ''' Adding the selected cell C4 in the input cells dialog appends it after the listed B2. Show
    ''' and DoEvents let the dialog's form events run before the buttons are clicked.
    ''' </summary>
    <Fact>
    Public Sub WritableCellsDialogStoresChosenInputCells()
        OpenPart("Clip")
        Join(_app)
        Dim workbook = NewSheet("Clip")
        workbook.Worksheets(4).Range("A2").Value = "B2"
        Using view As New WorkbookView With {.ActiveWorkbook = workbook}, dialog As New WritableCellsDialog(view)
            dialog.Show()
            Application.DoEvents()
            workbook.Worksheets(0).Range("C4").Select()
            dialog.btnAddCell.PerformClick()
            dialog.btnOK.PerformClick()
        End Using
        ' Appending "" turns an empty cell's Nothing into "", so A4 checks that nothing was added
        ' after C4.
        Assert.Equal({"B2", "C4", ""}, {"A2", "A3", "A4"}.Select(Function(c) CStr(workbook.Worksheets(4).Range(c).Value) & "").ToArray())
    End Sub

    ''' <summary>Removing an entry chosen by keyboard clears the fill of that entry's cell, not the fill of the active cell.</summary>
    <Fact>
    Public Sub WritableCellsDialogClearsFillOfRemovedEntry()
        OpenPart("Tab")
        Join(_app)
        Dim workbook = NewSheet("Tab")
        workbook.Worksheets(4).Range("A2").Value = "B2"
        Dim cells = workbook.Worksheets(0).Cells
        ' Both cells start green; after the B2 entry is removed while C4 is active, only B2 must
        ' lose its fill.
        cells("B2").Interior.Color = Colors.LawnGreen
        cells("C4").Interior.Color = Colors.LawnGreen
        Using view As New WorkbookView With {.ActiveWorkbook = workbook}, dialog As New WritableCellsDialog(view)
            dialog.Show()
            Application.DoEvents()
            cells("C4").Select()
            ' Index 0 is the B2 entry listed in the fifth worksheet.
            dialog.lbxCells.SelectedIndex = 0
            dialog.btnRemoveCell.PerformClick()
        End Using
        Assert.NotEqual(Colors.LawnGreen, cells("B2").Interior.Color)
        Assert.Equal(Colors.LawnGreen, cells("C4").Interior.Color)
    End Sub
End Class
