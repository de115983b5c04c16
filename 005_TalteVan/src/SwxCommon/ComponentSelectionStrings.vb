Imports SolidWorks.Interop.sldworks
Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.IO
Imports TalteVan.Selection

Namespace SwxCommon.ComponentSelectionStrings
''' <summary>Gives the select-by-id string of the component a sheet row refers to.</summary>
Public Interface IComponentSelectionString
    Function GetComponentSelectionStringFromDataRow(dataRow As MacroSheetDataRow) As String
End Interface

''' <summary>
''' In an assembly: the component part of the row's name ("Prop@Part1-1" for properties,
''' "Feature@Part1-1@Asm" for features, the component of a dimension, else the name itself), with
''' a position ("*2") turned into the component at that place of the tree, as "Part1-1@Asm".
''' </summary>
Public Class AssemblyComponentSelectionString
    Implements IComponentSelectionString

    Private ReadOnly _rootNode As TreeControlItem

    Public Sub New(rootNode As TreeControlItem)
        _rootNode = rootNode
    End Sub

    Public Function GetComponentSelectionStringFromDataRow(dataRow As MacroSheetDataRow) As String Implements IComponentSelectionString.GetComponentSelectionStringFromDataRow
        Dim model = MacroSheetMain.GetInstance().GetActiveModelDoc()
        Dim assemblyName = System.IO.Path.GetFileNameWithoutExtension(model.GetPathName())
        Dim parts = dataRow.ObjectName.Split("@"c)
        Dim componentName As String
        Select Case dataRow.ObjectType.ToUpper()
            Case MacroSheetConstants.MsSelectionTypeProperty
                componentName = If(parts.Length > 1, dataRow.ObjectName.Substring(parts(0).Length + 1), "")
            Case MacroSheetConstants.MsSelectionTypeDimension, MacroSheetConstants.MsSelectionTypeReadOnlyDimension
                Dim element = "", feature = "", component = ""
                SwxElemementSelector.GetInstanceToHighlight(element, feature, component, dataRow.ObjectName)
                Dim selectionString = ""
                SwxElemementSelector.GetMatchingComponentNameWithInstanceNumber(model, component, selectionString)
                Return selectionString
            Case MacroSheetConstants.MsSelectionTypeSketch, MacroSheetConstants.MsSelectionTypeSketches,
                 MacroSheetConstants.MsSelectionTypeBodyFeature, MacroSheetConstants.MsSelectionTypeBodyFeatures,
                 MacroSheetConstants.MsSelectionTypeFeatureFolder, MacroSheetConstants.MsSelectionTypeSelFeatureFolder,
                 MacroSheetConstants.MsSelectionTypeCompPattern, MacroSheetConstants.MsSelectionTypeMates
                componentName = If(parts.Length > 2, parts(1), "")
            Case Else
                componentName = dataRow.ObjectName
        End Select
        If componentName.Length = 0 Then Return ""
        componentName = SwxElemementSelector.GetMatchingComponentNameWithInstanceNumberFromPositionSelString(model, componentName, _rootNode)
        If Not componentName.Contains("@") Then componentName &= "@" & assemblyName
        Return componentName
    End Function
End Class

''' <summary>A part has no components: the row's name after its first "@", or the name itself.</summary>
Public Class PartComponentSelectionString
    Implements IComponentSelectionString

    Public Function GetComponentSelectionStringFromDataRow(dataRow As MacroSheetDataRow) As String Implements IComponentSelectionString.GetComponentSelectionStringFromDataRow
        Dim at = dataRow.ObjectName.IndexOf("@"c)
        Return If(at >= 0, dataRow.ObjectName.Substring(at + 1), dataRow.ObjectName)
    End Function
End Class
End Namespace
