Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.IO
Imports TalteVan.Selection

Namespace SwxObjectDataSetters

    ''' <summary>
    ''' Row handler for an active assembly. Most categories go to the shared helper; configuration,
    ''' replace, visibility and feature folder rows work on the assembly directly. Library feature
    ''' rows are ignored.
    ''' </summary>
    Public NotInheritable Class SwxAssemblyObjectDataSetter
        Implements ISwxObjectDataSetter
        Private ReadOnly _swModel As SolidWorks.Interop.sldworks.ModelDoc2
        Private ReadOnly _swAssembly As SolidWorks.Interop.sldworks.AssemblyDoc
        Private _selected As Boolean

        ''' <summary>
        ''' Both fields hold the document that is active when the setter is built. They are
        ''' read-only, so a later switch of the active document is not followed.
        ''' </summary>
        Public Sub New()
            _swModel = MacroSheetMain.GetInstance.GetActiveModelDoc()
            _swAssembly = _swModel
        End Sub

        ''' <summary>
        '''     Setzt den Wert einer Dimension (Makro Rubrik: Bemaßung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetDimensionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetDimensionData
            SwxObjectDataSetterHelper.SetSwxDimensionData(data)
        End Sub

        ''' <summary>
        '''     Schreibt den aktuellen Wert einer Dimension (Makro Rubrik: Schreibgeschützte Bemaßung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetReadOnlyDimensionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetReadOnlyDimensionData
            SwxObjectDataSetterHelper.SetSwxReadOnlyDimensionData(data)
        End Sub

        ''' <summary>
        '''     Setzt den Wert der Komponentenunterdrückung (Makro Rubrik: Komponentenunterdrückung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetComponentSuppressionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetComponentSuppressionData
            SwxObjectDataSetterHelper.SetSwxComponentSuppressionData(data)
        End Sub

        ''' <summary>
        '''     Setzt eine Eigenschaft (Makro Rubrik: Eigenschaften)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetPropertyData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetPropertyData
            ' Properties gehen auch an Parts und Baugruppen
            SwxObjectDataSetterHelper.SetSwxPropertyData(data)
        End Sub

        ''' <summary>
        '''     Setzt den Wert des Suppression für ein Muster (Makro Rubrik: Unterdrückung von Komponentenmustern)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetComponentPatternSuppressionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetComponentPatternSuppressionData

            SwxObjectDataSetterHelper.SetSwxFeatureData(data)
        End Sub

        ''' <summary>
        '''     Setzt die Unterdrückung einer Bibliotheksfunktion (Makro Rubrik: Bibliothek-Features)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetLibraryFeatureData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetLibraryFeatureData

            ' Baugruppen können keine Bibliotheksfunktionen enthalten
            Return
        End Sub

        ''' <summary>
        ''' Ersetzt die ausgewählte Komponente durch eine andere Komponente.
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub ReplaceComponent(data As MacroSheetDataRow) Implements ISwxObjectDataSetter.ReplaceComponent

            ' ReplaceComponents acts on whatever is currently selected, so the row's object must
            ' be selected first. On failure nothing is replaced and only the log entry is written.
            _selected = SwxElemementSelector.GetInstance.SelectInSwx(data)
            If _selected And _swAssembly IsNot Nothing Then

                ' ReplaceComponents(ByVal filename As String, ByVal configuration As String, ByVal useConfiguration As Boolean, ByVal reorder As Boolean) As Boolean
                _swAssembly.ReplaceComponents(data.ObjectValue, String.Empty, False, True)
            Else
                MacroSheetLog.WriteLogMessage(
                    String.Format("Fehler bei Replace: Komponente {0} konnte nicht selektiert werden.", data.ObjectName),
                    NLog.LogLevel.Error, data.RowNumber)
            End If
        End Sub

        ''' <summary>
        '''     Setzt den Wert einer Sketch-Unterdrückung (Makro Rubrik: Dialog von Skizzenunterdrückung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetSketchSuppressionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetSketchSuppressionData
            SwxObjectDataSetterHelper.SetSwxFeatureData(data)
        End Sub

        ''' <summary>
        '''     Setzt den Wert einer Body Unterdrückung (Makro Rubrik: Unterdrückung von Bodies)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetBodySuppressionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetBodySuppressionData
            Try
                SwxObjectDataSetterHelper.SetSwxFeatureData(data)
            Catch ex As Exception
                MacroSheetLog.WriteLogMessage(ex.Message, NLog.LogLevel.Error, data.RowNumber)
            End Try
        End Sub

        ''' <summary>
        '''     Setzt die angegebene Konfiguration (Makro Rubrik: Konfiguration aktivieren)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetConfigurationData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetConfigurationData
            ' CompConfigProperties4 works on the current selection, so the component named in the
            ' row is selected before it is called.
            _selected = SwxElemementSelector.GetInstance.SelectInSwx(data)
            If _selected And _swAssembly IsNot Nothing Then
                Dim selMan As SolidWorks.Interop.sldworks.SelectionMgr =
                        _swModel.SelectionManager
                Dim excludeFromBom As Boolean = False
                ' Selection indices are 1-based and -1 means any selection mark. Only the first
                ' selected component is read.
                If selMan.GetSelectedObjectCount2(-1) > 0 Then
                    Dim c As SolidWorks.Interop.sldworks.Component2 = selMan.GetSelectedObjectsComponent3(1, -1)
                    If c IsNot Nothing Then
                        ' The current ExcludeFromBOM flag is read and passed back unchanged, so
                        ' switching the referenced configuration keeps the component's BOM
                        ' setting.
                        excludeFromBom = c.ExcludeFromBOM
                    End If

                End If
                ' ObjectValue is the configuration name for the selected component. If nothing was
                ' selectable the flag stays False.
                _swAssembly.CompConfigProperties4(2, 0, True, True, data.ObjectValue, excludeFromBom)
            Else
                MacroSheetLog.WriteLogMessage(
                    String.Format(My.Resources.Languages.Language.Error_ElementCouldNotBeSelected, data.ObjectName),
                    NLog.LogLevel.Error, data.RowNumber)
            End If
        End Sub

        ''' <summary>
        '''     Setzt Wert einer Frontier Unterdrückung (Makro Rubrik: Frontier Feature Folder-Unterdrückung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetFeatureFolderSuppressionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetFeatureFolderSuppressionData
            ' Edit mode is set before the folder row is applied. Afterwards EditAssembly makes the
            ' assembly the edit target again, so a part opened for in-context editing does not
            ' stay in edit.
            Call ActivateEditMode(data)

            SwxObjectDataSetterHelper.SetSwxFeatureData(data)

            _swAssembly.EditAssembly()
        End Sub

        ''' <summary>
        '''     Setzt Wert einer Komponentsichtbarkeit (Makro Rubrik: Komponentsichtbarkeit)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetComponentVisibiltyData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetComponentVisibiltyData
            ' Hide and show act on the current selection, so the component is selected first.
            _selected = SwxElemementSelector.GetInstance.SelectInSwx(data)
            If _selected = True Then
                ' ObjectValue is compared as a number: "0" hides and any other number shows. A
                ' non-numeric value fails the conversion and throws.
                If data.ObjectValue = 0 Then
                    _swModel.HideComponent2()
                Else
                    _swModel.ShowComponent2()
                End If
            Else
                MacroSheetLog.WriteLogMessage(
                    String.Format(My.Resources.Languages.Language.Error_ObjectCouldNotBeSelectedToChangeSuppression,
                                  data.ObjectName),
                    NLog.LogLevel.Error, data.RowNumber)
            End If
        End Sub

        ''' <summary>
        '''     Setzt den Wert einer Mate-Unterdrückung (Makro Rubrik: Unterdrückung von Mates)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetMateSuppressionData(data As MacroSheetDataRow) Implements ISwxObjectDataSetter.SetMateSuppressionData
            SwxObjectDataSetterHelper.SetSwxFeatureData(data)
        End Sub

        ''' <summary>
        ''' Chooses the edit target from the active document type. Any type other than assembly or
        ''' part leaves the edit mode unchanged.
        ''' </summary>
        Private Sub ActivateEditMode(data As MacroSheetDataRow)

            If MacroSheetMain.GetInstance.ActiveDocumentType = SolidWorks.Interop.swconst.swDocumentTypes_e.swDocASSEMBLY Then
                ' Baugruppe aktivieren
                _swAssembly.EditAssembly()
            Else
                Dim status As SolidWorks.Interop.swconst.swEditPartCommandStatus_e
                If MacroSheetMain.GetInstance.ActiveDocumentType = SolidWorks.Interop.swconst.swDocumentTypes_e.swDocPART Then
                    'Bauteil aktivieren
                    _swAssembly.EditPart2(True, False, status)
                    ' A failed switch into part edit is only logged. The caller still goes on to
                    ' apply the row.
                    If status <> SolidWorks.Interop.swconst.swEditPartCommandStatus_e.swEditPartSuccessful Then
                        MacroSheetLog.WriteLogMessage(
                        My.Resources.Languages.Language.Error_CouldNotActivateEditMode, NLog.LogLevel.Error, data.RowNumber)
                    End If

                End If
            End If
        End Sub


    End Class

End Namespace
