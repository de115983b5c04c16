Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.IO
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace Selection

    Public NotInheritable Class SwxElemementSelector

        Private Shared _instance As SwxElemementSelector

        Private Sub New()
        End Sub

        Public Shared Function GetInstance() As SwxElemementSelector
            ' A single shared instance is created on first use.
            If _instance Is Nothing Then
                _instance = New SwxElemementSelector()
            End If
            Return _instance
        End Function

        Public Function SelectInSwx(dataRow As MacroSheetDataRow) As Boolean
            Dim swModel As ModelDoc2 = MacroSheetMain.GetInstance().GetActiveModelDoc()
            Dim swModelDocExt As ModelDocExtension = swModel.Extension

            Dim modelElementName As String = ""
            Dim modelElementFeature As String = ""
            Dim modelElementComponentName As String = ""
            Dim modelFileName As String = System.IO.Path.GetFileNameWithoutExtension(swModel.GetPathName())
            Dim result As Boolean = False

            ' A row needs both a name and a type. Otherwise, and for any type not listed below,
            ' nothing is selected and False is returned.
            If (String.IsNullOrEmpty(dataRow.ObjectName) = False And String.IsNullOrEmpty(dataRow.ObjectType) = False) Then
                ' Type matching ignores case.
                Select Case dataRow.ObjectType.ToUpper()
                    Case "SWSELDIMENSIONS", "SWREADDIMENSIONS"
                        If (MacroSheetMain.GetInstance().ActiveDocumentType = swDocumentTypes_e.swDocASSEMBLY) Then

                            'Single Dim element with Instance number.
                            GetInstanceToHighlight(modelElementName, modelElementFeature, modelElementComponentName, dataRow.ObjectName)
                            modelElementComponentName = GetMatchingComponentNameWithInstanceNumber(swModel, modelElementComponentName)
                            ' The active file name without its extension is the last segment, as
                            ' in "D1@Feature@Comp-1@Assembly".
                            Dim singleSelectionName As String = $"{modelElementName}@{modelElementFeature}@{modelElementComponentName}@{modelFileName}"
                            result = swModelDocExt.SelectByID2(singleSelectionName, "DIMENSION", 0, 0, 0, False, 0, Nothing, 0)
                            If (result = False) Then
                                ' Instance numbers start at 1, so a name given without an instance
                                ' suffix is retried as the first instance.
                                singleSelectionName = $"{modelElementName}@{modelElementFeature}@{modelElementComponentName}-1@{modelFileName}"
                                result = swModelDocExt.SelectByID2(singleSelectionName, "DIMENSION", 0, 0, 0, False, 0, Nothing, 0)
                            End If

                            'Single model Instance not found. Highlight it from configuration root.
                            If (result = True) Then Exit Select
                            ' If neither instance-specific name selects, the row's name is tried
                            ' as written against the top-level assembly.
                            result = swModelDocExt.SelectByID2(dataRow.ObjectName, "DIMENSION", 0, 0, 0, False, 0, Nothing, 0)

                        ElseIf (MacroSheetMain.GetInstance().ActiveDocumentType = swDocumentTypes_e.swDocPART) Then
                            result = swModelDocExt.SelectByID2(dataRow.ObjectName, "DIMENSION", 0, 0, 0, False, 0, Nothing, 0)
                        End If
                    Case "SWSELCOMPONENTS", "SWSELCONFIGURATIONS", "SWHIDECOMPONENT"
                        result = swModelDocExt.SelectByID2(dataRow.ObjectName, "COMPONENT", 0, 0, 0, False, 0, Nothing, 0)
                    Case "SWSELPROPERTY", "SWREPLACE"
                        ' Property and replace rows select through the stored component selection
                        ' string, not the object name.
                        result = swModelDocExt.SelectByID2(dataRow.ComponentSelectionString, "COMPONENT", 0, 0, 0, False, 0, Nothing, 0)
                    Case "SWSELBODYFEATURE", "SWSELBODYFEATURES"
                        result = swModelDocExt.SelectByID2(dataRow.ObjectName, "BODYFEATURE", 0, 0, 0, False, 0, Nothing, 0)
                    Case "FTRFOLDER", "SWSELFTRFOLDER"
                        result = swModelDocExt.SelectByID2(dataRow.ObjectName, "FTRFOLDER", 0, 0, 0, False, 0, Nothing, 0)
                    Case "SWSELSKETCH", "SWSELSKETCHES"
                        result = swModelDocExt.SelectByID2(dataRow.ObjectName, "SKETCH", 0, 0, 0, False, 0, Nothing, 0)
                    Case "SWSELCOMPPATTERN"
                        result = swModelDocExt.SelectByID2(dataRow.ObjectName, "COMPPATTERN", 0, 0, 0, False, 0, Nothing, 0)
                    Case "SWSELMATES"
                        result = swModelDocExt.SelectByID2(dataRow.ObjectName, "MATE", 0, 0, 0, False, 0, Nothing, 0)
                End Select
            End If
            Return result
        End Function

        ''' <summary>
        ''' Selection String for a Feature looks like below.
        '''Select the Instance you need i.e. Here Box<2>
        ''' For Sketch and 'Dimension'
        '''SKETCH782@Boss-Extrude1@Box-13@CAD-To-CNC-16 - PartLinkingAssembly.SLDASM
        ''' Feature - Boss-Extrude1@Box-13@CAD-To-CNC-16 - PartLinkingAssembly.SLDASM
        '''D1@Boss-Extrude1@Box-13@CAD-To-CNC-16 - PartLinkingAssembly.SLDASM
        '''face<4>@Boss-Extrude1@Box-13@CAD-To-CNC-16 - PartLinkingAssembly(Default)
        ''' Format for Instance Specific Components.
        '''D2@Plane -1@Instance1-1@HookAssly-Rev1-For-SW2014-with-LandMarkBasedParts - Copy < 1 >
        '''Note: Instance number starts from 1 '-1'
        ''' </summary>
        ''' <param name="elementName"></param>
        ''' <param name="featureName"></param>
        ''' <param name="componentName"></param>
        ''' <param name="selectionString">Selection String </param>
        Friend Shared Sub GetInstanceToHighlight(ByRef elementName As String, ByRef featureName As String,
            ByRef componentName As String, selectionString As String)
            If selectionString.Contains(".") = True Then
                ' Everything after the first "." is dropped, which removes an extension such as
                ' ".SLDASM". A dot earlier in the string truncates it there too. The feature is
                ' always the second-to-last "@" segment and the component is the last.
                Dim parts As String() = selectionString.Split(New Char() {"."c})(0).Split("@"c)
                elementName = parts(0)
                featureName = parts(parts.Length - 2)
                componentName = parts(parts.Length - 1)
            ElseIf selectionString.Contains("@") = True Then
                ' Without a dot, the segments are read the same way. A string with neither "."
                ' nor "@" leaves all three outputs unchanged.
                Dim parts As String() = selectionString.Split("@"c)
                elementName = parts(0)
                featureName = parts(parts.Length - 2)
                componentName = parts(parts.Length - 1)
            End If
        End Sub

        ''' <summary>
        ''' In configs the component name can point out base component i.e. Dim Part1, Part1<1> with default Instance number.
        '''If instance specific component is mentioned then find the Instance <5> number and points to it.
        ''' </summary>
        ''' <param name="activeModelDoc">Active Model Doc.</param>
        ''' <param name="componentName">Component Name for which instance component needs to be extracted.</param>
        ''' <param name="componentSelectionString">Selection String of the Component.</param>
        ''' <returns>Full Component Name With Instance number </returns>
        Friend Shared Function GetMatchingComponentNameWithInstanceNumber(activeModelDoc As ModelDoc2, componentName As String, Optional ByRef componentSelectionString As String = "") As String
            Dim swAssembly As AssemblyDoc = TryCast(activeModelDoc, AssemblyDoc)

            Dim components As Object() = swAssembly.GetComponents(False)
            Dim fullName As String = ""
            For Each component As Component2 In components
                ' The name must match the component name, or its end after a "/", in whole
                ' segments, optionally followed by an instance number: "Part1" matches "Part1-2"
                ' and "Sub-1/Part1-1" but not "Part10-1". The first hit wins. With no match, the
                ' result is "" and componentSelectionString keeps its incoming value.
                If System.Text.RegularExpressions.Regex.IsMatch(component.Name, "(^|/)" & System.Text.RegularExpressions.Regex.Escape(componentName) & "(-\d+)?$") Then
                    fullName = component.Name2
                    componentSelectionString = component.GetSelectByIDString()
                    Exit For
                End If
            Next
            Return fullName
        End Function

        ''' <summary>
        ''' Gets Inconsistent Name if WorkingData sheet elements are renamed at other lookup sheets.
        ''' </summary>
        ''' <param name="activeModelDoc"></param>
        ''' <param name="componentName"></param>
        ''' <param name="rootNode"></param>
        ''' <returns>Component Selection String</returns>
        Friend Shared Function GetMatchingComponentNameWithInstanceNumberFromPositionSelString(activeModelDoc As ModelDoc2, componentName As String, rootNode As TreeControlItem) As String
            Dim result As String
            Dim positions As New List(Of String)()
            ' Names without a leading "*" are returned unchanged.
            If (componentName.StartsWith("*")) Then
                If rootNode Is Nothing Then
                    rootNode = activeModelDoc.FeatureManager.GetFeatureTreeRootItem()
                End If
                Dim firstNode As TreeControlItem = rootNode.GetFirstChild()
                ' Only direct children of the root are walked through GetNext, so nested
                ' components never get a position.
                Do While firstNode IsNot Nothing
                    If firstNode.ObjectType = swTreeControlItemType_e.swFeatureManagerItem_Component Then
                        Dim swComponent As Component2 = CType(firstNode.Object, Component2)
                        positions.Add(swComponent.Name2)
                    End If
                    firstNode = firstNode.GetNext()
                Loop
                Dim position As String = componentName.Split("@"c)(0)
                Dim selectionNumber As Integer = CInt(Convert.ToDouble(position.Replace("*", String.Empty)))
                result = componentName.Replace(position, positions(selectionNumber - 1))
            Else
                result = componentName
            End If
            Return result
        End Function

    End Class

End Namespace
