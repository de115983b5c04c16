' Turns an object selected in SolidWorks into a MacroSheetDataRow. The part getter builds every
' feature row through one helper, and the assembly getter inherits it. The assembly getter only
' changes how a feature is named and adds component rows. The dialogs ask the user how a dimension
' or component is to be captured, and their answers become the getOption arguments of the getters.
Imports SolidWorks.Interop.sldworks
Imports TalteVan.Forms
Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.IO

Namespace SwxObjectDataGetters
''' <summary>Turns a selected model object into a new sheet row (name, type, current value, unit).</summary>
Public Interface ISwxObjectDataGetter
    Function GetSketchData(selectedObject As Object) As MacroSheetDataRow
    ''' <summary>
    ''' getOption decides whether the sheet drives the value or only reads it.
    ''' </summary>
    Function GetDimensionData(selectedObject As Object, getOption As DialogEnums.DimensionOptionsEnum) As MacroSheetDataRow
    Function GetComponentData(selectedObject As Object, getOption As DialogEnums.ComponentOptionsEnum) As MacroSheetDataRow
    Function GetBodyFeatureData(selectedObject As Object) As MacroSheetDataRow
    Function GetFeatureFolderData(selectedObject As Object, getOption As DialogEnums.FeatureFolderOptionsEnum) As MacroSheetDataRow
End Interface

''' <summary>
''' Rows for a part. Suppression values are "1" (active) and "0" (suppressed); a dimension's
''' value is written in its unit (millimetres or degrees), as the setters read it back.
''' </summary>
Public Class SwxPartObjectDataGetter
    Implements ISwxObjectDataGetter

    ''' <summary>The name under which a feature of the selection is written; in a part its own name.</summary>
    Protected Overridable Function FeatureName(feature As Feature) As String
        Return feature.Name
    End Function

    Private Function FeatureRow(selectedObject As Object, objectType As String) As MacroSheetDataRow
        Dim feature = CType(selectedObject, Feature)
        ' The cast throws when the selection is not a Feature. The value is "0" for a suppressed
        ' feature and "1" otherwise.
        Return New MacroSheetDataRow(0, FeatureName(feature), objectType, If(feature.IsSuppressed(), "0", "1"))
    End Function

    Public Function GetSketchData(selectedObject As Object) As MacroSheetDataRow Implements ISwxObjectDataGetter.GetSketchData
        Return FeatureRow(selectedObject, MacroSheetConstants.MsSelectionTypeSketch)
    End Function

    Public Function GetBodyFeatureData(selectedObject As Object) As MacroSheetDataRow Implements ISwxObjectDataGetter.GetBodyFeatureData
        Return FeatureRow(selectedObject, MacroSheetConstants.MsSelectionTypeBodyFeature)
    End Function

    Public Function GetFeatureFolderData(selectedObject As Object, getOption As DialogEnums.FeatureFolderOptionsEnum) As MacroSheetDataRow Implements ISwxObjectDataGetter.GetFeatureFolderData
        ' The folder option has no effect here: every folder row gets the selected-feature-folder
        ' type.
        Return FeatureRow(selectedObject, MacroSheetConstants.MsSelectionTypeSelFeatureFolder)
    End Function

    Public Function GetDimensionData(selectedObject As Object, getOption As DialogEnums.DimensionOptionsEnum) As MacroSheetDataRow Implements ISwxObjectDataGetter.GetDimensionData
        ' Only the first Dimension of the display dimension (index 0) is read.
        Dim dimension = CType(selectedObject, IDisplayDimension).GetDimension2(0)
        ' GetSystemValue3 returns one value per requested configuration, and with
        ' swThisConfiguration element 0 is the active configuration's value. It comes in system
        ' units, metres or radians.
        Dim systemValue As Double = dimension.GetSystemValue3(SolidWorks.Interop.swconst.swInConfigurationOpts_e.swThisConfiguration, Nothing)(0)
        Dim row As New MacroSheetDataRow With {.ObjectName = dimension.FullName}
        ' An angular dimension of 0.5235988 rad becomes 30 degrees. Every other type is treated as
        ' a length, so 0.0254 m becomes 25.4 mm.
        If dimension.GetType() = SolidWorks.Interop.swconst.swDimensionParamType_e.swDimensionParamTypeDoubleAngular Then
            row.ObjectValueType = My.Resources.Languages.Language.ObjectValueTypeDegree
            systemValue = systemValue * 180.0 / Math.PI
        Else
            row.ObjectValueType = My.Resources.Languages.Language.ObjectValueTypeMillimeter
            systemValue *= 1000.0
        End If
        ' Rounds to four decimals, so 25.40000001 gives 25.4. CStr formats with the current
        ' culture, so the decimal separator follows the user's settings.
        Dim value = CStr(Math.Round(systemValue, 4))
        ' A read-only dimension fills ObjectReadOnlyValue and a controlled one fills ObjectValue.
        ' The other field keeps its default.
        If getOption = DialogEnums.DimensionOptionsEnum.ReadDimension Then
            row.ObjectType = MacroSheetConstants.MsSelectionTypeReadOnlyDimension
            row.ObjectReadOnlyValue = value
        Else
            row.ObjectType = MacroSheetConstants.MsSelectionTypeDimension
            row.ObjectValue = value
        End If
        Return row
    End Function

    ''' <summary>A part has no components to capture.</summary>
    Public Overridable Function GetComponentData(selectedObject As Object, getOption As DialogEnums.ComponentOptionsEnum) As MacroSheetDataRow Implements ISwxObjectDataGetter.GetComponentData
        ' Callers receive Nothing when they capture a component in a part.
        Return Nothing
    End Function
