' Builds a tree view of the active assembly's component hierarchy. One shared instance keeps the
' tree view. GetMacroSheets creates a node for the root component, and only for assemblies adds it
' and then recursively adds a node for each child component. Each node shows the model's file name
' without its extension, is keyed by the component name, and carries the component and its
' DPSMS_TYPE property value in its Tag.
Imports System.IO
Imports SolidWorks.Interop.swconst
Imports SwCommon = TalteVan.SwxCommon
Imports TalteVan.Helper

Namespace MacroSheet
Friend NotInheritable Class MacroSheets

    'create a singleton
    Private Shared _instance As MacroSheets = Nothing

    Private ReadOnly _tv As TreeView

    Private Sub New(tv As TreeView)
        _tv = tv
    End Sub

    ''' <summary>
    ''' After the first call, the tree view passed in is ignored and the instance keeps the first
    ''' one.
    ''' </summary>
    Friend Shared Function GetInstance(tv As TreeView) As MacroSheets
        If _instance Is Nothing Then
            _instance = New MacroSheets(tv)
        End If
        Return _instance
    End Function

    Friend Sub GetMacroSheets()
        Dim rootNode As TreeNode = CreateTreeNodeForComponent(MacroSheetMain.GetInstance().GetActiveModelDoc().ConfigurationManager.ActiveConfiguration.GetRootComponent3(False))

        If MacroSheetMain.GetInstance().ActiveDocumentType = swDocumentTypes_e.swDocASSEMBLY Then
            _tv.Nodes.Add(rootNode)
            PopulateTreeView(rootNode)
        End If
    End Sub

    Private Sub PopulateTreeView(parentNode As TreeNode)
        ' Tag(0) is the component stored by CreateTreeNodeForComponent, and GetChildren returns an
        ' array that UBound bounds.
        Dim childComponents As Object = CType(parentNode.Tag(0), SolidWorks.Interop.sldworks.Component2).GetChildren

        For i As Integer = 0 To UBound(childComponents)
            Dim childComp As SolidWorks.Interop.sldworks.Component2 = TryCast(childComponents(i), SolidWorks.Interop.sldworks.Component2)

            ' TryCast turns any entry that is not a component into Nothing, and such entries are
            ' skipped.
            If childComp IsNot Nothing Then
                Dim childNode As TreeNode = CreateTreeNodeForComponent(childComp)
                parentNode.Nodes.Add(childNode)
                PopulateTreeView(childNode)
            End If
        Next i
    End Sub

    Private Shared Function CreateTreeNodeForComponent(comp As SolidWorks.Interop.sldworks.Component2) As TreeNode
        Dim childFileName = Path.GetFileNameWithoutExtension(CType(comp.GetModelDoc2(), SolidWorks.Interop.sldworks.ModelDoc2).GetPathName())
        Dim nodeKey As String = comp.Name2
        Dim msType As String = SwCommon.SwxCustomProperties.GetPropertyValueFromModel(comp.GetModelDoc2(), MacroSheetConstants.PropertySolrotiaMsType)

        Return New TreeNode(childFileName) With {
            .Name = nodeKey,
            .Tag = {comp, msType}
        }
    End Function
End Class
End Namespace
