Imports System.IO
Imports System.Windows.Forms
Imports SolidWorks.Interop.sldworks
Imports TalteVan.Forms
Imports TalteVan.MacroSheet

''' <summary>
''' Does what SolidWorks and the add-in's host do for 005: makes a part on the stand-in SolidWorks,
''' gives it a macro sheet whose row drives the part's D1 from input cell B2, joins the add-in to
''' SolidWorks and runs the public call WriteValuesToMacroSheet (or, with "ui", the admin window),
''' then prints the model's state. Without a licence the evaluation notice shows: click OK.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim dir = Path.Combine(Path.GetTempPath(), "SolidWorksHost")
        Dim app As New SldWorks()
        Dim part As ModelDoc2 = app.NewDocument("part.prtdot", 0, 0, 0)
        part.AddFeature("Boss-Extrude1", "Extrusion").AddDimension("D1", 0.01)
        Directory.CreateDirectory(dir)
        part.Extension.SaveAs(Path.Combine(dir, "Bracket.sldprt"), 0, 1, Nothing, 0, 0)

        Dim main = MacroSheetMain.GetInstance()
        main.SetSwApp(app)
        main.InitLogHelper()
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
            main.RunAdminUi()
            Application.Run(Application.OpenForms.OfType(Of ExcelAdmin)().First())
        Else
            main.WriteValuesToMacroSheet(New Dictionary(Of String, String) From {{"B2", If(args.FirstOrDefault(), "30")}})
        End If

        Dim d1 As Dimension = part.Parameter("D1@Boss-Extrude1")
        Console.WriteLine("D1@Boss-Extrude1 = {0} mm", d1.GetSystemValue3(1, Nothing)(0) * 1000)
        Console.WriteLine("DPSMS_TYPE = {0}, DPSMS_VAL_B2 = {1}", TalteVan.SwxCommon.SwxCustomProperties.GetPropertyValueFromModel(part, "DPSMS_TYPE"),
                          TalteVan.SwxCommon.SwxCustomProperties.GetPropertyValueFromModel(part, "DPSMS_VAL_B2"))
    End Sub
End Module
