Imports System.IO
Imports SolidWorks.Interop.sldworks
Imports SpreadsheetGear
Imports TalteVan.MacroSheet
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Models on the stand-in SolidWorks, the add-in joined to it as the add-in host does, and sheets from the master template.</summary>
Friend Module Fixture
    Friend ReadOnly Property Dir As String = Path.Combine(Path.GetTempPath(), "TalteVanTests", Guid.NewGuid().ToString("N"))

    ''' <summary>A part "name" with Boss-Extrude1 (D1 10 mm, D2 45°, D3 5 mm), Sketch1, Fillet1, Folder1 and configurations Default and Long.</summary>
    Friend Function MakePart(app As SldWorks, name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional folder As String = Nothing) As String
        Dim part As ModelDoc2 = app.NewDocument("part.prtdot", 0, 0, 0)
        Dim extrude = part.AddFeature("Boss-Extrude1", "Extrusion")
        extrude.AddDimension("D1", 0.01)
        extrude.AddDimension("D2", Math.PI / 4, True)
        extrude.AddDimension("D3", 0.005)
        part.AddFeature("Sketch1", "ProfileFeature")
        part.AddFeature("Fillet1", "Fillet")
        part.AddFeature("Folder1", "FtrFolder")
        part.AddConfiguration("Long")
        If properties IsNot Nothing Then
            For Each p In properties
                part.Extension.CustomPropertyManager("").Add2(p.Key, 30, p.Value)
            Next
        End If
        Dim filePath = Path.Combine(If(folder, Dir), name & ".sldprt")
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        part.Extension.SaveAs(filePath, 0, 1, Nothing, 0, 0)
        app.CloseDoc(filePath)
        Return filePath
    End Function

    ''' <summary>An assembly "Asm" of the given saved parts, left open and active.</summary>
    Friend Function MakeAssembly(app As SldWorks, ParamArray partPaths As String()) As AssemblyDoc
        Dim asm As AssemblyDoc = app.NewDocument("asm.asmdot", 0, 0, 0)
        For Each p In partPaths
            asm.AddComponent5(p, 0, "", False, "", 0, 0, 0)
        Next
        asm.Extension.SaveAs(Path.Combine(Dir, "Asm.sldasm"), 0, 1, Nothing, 0, 0)
        Return asm
    End Function

    ''' <summary>Joins the add-in to the stand-in SolidWorks and points its work folder at the test folder.</summary>
    Friend Function Join(app As SldWorks) As MacroSheetMain
        MacroSheetMain.GetInstance().DestroyInstance()
        Dim main = MacroSheetMain.GetInstance()
        main.SetSwApp(app)
        main.Settings.GlobalSettings.SolrotiaMsWorkPath = Path.Combine(Dir, "MacroSheets")
        Directory.CreateDirectory(main.Settings.GlobalSettings.SolrotiaMsWorkPath)
        main.GetActiveModelDoc()
        Return main
    End Function

    ''' <summary>A copy of the master template in the work folder with the given variables rows (name, type, value, unit) from row 2.</summary>
    Friend Function NewSheet(name As String, ParamArray rows As String()()) As IWorkbook
        Dim main = MacroSheetMain.GetInstance()
        Dim sheetPath = Path.Combine(main.Settings.GlobalSettings.SolrotiaMsWorkPath, name & ".msf")
        File.Copy(Path.Combine(My.Application.Info.DirectoryPath, "Templates", main.Settings.GlobalSettings.MasterSheetFileName), sheetPath, True)
        Dim workbook = Factory.GetWorkbook(sheetPath, Globalization.CultureInfo.CurrentCulture)
        For i = 0 To rows.Length - 1
            Dim cells = workbook.Worksheets(1).Cells
            cells("A" & i + 2).Value = rows(i)(0)
            cells("B" & i + 2).Value = rows(i)(1)
            cells("C" & i + 2).Formula = rows(i)(2)
            If rows(i).Length > 3 Then cells("E" & i + 2).Value = rows(i)(3)
        Next
        Return workbook
    End Function
End Module

''' <summary>
''' Answers the modal windows the add-in opens (message boxes, the registration screen, input
''' boxes) as a user would, from a timer of the test's thread.
''' </summary>
Friend NotInheritable Class DialogDriver
    Implements IDisposable

    Private ReadOnly _timer As New Timer With {.Interval = 50}
    Private ReadOnly _answer As Func(Of Form, DialogResult)
    Friend ReadOnly Titles As New List(Of String)

    Friend Sub New(Optional answer As Func(Of Form, DialogResult) = Nothing)
        _answer = If(answer, Function(f) DialogResult.Cancel)
        AddHandler _timer.Tick, AddressOf Tick
        _timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.Visible).ToList()
            Titles.Add(form.Text)
            form.DialogResult = _answer(form)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class
