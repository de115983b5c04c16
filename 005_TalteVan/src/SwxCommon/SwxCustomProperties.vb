Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SpreadsheetGear
Imports TalteVan.MacroSheet

Namespace SwxCommon
''' <summary>
''' Custom properties of SolidWorks models as the macro sheets use them: the link to the sheet
''' (DPSMS_TYPE, DPSMS_COMPNAME), the values of the sheet's input cells (DPSMS_VAL_&lt;cell&gt;) and
''' the parameter table, which also gives the size of the user window (X, Y).
''' </summary>
Public NotInheritable Class SwxCustomProperties
    Private Sub New()
    End Sub

    ''' <summary>Width of the user window (parameter "Width" of the parameter table).</summary>
    Public Shared Property X As Integer = 565
    ''' <summary>Height of the user window (parameter "Height" of the parameter table).</summary>
    Public Shared Property Y As Integer = 406

    ''' <summary>Worksheet of the parameter table: names in column A, values in column B, from row 2.</summary>
    Public Const ParameterSheetIndex As Integer = 3
    ''' <summary>Worksheet listing the writable input cells of sheet 0 in column A, from row 2.</summary>
    Public Const InputCellsSheetIndex As Integer = 4

    ''' <summary>The value of a general custom property of the model; "" when it or the model is missing.</summary>
    Public Shared Function GetPropertyValueFromModel(model As ModelDoc2, propertyName As String) As String
        If model Is Nothing Then Return ""
        Dim value As String = ""
        Dim resolved As String = ""
        If model.Extension.CustomPropertyManager("").Get4(propertyName, False, value, resolved) Then
            Return If(resolved, "")
        End If
        Return ""
    End Function

    ''' <summary>The value of a custom property of the active model.</summary>
    Public Shared Function GetMacroSheetProperty(propertyName As String) As String
        Return GetPropertyValueFromModel(MacroSheetMain.GetInstance().GetActiveModelDoc(), propertyName)
    End Function

    ''' <summary>Sets a general text property of the model, adding it when it is missing.</summary>
    Public Shared Sub WriteProperty(model As ModelDoc2, propertyName As String, value As String)
        If model Is Nothing Then Return
        Dim manager = model.Extension.CustomPropertyManager("")
        manager.Add2(propertyName, swCustomInfoType_e.swCustomInfoText, value)
        manager.Set(propertyName, value)
    End Sub

    ''' <summary>True when the path lies in one of the folders of the IgnorePaths setting.</summary>
    Public Shared Function PathIsOnIgnoreList(path As String) As Boolean
        If String.IsNullOrEmpty(path) Then Return False
        For Each ignored In MacroSheetMain.GetInstance().Settings.GlobalSettings.IgnorePaths.Split(";"c)
            If ignored.Trim().Length > 0 AndAlso path.StartsWith(ignored.Trim(), StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>The writable input cells listed in the sheet (for example "B3"), up to the first empty entry.</summary>
    Public Shared Function GetInputCells(workbook As IWorkbook) As List(Of String)
        Dim cells As New List(Of String)
        Dim row = 2
        Dim list = workbook.Worksheets(InputCellsSheetIndex)
        While Not String.IsNullOrEmpty(CStr(list.Range("A" & row).Value))
            cells.Add(CStr(list.Range("A" & row).Value))
            row += 1
        End While
        Return cells
    End Function

    ''' <summary>
    ''' Stores the values of the input cells in the active model (DPSMS_VAL_&lt;cell&gt;), so the
    ''' model keeps its own values of a sheet that several models share.
    ''' </summary>
    Public Shared Sub WriteInputCellPropertiesToSwx(workbook As IWorkbook)
        Dim model = MacroSheetMain.GetInstance().GetActiveModelDoc()
        workbook.WorkbookSet.GetLock()
        Try
            For Each cell In GetInputCells(workbook)
                WriteProperty(model, MacroSheetConstants.PropertySolrotiaMsVal & cell, CStr(workbook.Worksheets(0).Range(cell).Value))
            Next
        Finally
            workbook.WorkbookSet.ReleaseLock()
        End Try
    End Sub

    ''' <summary>
    ''' After loading: the active model's stored input values go back into the input cells, the
    ''' parameter table's values into the model's custom properties; its "Width" and "Height" give
    ''' the size of the user window.
    ''' </summary>
    Public Shared Sub WriteParameterTableValuesToModelDoc(workbook As IWorkbook)
        Dim model = MacroSheetMain.GetInstance().GetActiveModelDoc()
        workbook.WorkbookSet.GetLock()
        Try
            For Each cell In GetInputCells(workbook)
                Dim stored = GetPropertyValueFromModel(model, MacroSheetConstants.PropertySolrotiaMsVal & cell)
                If stored.Length > 0 Then workbook.Worksheets(0).Range(cell).Value = stored
            Next
            Dim parameters = workbook.Worksheets(ParameterSheetIndex)
            Dim row = 2
            While Not String.IsNullOrEmpty(CStr(parameters.Range("A" & row).Value))
                Dim name = CStr(parameters.Range("A" & row).Value)
                Dim value = CStr(parameters.Range("B" & row).Value)
                Select Case name.ToUpperInvariant()
                    Case "WIDTH"
                        X = CInt(Val(value))
                    Case "HEIGHT"
                        Y = CInt(Val(value))
                    Case Else
                        WriteProperty(model, name, value)
                End Select
                row += 1
            End While
        Finally
            workbook.WorkbookSet.ReleaseLock()
        End Try
    End Sub

    ''' <summary>True when the active model is the one the sheet was made for (DPSMS_COMPNAME is its root component).</summary>
    Public Shared Function IsSolrotiaMsCompnameAndRootCompSame() As Boolean
        Dim model = MacroSheetMain.GetInstance().GetActiveModelDoc()
        If model Is Nothing Then Return False
        Dim rootComponent As Component2 = model.ConfigurationManager.ActiveConfiguration.GetRootComponent3(True)
        Return rootComponent IsNot Nothing AndAlso String.Compare(GetPropertyValueFromModel(model, MacroSheetConstants.PropertySolrotiaMsCompname), rootComponent.Name2, True) = 0
    End Function
End Class
End Namespace
