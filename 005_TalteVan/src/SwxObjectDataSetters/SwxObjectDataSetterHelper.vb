' Writes macro-sheet rows into the active SolidWorks model through shared methods: dimension
' values, read-only dimension readback, custom properties, component suppression and feature
' suppression. Each public method takes one MacroSheetDataRow and finds its target in one of two
' ways. It looks it up by parameter name, or it selects it with SwxElemementSelector and reads the
' selection back through SelectionInfo.GetSelectionInfos. The suppression paths depend on
' SelectInSwx leaving the target as the current selection, because EditSuppress2 and
' EditUnsuppress2 act on whatever is selected. Problems the code checks for are written to
' MacroSheetLog with the row number instead of being raised.
Imports System.Collections.ObjectModel
Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.IO
Imports TalteVan.Selection

Namespace SwxObjectDataSetters

    Public NotInheritable Class SwxObjectDataSetterHelper
        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, since all its members
        ''' are Shared.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        '''     Setzt den Wert einer Dimension (Makro Rubrik: Bemaßung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Shared Sub SetSwxDimensionData(data As MacroSheetDataRow)
            Dim dim1 As SolidWorks.Interop.sldworks.Dimension
            dim1 = GetStronglyTypedDimensionFromSwxSelection(data)
            Dim newValueString As String = ""

            ' Converts the sheet value to system units after upper-casing the unit type. Degrees
            ' are multiplied by 4*atan(1)/180, which is pi/180, so 90 gives about 1.5708.
            ' Millimeters are divided by 1000, so 25 gives 0.025. Quantities pass through
            ' unchanged. An unmatched type leaves newValueString empty, and the next check logs
            ' that as an error.
            Select Case data.ObjectValueType.ToUpper
                Case My.Resources.Languages.Language.ObjectValueTypeDegree
                    ' Direct Dimension.Parameter(X).SetValue3 only works for values in METER or in Radians
                    newValueString = CStr(CType(data.ObjectValue, Double) * (4.0 * Math.Atan(1) / 180.0))
                Case My.Resources.Languages.Language.ObjectValueTypeQuantity
                    ' Direct Dimension.Parameter(X).SetValue3 only works for values in METER or in Radians
                    newValueString = data.ObjectValue
                Case My.Resources.Languages.Language.ObjectValueTypeMillimeter
                    ' Direct Dimension.Parameter(X).SetValue3 only works for values in METER or in Radians
                    newValueString = CStr(CType(data.ObjectValue, Double) / 1000.0)
            End Select
            ' Logs an error when no dimension was found or no unit type matched; in both cases
            ' nothing is written.
            If dim1 Is Nothing OrElse (newValueString IsNot Nothing AndAlso newValueString.Length = 0) Then
                MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Error_DrivenDimensionCouldNotBeWritten,
                                              NLog.LogLevel.Error, data.RowNumber)
            Else
                ' GetSystemValue3 returns an array, and only its first element, the value in this
                ' configuration, is checked. The new value is written only when that element's
                ' text is non-empty, and only to the active configuration.
                If dim1.GetSystemValue3(SolidWorks.Interop.swconst.swInConfigurationOpts_e.swThisConfiguration, Nothing)(0).
                   ToString.Length > 0 Then dim1.SetSystemValue3(newValueString,
                                                                 SolidWorks.Interop.swconst.swSetValueInConfiguration_e.
                                                                     swSetValue_InThisConfiguration, Nothing)
            End If
        End Sub

        ''' <summary>
        '''     Schreibt die aktuellen Werte einer Dimension (Makro Rubrik: Schreibgeschützte Bemaßung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Shared Sub SetSwxReadOnlyDimensionData(data As MacroSheetDataRow)
            Dim dim1 As SolidWorks.Interop.sldworks.Dimension
            dim1 = GetStronglyTypedDimensionFromSwxSelection(data)
            ' With no dimension, the row's ObjectReadOnlyValue is left untouched.
            If dim1 Is Nothing Then
                MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Error_CantGetReadOnlyDimensionValue,
                                              NLog.LogLevel.Error, data.RowNumber)
                Return
            End If
            Dim dimValue As Double =
                    dim1.GetSystemValue3(SolidWorks.Interop.swconst.swInConfigurationOpts_e.swThisConfiguration, Nothing)(0)
            Dim newValue As Double = 0

            ' Reverses the conversion done when writing: radians times 180/pi, meters times 1000.
            ' For example, 0.025 m becomes 25. An unmatched unit type leaves newValue at 0, so the
            ' row gets "0".
            Select Case data.ObjectValueType.ToUpper
                Case My.Resources.Languages.Language.ObjectValueTypeDegree
                    newValue = dimValue * 180.0 / Math.PI
                Case My.Resources.Languages.Language.ObjectValueTypeQuantity
                    newValue = dimValue
                Case My.Resources.Languages.Language.ObjectValueTypeMillimeter
                    newValue = dimValue * 1000.0
            End Select

            ' Rounds to four decimals before storing the value as text, so 0.0254 m becomes
            ' "25.4".
            data.ObjectReadOnlyValue = CStr(Math.Round(newValue, 4))
        End Sub

        ''' <summary>
        ''' Resolves a dimension in two steps. It first looks up the row's ObjectName as a parameter
        ''' name on the active model. If that fails, it selects the object and, when the first
        ''' selected item is a display dimension, takes its dimension through GetDimension2(0). It
        ''' returns Nothing when neither step yields a dimension.
        ''' </summary>
        Private Shared Function GetStronglyTypedDimensionFromSwxSelection(
            data As MacroSheetDataRow) As SolidWorks.Interop.sldworks.IDimension

            Dim dim1 As SolidWorks.Interop.sldworks.IDimension
            dim1 = MacroSheetMain.GetInstance.GetActiveModelDoc.Parameter(data.ObjectName)

            If dim1 Is Nothing Then
                ' The Boolean result is ignored; success is judged only by whether anything ended
                ' up selected.
                SwxElemementSelector.GetInstance.SelectInSwx(data)
                Dim allSelectedObjects As ReadOnlyCollection(Of SelectionInfo) = Selection.SelectionInfo.
                    GetSelectionInfos(MacroSheetMain.GetInstance.GetActiveModelDoc(),
                                      SelectionInfo.GetPropertyFlag.Object Or SelectionInfo.GetPropertyFlag.SelectType)

                If allSelectedObjects.Count > 0 Then
                    Dim dd As SolidWorks.Interop.sldworks.IDisplayDimension =
                            TryCast(allSelectedObjects(0).SelectedObject,
                                    SolidWorks.Interop.sldworks.IDisplayDimension)
                    If dd IsNot Nothing Then dim1 = dd.GetDimension2(0)
                End If
            End If
            Return dim1
        End Function


        ''' <summary>
        '''     Setzt eine Eigenschaft (Makro Rubrik: Eigenschaften)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Shared Sub SetSwxPropertyData(data As MacroSheetDataRow)
            ' The property name is the text before the first "@", for example "Material@Part1"
            ' gives "Material". Without an "@", InStr returns 0 and the row is logged as an
            ' error.
            Dim atPos As Integer = InStr(data.ObjectName, "@")
            If atPos = 0 Then
                MacroSheetLog.WriteLogMessage(
                    String.Format(My.Resources.Languages.Language.Error_PropertyCouldNotBeWritten, data.ObjectName),
                    NLog.LogLevel.Error, data.RowNumber)
                Return
            End If
            Dim propName As String = Left(data.ObjectName, atPos - 1)
            Dim cusPropertyMgr As SolidWorks.Interop.sldworks.CustomPropertyManager  'Property Manager

            ' Select in SolidWorks
            If SwxElemementSelector.GetInstance.SelectInSwx(data) = True Then
                ' Takes the first selected object as a Component2 and opens the custom property
                ' manager of that component's own model document. The empty configuration name
                ' addresses the general, not configuration-specific, properties.
                cusPropertyMgr = CType(CType(MacroSheetMain.GetInstance.GetActiveSelectionMan.GetSelectedObject6(1, -1),
                                             SolidWorks.Interop.sldworks.Component2).GetModelDoc2,
                                       SolidWorks.Interop.sldworks.ModelDoc2).Extension.CustomPropertyManager("")

                ' Add2 makes sure a text property of that name exists before Set writes the row's
                ' value into it.
                cusPropertyMgr.Add2(propName, SolidWorks.Interop.swconst.swCustomInfoType_e.swCustomInfoText, "")
                cusPropertyMgr.Set(propName, data.ObjectValue)
            Else
                ' Two entries are logged on a failed selection: one naming the object that could
                ' not be selected, one naming the property that was not written.
                MacroSheetLog.WriteLogMessage(
                    String.Format(My.Resources.Languages.Language.Error_FeatureFolderCouldNotBeSelected,
                                  data.ObjectName), NLog.LogLevel.Error, data.RowNumber)
                MacroSheetLog.WriteLogMessage(
                    String.Format(My.Resources.Languages.Language.Error_PropertyCouldNotBeWritten, propName),
                    NLog.LogLevel.Error, data.RowNumber)
            End If
        End Sub

        ''' <summary>
        '''     Setzt den Wert der Komponentenunterdrückung (Makro Rubrik: Komponentenunterdrückung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Shared Sub SetSwxComponentSuppressionData(data As MacroSheetDataRow)
            Dim swModel As SolidWorks.Interop.sldworks.ModelDoc2 = MacroSheetMain.GetInstance.GetActiveModelDoc()

            ' The selector's return value is ignored here; the selection count below decides
            ' whether anything happens.
            SwxElemementSelector.GetInstance.SelectInSwx(data)
            Dim selections = Selection.SelectionInfo.
                GetSelectionInfos(MacroSheetMain.GetInstance.GetActiveModelDoc(),
                                  SelectionInfo.GetPropertyFlag.Object Or SelectionInfo.GetPropertyFlag.SelectType)
            If selections.Count > 0 Then
                ' set suppression
                Select Case data.ObjectValue.ToUpper
                    Case "UNTERDRÜCKUNG AUFHEBEN", "1"
                        swModel.EditUnsuppress2()
                    Case "UNTERDRÜCKEN", "0"
                        swModel.EditSuppress2()
                    Case Else
                        MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Info_SupressValueWrong,
                                                      NLog.LogLevel.Info, data.RowNumber)
                End Select
            Else
                MacroSheetLog.WriteLogMessage(
                    String.Format(My.Resources.Languages.Language.Error_ObjectCouldNotBeSelectedToChangeSuppression,
                                  data.ObjectName), NLog.LogLevel.Error, data.RowNumber)
            End If
        End Sub

        ''' <summary>
        '''     Setzt den Wert einer Feature Unterdrückung
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Shared Sub SetSwxFeatureData(data As MacroSheetDataRow)
            ' Shared by the feature, sketch, body, mate, pattern and folder rubrics of the
            ' setters; only the first selected item is examined.
            SwxElemementSelector.GetInstance.SelectInSwx(data)
            Dim selections As ReadOnlyCollection(Of SelectionInfo) = Selection.SelectionInfo.
                GetSelectionInfos(MacroSheetMain.GetInstance.GetActiveModelDoc(),
                                  SelectionInfo.GetPropertyFlag.Object Or SelectionInfo.GetPropertyFlag.SelectType)
            If selections.Count > 0 Then
                Dim feature As SolidWorks.Interop.sldworks.Feature
                ' TryCast yields Nothing when the selection is not a Feature; that case is only
                ' reported for non-folder types.
                feature = TryCast(selections(0).SelectedObject, SolidWorks.Interop.sldworks.Feature)
                Dim [type] As String = data.ObjectType
                Dim swModel As SolidWorks.Interop.sldworks.ModelDoc2 = MacroSheetMain.GetInstance.GetActiveModelDoc()
                ' set suppression
                Select Case data.ObjectValue.ToUpper
                    Case "UNTERDRÜCKUNG AUFHEBEN", "1"
                        ' Folder types, compared case-insensitively, are unsuppressed through the
                        ' model's edit command on the current selection instead of through a
                        ' Feature object.
                        If String.Compare([type], "FTRFOLDER", True) = 0 Or
                           String.Compare([type], "SWSELFTRFOLDER", True) = 0 Then
                            swModel.EditUnsuppress2()
                        Else
                            If feature Is Nothing Then
                                MacroSheetLog.WriteLogMessage(
                                    String.Format(My.Resources.Languages.Language.Error_SelectedObjectIsNotAFeature,
                                                  data.ObjectName), NLog.LogLevel.Error, data.RowNumber)
                            Else
                                ' SetSuppression2 changes the feature only in the active
                                ' configuration.
                                feature.SetSuppression2(
                                    SolidWorks.Interop.swconst.swFeatureSuppressionAction_e.swUnSuppressFeature,
                                    SolidWorks.Interop.swconst.swInConfigurationOpts_e.swThisConfiguration, Nothing)
                            End If

                        End If
                    Case "UNTERDRÜCKEN", "0"
                        ' Same folder check as above, here suppressing instead of unsuppressing.
                        If String.Compare([type], "FTRFOLDER", True) = 0 Or
                           String.Compare([type], "SWSELFTRFOLDER", True) = 0 Then
                            swModel.EditSuppress2()
                        Else
                            If feature Is Nothing Then
                                MacroSheetLog.WriteLogMessage(
                                    String.Format(My.Resources.Languages.Language.Error_SelectedObjectIsNotAFeature,
                                                  data.ObjectName), NLog.LogLevel.Error, data.RowNumber)
                            Else
                                feature.SetSuppression2(
                                    SolidWorks.Interop.swconst.swFeatureSuppressionAction_e.swSuppressFeature,
                                    SolidWorks.Interop.swconst.swInConfigurationOpts_e.swThisConfiguration, Nothing)

                            End If

                        End If
                    ' Values other than the accepted labels or digits leave the model unchanged.
                    Case Else
                        MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Info_SupressValueWrong,
                                                      NLog.LogLevel.Info, data.RowNumber)
                End Select
            Else
                MacroSheetLog.WriteLogMessage(
                    String.Format(My.Resources.Languages.Language.Error_ObjectCouldNotBeSelectedToChangeSuppression,
                                  data.ObjectName), NLog.LogLevel.Error, data.RowNumber)
            End If
        End Sub
    End Class

End Namespace
