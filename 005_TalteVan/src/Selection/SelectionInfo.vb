Imports System.Collections.ObjectModel
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace Selection
''' <summary>
''' What is selected in a model: per selected item its select type, the object and the component it
''' belongs to, each read only when its flag is asked for.
''' </summary>
Public Class SelectionInfo
    <Flags>
    Public Enum GetPropertyFlag
        SelectType = 1
        [Object] = 2
        Component = 4
    End Enum

    Private _typeOfSelectedObject As swSelectType_e = swSelectType_e.swSelNOTHING
    Private _selectedObject As Object
    Private _component As Component2

    Public ReadOnly Property TypeOfSelectedObject As swSelectType_e
        Get
            Return _typeOfSelectedObject
        End Get
    End Property

    Public ReadOnly Property SelectedObject As Object
        Get
            Return _selectedObject
        End Get
    End Property

    Public ReadOnly Property Component As Component2
        Get
            Return _component
        End Get
    End Property

    ''' <summary>The selected items of the model, in selection order; empty when no model is given.</summary>
    Public Shared Function GetSelectionInfos(model As ModelDoc2, flags As GetPropertyFlag) As ReadOnlyCollection(Of SelectionInfo)
        Dim infos As New List(Of SelectionInfo)
        If model IsNot Nothing Then
            Dim selectionManager As SelectionMgr = model.SelectionManager
            For index = 1 To selectionManager.GetSelectedObjectCount2(-1)
                Dim info As New SelectionInfo
                If (flags And GetPropertyFlag.SelectType) <> 0 Then info._typeOfSelectedObject = CType(selectionManager.GetSelectedObjectType3(index, -1), swSelectType_e)
                If (flags And GetPropertyFlag.Object) <> 0 Then info._selectedObject = selectionManager.GetSelectedObject6(index, -1)
                If (flags And GetPropertyFlag.Component) <> 0 Then info._component = selectionManager.GetSelectedObjectsComponent3(index, -1)
                infos.Add(info)
            Next
        End If
        Return New ReadOnlyCollection(Of SelectionInfo)(infos)
    End Function
End Class
End Namespace
