' Creates a macro sheet for the active model by copying the master template into the work
' directory under a name the user enters. The copy is then loaded into the given workbook view,
' and the name is stored in the model's DPSMS_TYPE property. CreateNewSheet asks for confirmation
' when the model already has a type. CreateNewSheetHelper repeats the name prompt until a copy
' succeeds, the template is missing or the user cancels.
Imports System.IO
Imports SpreadsheetGear.Windows.Forms
Imports TalteVan.MacroSheet.IO
Imports TalteVan.SwxCommon.SwxCustomProperties
Imports System.Windows.Forms
Imports TalteVan.Configuration
Imports TalteVan.My.Resources.Languages

Namespace MacroSheet.IO
Friend NotInheritable Class MacroSheetCreator
    Private Sub New()
        ' This class cannot be instantiated.
    End Sub

    Friend Shared Function CreateNewSheet(ByVal theWorkbookView As WorkbookView) As Boolean
        Dim createNewMacroSheetSuccess = False
        ' Templates are read from a folder beside the application's executable.
        Dim templatePath As String = Path.Combine(My.Application.Info.DirectoryPath, "Templates")
        Dim workPath = MacroSheetMain.GetInstance().Settings.GlobalSettings.SolrotiaMsWorkPath
        ' An empty DPSMS_TYPE means the model is not yet tied to a sheet, so no confirmation is
        ' asked. Otherwise a No answer leaves the result False.
        If GetMacroSheetProperty("DPSMS_TYPE").Length = 0 Then
            createNewMacroSheetSuccess = CreateNewSheetHelper(workPath, templatePath, theWorkbookView)
        Else
            If MessageBox.Show(Language.Info_CurrentAssyAlreadyDriven, Language.Info_CurrentAssyAlreadyDriven_Header,
                               MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                createNewMacroSheetSuccess = CreateNewSheetHelper(workPath, templatePath, theWorkbookView)
            End If
        End If
        Return createNewMacroSheetSuccess
    End Function

    Private Shared Function CreateNewSheetHelper(ByVal workPath As String, ByVal templatePath As String, ByVal theWorkbookView As WorkbookView) As Boolean
        Dim macroSheetTypeName = ""
        While True
            ' Rebuilt on each pass, so the prompt always sees the current sheet names in the work
            ' path.
            Dim existingMacroSheets = Directory.GetFiles(workPath, "*" & MacroSheetMain.GetInstance().Settings.GlobalSettings.ExcelExtension, SearchOption.TopDirectoryOnly).Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToList()
            Dim input = SolrotiaInputBox.Show("TalteVan", Language.TextnputExcelFileName, macroSheetTypeName, existingMacroSheets)
            If input.Cancel Then Return False

            ' Stored before validation, so a rejected name is offered again as the default on the
            ' next prompt.
            macroSheetTypeName = input.Input
            ' An empty name only shows a message and repeats the prompt; it does not end the loop.
            If String.IsNullOrEmpty(input.Input) Then
                MsgBox("Bitte geben Sie einen Namen ein")
                Continue While
            End If

            Dim masterSheetFileName = MacroSheetMain.GetInstance().Settings.GlobalSettings.MasterSheetFileName

            Dim macroSheetToCopy = New FileInfo(Path.Combine(templatePath, masterSheetFileName))
            Dim newMacroSheetPath = Path.Combine(workPath, macroSheetTypeName & MacroSheetMain.GetInstance().Settings.GlobalSettings.ExcelExtension)
            ' An existing file is never overwritten: the user sees the current sheet names and is
            ' asked again.
            If New FileInfo(newMacroSheetPath).Exists() = False Then
                If macroSheetToCopy.Exists Then
                    macroSheetToCopy.CopyTo(newMacroSheetPath)
                    If newMacroSheetPath.StartsWith("#"C, StringComparison.OrdinalIgnoreCase) Then
                        AppConfig.SetFileAccess(newMacroSheetPath)
                    End If
                    ' The previous sheet is closed before the new workbook replaces it in the same
                    ' view.
                    MacroSheetBasics.CloseActiveSheet(theWorkbookView)
                    theWorkbookView.ActiveWorkbook = SpreadsheetGear.Factory.GetWorkbook(newMacroSheetPath,
                                                                                         Globalization.CultureInfo.
                                                                                             CurrentCulture)
                    ' Written only after the copy and load succeed, so an exception from either
                    ' leaves the model's type unchanged.
                    WriteProperty(MacroSheetMain.GetInstance().GetActiveModelDoc(), "DPSMS_TYPE", macroSheetTypeName)
                    Return True
                Else
                    MessageBox.Show(Language.TextMacroSheetNotExisting, Language.TextMacroSheetNotExisting_Header, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            Else
                Dim existingFiles = ""
                Dim macroSheetFiles = Directory.GetFiles(workPath, "*" & MacroSheetMain.GetInstance().Settings.GlobalSettings.ExcelExtension, SearchOption.TopDirectoryOnly)
                If macroSheetFiles.Length > 0 Then
                    ' Names are joined without their extension, so sheets A and B are listed as
                    ' "A, B".
                    existingFiles = Join(macroSheetFiles.[Select](Function(f) Path.GetFileNameWithoutExtension(f)).ToArray(), ", ")
                End If
                MessageBox.Show(String.Format(Language.TextFileAlreadyExists, existingFiles), Language.TextFileAlreadyExists_Header, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End While
    End Function
End Class
End Namespace