End Class

''' <summary>
''' Rows for an assembly: a feature of a component is written as "Feature@Component-1@Assembly";
''' a component row controls its suppression, visibility, configuration or replacement.
''' </summary>
Public Class SwxAssemblyObjectDataGetter
    Inherits SwxPartObjectDataGetter

    Protected Overrides Function FeatureName(feature As Feature) As String
        ' The component comes from the first selected item, not from the feature passed in.
        Dim component = MacroSheetMain.GetInstance().GetActiveSelectionMan().GetSelectedObjectsComponent3(1, -1)
        ' A feature of the assembly itself, with no component, keeps its plain name.
        If component Is Nothing Then Return feature.Name
        ' For example, Boss-Extrude1 of Part1-1 in Asm1.SLDASM becomes
        ' "Boss-Extrude1@Part1-1@Asm1".
        Return feature.Name & "@" & component.Name2 & "@" & System.IO.Path.GetFileNameWithoutExtension(MacroSheetMain.GetInstance().GetActiveModelDoc().GetPathName())
    End Function

    Public Overrides Function GetComponentData(selectedObject As Object, getOption As DialogEnums.ComponentOptionsEnum) As MacroSheetDataRow
        Dim component = CType(selectedObject, Component2)
        Select Case getOption
            Case DialogEnums.ComponentOptionsEnum.ControlComponentVisibility
                ' The value is "1" when the component is visible and "0" when it is hidden.
                Return New MacroSheetDataRow(0, component.GetSelectByIDString(), MacroSheetConstants.MsSelectionTypeHideComponent, If(component.Visible, "1", "0"))
            Case DialogEnums.ComponentOptionsEnum.ControlComponentConfiguration
                ' The value is the name of the configuration the component currently uses.
                Return New MacroSheetDataRow(0, component.GetSelectByIDString(), MacroSheetConstants.MsSelectionTypeConfiguration, component.ReferencedConfiguration)
            Case DialogEnums.ComponentOptionsEnum.ReplaceComponent
                ' A replace row is keyed by the component name, and its value is the component's
                ' current file path.
                Return New MacroSheetDataRow(0, component.Name2, MacroSheetConstants.MsSelectionReplace, component.GetPathName())
            Case Else
                ' Suppression and any other option end here, with "1" for active and "0" for
                ' suppressed.
                Return New MacroSheetDataRow(0, component.GetSelectByIDString(), MacroSheetConstants.MsSelectionTypeComponent, If(component.IsSuppressed(), "0", "1"))
        End Select
    End Function
End Class

''' <summary>The questions asked while a selected object is captured into a row.</summary>
Public NotInheritable Class SwxObjectDataGetterDialogs
    ''' <summary>
    ''' A private constructor means the class only offers shared methods.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Yes: the sheet drives the dimension; No: the sheet only reads it.</summary>
    Public Shared Function ShowDimensionDialogAndGetChoice() As DialogEnums.DimensionOptionsEnum
        ' Only No makes the dimension read-only; Yes makes the sheet control it.
        If MessageBox.Show(My.Resources.Languages.Language.Dlg_DimensionOption, "MacroSheet", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
            Return DialogEnums.DimensionOptionsEnum.ReadDimension
        End If
        Return DialogEnums.DimensionOptionsEnum.ControlDimension
    End Function

    ''' <summary>A list of what a component row can control; the first entry is chosen at the start.</summary>
    Public Shared Function ShowComponentDialogAndGetChoice() As DialogEnums.ComponentOptionsEnum
        Using dialog As New Form With {.Text = "MacroSheet", .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen,
                                       .ClientSize = New Size(280, 130), .MaximizeBox = False, .MinimizeBox = False}
            Dim choices As New ListBox With {.Dock = DockStyle.Fill}
            ' The item order must follow the numbering of ComponentOptionsEnum, because the chosen
            ' index is cast to that enum below.
            choices.Items.AddRange({My.Resources.Languages.Language.Dlg_ComponentOption_Suppression, My.Resources.Languages.Language.Dlg_ComponentOption_Visibility,
                                    My.Resources.Languages.Language.Dlg_ComponentOption_Configuration, My.Resources.Languages.Language.Dlg_ComponentOption_Replace})
            ' Preselecting the first entry, suppression, means OK always has a choice.
            choices.SelectedIndex = 0
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            dialog.Controls.Add(choices)
            dialog.Controls.Add(New Label With {.Text = My.Resources.Languages.Language.Dlg_ComponentOption, .Dock = DockStyle.Top})
            dialog.Controls.Add(ok)
            dialog.AcceptButton = ok
            ' The dialog result is not checked, so closing the window still returns the
            ' highlighted entry.
            dialog.ShowDialog()
            ' Math.Max turns the -1 of an empty selection into 0.
            Return CType(Math.Max(choices.SelectedIndex, 0), DialogEnums.ComponentOptionsEnum)
        End Using
    End Function
End Class
End Namespace
