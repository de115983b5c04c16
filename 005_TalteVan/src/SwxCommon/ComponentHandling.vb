Imports SolidWorks.Interop.sldworks
Imports TalteVan.MacroSheet

Namespace SwxCommon
''' <summary>Component data that the macro sheets keep in the models.</summary>
Public NotInheritable Class ComponentHandling
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Marks the active model as the master of its sheet: DPSMS_COMPNAME becomes the name of its
    ''' root component.
    ''' </summary>
    Public Shared Sub WriteComponentNamesInSwxProperties()
        Dim model = MacroSheetMain.GetInstance().GetActiveModelDoc()
        If model Is Nothing Then Return
        Dim rootComponent As Component2 = model.ConfigurationManager.ActiveConfiguration.GetRootComponent3(True)
        If rootComponent IsNot Nothing Then
            SwxCustomProperties.WriteProperty(model, MacroSheetConstants.PropertySolrotiaMsCompname, rootComponent.Name2)
        End If
    End Sub
End Class
End Namespace
