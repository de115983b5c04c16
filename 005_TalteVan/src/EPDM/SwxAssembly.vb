' Builds a flat, parent-linked list of planned PDM actions for the active SolidWorks assembly,
' then carries those actions out. GetDialogData walks the component tree depth-first. It gives
' each unique file a UIID, either a computed fingerprint or a stored property, and searches the
' vault for it. From the result it decides among exchange, save-as, no change and no UIID, and it
' also collects the drawings that reference each saved-as file. ProcessExchanges later runs the
' actionable entries in a fixed order: parts, then assemblies, then drawings. It saves copies,
' checks them into the vault and repoints references. _activeChildModelDoc is shared state that
' the traversal overwrites, and SetSaveAsData reads it.
Imports SOLROTIA.FrameWork.SolidWorks
Imports TalteVan.EPDM
Imports TalteVan.Forms
Imports TalteVan.SwxCommon
Imports EPDM.Interop.epdm
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.ComponentModel
Imports System.IO
Namespace EPDM
	Friend Class SwxAssembly
		''' <summary>
		''' Supplies new file names and directories and the serial generator name used when planning
		''' and executing save-as actions.
		''' </summary>
		Private ReadOnly _epdmFilenames As EpdmFilenames
		''' <summary>
		''' Shared cursor over the model being examined. TraverseComponents reassigns it for each
		''' child, including inside recursive calls, so it must be re-read before any helper that
		''' relies on it.
		''' </summary>
		Private _activeChildModelDoc As ModelDoc2
		Private WithEvents _frmProgress As FormProgress
		''' <summary>
		''' The vault object cast to the serial number generator interface. SaveComponent uses it to
		''' replace "Generator&lt;" placeholder names with real numbers.
		''' </summary>
		Private ReadOnly _serialGenerator As IEdmSerNoGen6
		''' <summary>
		''' A BindingList raises change notifications, so a bound grid sees each entry as
		''' AddExchangeData appends it.
		''' </summary>
		ReadOnly _exchangeDataList As BindingList(Of EpdmExchangeData)
		Private _DebugMode As Boolean
		Public ReadOnly Property DebugMode As Boolean
			Get
				Return _DebugMode
			End Get
		End Property
		Public ReadOnly Property ExchangeDataList As BindingList(Of EpdmExchangeData)
			Get
				Return _exchangeDataList
			End Get
		End Property

		Friend Sub New(debugMode As Boolean)
			_epdmFilenames = New EpdmFilenames()
			' This cast assumes the vault object exposes IEdmSerNoGen6; otherwise construction
			' fails here.
			_serialGenerator = CType(EpdmPartExchanger.EpdmVault, IEdmSerNoGen6)
			_exchangeDataList = New BindingList(Of EpdmExchangeData)()
			_DebugMode = debugMode
		End Sub

		''' <summary>
		''' Entry point for planning. It must run before ProcessExchanges or
		''' UpdateExchangeDataDirectories, because both work only on the list filled here.
		''' </summary>
		Friend Sub GetDialogData()

			_frmProgress = New FormProgress
			_frmProgress.Show()

			SetProgressText("Start")

			' Gets the top-level model. Its root component from the active configuration is the
			' starting point of the walk.
			_activeChildModelDoc = MacroSheet.MacroSheetMain.GetInstance().GetActiveModelDoc()
			Dim rootComponent = _activeChildModelDoc.ConfigurationManager.ActiveConfiguration.GetRootComponent3(True)

			Dim fileInfo = New FileInfo(_activeChildModelDoc.GetPathName())
			' The root document is recorded with NoChanges as both its current and its only
			' possible action, so it is never saved or replaced itself.
			Dim rootComponentData = New EpdmExchangeData() With {
					.FileExtension = fileInfo.Extension,
					.ComponentName = fileInfo.Name,
					.ComponentDirectory = fileInfo.DirectoryName,
					.Uiid = SwxCustomProperties.GetPropertyValueFromModel(_activeChildModelDoc, MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings.UiidPropName),
					.Action = "keine Aktion <- Wurzelkomponente",
					.ActionIndex = ExchangeAction.NoChanges,
					.ActionPossible = ExchangeAction.NoChanges
			}

			' Adding the root first gives it an Id, which its direct children need as their Parent
			' value.
			AddExchangeData(rootComponentData, Nothing)

			' Seeding the list with the root's file name prevents a nested reference to the
			' top-level file from being processed again.
			Dim assemblyComponents = New List(Of String) From {
					fileInfo.Name
			}
			TraverseComponents(rootComponent, assemblyComponents, rootComponentData, ExchangeAction.NoChanges)

			_frmProgress.Close()
			_frmProgress.Dispose()

		End Sub

		''' <summary>
		''' Updates the progress dialog text and does nothing once no dialog exists.
		''' </summary>
		Private Sub SetProgressText(text As String)

			If _frmProgress Is Nothing Then
				Return
			End If

			_frmProgress.InfoText = text
			' Refresh repaints immediately, so the text appears while the traversal keeps the
			' thread busy.
			_frmProgress.Refresh()

		End Sub

		''' <summary>
		''' Recursively turns every child of swComponent into an exchange entry under parent.
		''' parentAction receives the child's chosen action but is not used to decide anything here.
		''' The shared assemblyComponents list ensures each file name is handled once across the
		''' whole tree, even when it appears in several sub-assemblies.
		''' </summary>
		Private Sub TraverseComponents(swComponent As Component2, assemblyComponents As List(Of String), parent As EpdmExchangeData, parentAction As ExchangeAction)

			Dim avarchildComponents As Object = swComponent.GetChildren()

			' GetChildren returns an object array; UBound gives its last index for the loop.
			For i = 0 To UBound(avarchildComponents)

				Dim childComponent = CType(avarchildComponents(i), Component2)
				_activeChildModelDoc = CType(childComponent.GetModelDoc2(), ModelDoc2)

				' Children that return no model document are skipped entirely, so neither they nor
				' their sub-tree gets an entry.
				If _activeChildModelDoc Is Nothing Then
					Continue For
				End If

				Dim childComponentDirectory = New FileInfo(_activeChildModelDoc.GetPathName())

				'Check if path of component should be ignored
				If SwxCustomProperties.PathIsOnIgnoreList(childComponentDirectory.DirectoryName) Then
					Continue For
				End If

				'Show file in info panel of progress dialog
				SetProgressText(childComponentDirectory.Name)

				Dim childExchangeData = New EpdmExchangeData() With {
						.FileExtension = childComponentDirectory.Extension,
						.ComponentName = childComponentDirectory.Name,
						.ComponentDirectory = childComponentDirectory.DirectoryName
				}
				Dim positiveFindingDrawings As List(Of EpdmExchangeData) = New List(Of EpdmExchangeData)

				'Prüfe ob component in der Liste enthalten ist
				Dim assemblyAlreadyInList = False
				' Deduplication is by file name only, not full path. Two different files with the
				' same name in different folders count as one, and only the first one met is kept.
				If assemblyComponents.Contains(childComponentDirectory.Name) Then
					assemblyAlreadyInList = True
				Else
					assemblyComponents.Add(childComponentDirectory.Name)
				End If

				If assemblyAlreadyInList Then
					Continue For
				End If

				' The selection string is what ReplaceComponent and GetModelDoc2BySelectionString
				' later use to find this component again in the top-level assembly.
				childExchangeData.SelectionString = childComponent.GetSelectByIDString()

				If MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings.UseFingerprint And Not SwxCustomProperties.PathIsOnIgnoreList(Path.GetDirectoryName(childComponent.GetPathName())) Then
					'Gives just part docs a fingerprint. On drawing docs the doc manager framework can not write props.
					If _activeChildModelDoc.GetType() = swDocumentTypes_e.swDocPART Then
						childExchangeData.Uiid = GetFingerprint(_activeChildModelDoc)
						SwxCustomProperties.WriteProperty(_activeChildModelDoc, MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings.UiidPropName, childExchangeData.Uiid)
					End If
				Else
					childExchangeData.Uiid = SwxCustomProperties.GetPropertyValueFromModel(_activeChildModelDoc, MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings.UiidPropName)
				End If
				' A non-empty UIID leads to a vault search. A hit goes to EpdmResultFound. A miss
				' plans a save-as and collects the drawings that reference this file.
				If childExchangeData.Uiid.Length > 0 Then
					Dim exc = EpdmPartExchanger.SearchInVault(childExchangeData.Uiid, MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings.UiidEpdmName, MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings.OnlyInLastVersion)
					If exc IsNot Nothing Then
						EpdmResultFound(childExchangeData, childComponentDirectory, exc, parentAction, MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings.OnlyInLastVersion)
					Else
						SetSaveAsData(childExchangeData)
						positiveFindingDrawings = FindDrawings(childComponentDirectory, childExchangeData)
					End If
				Else
					' Without a UIID the entry is marked NoUiid. Assemblies get their own wording
					' because they may still become save-as after their children are examined
					' below.
					If childComponentDirectory.Extension.Equals(".sldasm", StringComparison.InvariantCultureIgnoreCase) Then
						childExchangeData.Action = My.Resources.Languages.Language.Action_NoChanges_Assembly
					Else
						childExchangeData.Action = My.Resources.Languages.Language.Action_FileHasNoUiid
					End If
					childExchangeData.ActionIndex = ExchangeAction.NoUiid
				End If

				' The child is added before its drawings, so it already has the Id they point to
				' as their Parent.
				AddExchangeData(childExchangeData, parent)
				If positiveFindingDrawings IsNot Nothing Then
					For Each positiveFindingDrawing In positiveFindingDrawings
						AddExchangeData(positiveFindingDrawing, childExchangeData)
					Next
				End If

				'Recursiv call
				TraverseComponents(childComponent, assemblyComponents, childExchangeData, childExchangeData.ActionIndex)

				' The rest of the loop applies only to assemblies and runs after their whole
				' sub-tree has been planned.
				If Not childComponentDirectory.Extension.Equals(".sldasm", StringComparison.InvariantCultureIgnoreCase) Then
					Continue For
				End If

				'Wenn Assembly geändert werden, alle Unterkomponenten "SaveAs"
				If childExchangeData.ActionIndex = ExchangeAction.SaveAsGenerateNumber OrElse Not ExchangeDataList.Where(Function(childData) childData.Parent.Equals(childExchangeData.Id) And childData.ActionIndex <> ExchangeAction.NoChanges And childData.ActionIndex <> ExchangeAction.Locked And childData.ActionIndex <> ExchangeAction.NoUiid).Any() Then
					Continue For
				End If

				'Daten für Assembly
				_activeChildModelDoc = CType(childComponent.GetModelDoc2(), ModelDoc2)

				With childExchangeData
					.Action = My.Resources.Languages.Language.Action_SaveAs_Assembly
					.ActionIndex = ExchangeAction.SaveAsGenerateNumber
					' The allowed options are combined by adding the enum values: here a new name
					' or a generated number.
					.ActionPossible = ExchangeAction.SaveAsName + ExchangeAction.SaveAsGenerateNumber
					.ExchangeComponentName = _epdmFilenames.GetNewFilename(childComponentDirectory, _activeChildModelDoc)
					.ExchangeComponentDirectory = _epdmFilenames.GetNewDirectory(childComponentDirectory, _activeChildModelDoc)
				End With
				_epdmFilenames.SetNewNameByPriority(childExchangeData, _activeChildModelDoc)

				' Drawings of a promoted assembly are collected only now, because its new target
				' directory was set just above.
				For Each positiveFindingDrawing In FindDrawings(childComponentDirectory, childExchangeData)
					AddExchangeData(positiveFindingDrawing, childExchangeData)
				Next
			Next
		End Sub

		''' <summary>
		''' Gives data a new GUID Id and links it to parent through parent.Id. The parent must
		''' therefore have been added earlier, and a Nothing parent leaves Parent unset.
		''' </summary>
		Private Sub AddExchangeData(data As EpdmExchangeData, parent As EpdmExchangeData)

			data.Id = Guid.NewGuid().ToString()
			If parent IsNot Nothing Then
				data.Parent = parent.Id
			End If
			ExchangeDataList.Add(data)

		End Sub

		''' <summary>
		''' Registers the assembly resolver only for the duration of the fingerprint framework call
		''' and removes it again afterwards.
		''' </summary>
		Private Function GetFingerprint(swModel As ModelDoc2) As String
			AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnAssemblyResolve
			Dim result = GetFingerprintFrameworkCall(swModel)
			RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnAssemblyResolve
			Return result
		End Function

		Private Function GetFingerprintFrameworkCall(swModel As ModelDoc2) As String

			Dim fingerprintCalculator = New FingerprintCalculator(MacroSheet.MacroSheetMain.GetInstance().SwApp, swModel)
			Return fingerprintCalculator.Fingerprint

		End Function

		''' <summary>
		''' When a requested assembly name carries more than its simple name, such as version or
		''' public key details, it retries loading by the simple name alone. Otherwise it returns
		''' Nothing and lets normal resolution fail.
		''' </summary>
		Private Function OnAssemblyResolve(sender As Object, args As ResolveEventArgs) As Reflection.Assembly

			Dim result As Reflection.Assembly = Nothing
			Dim an = New Reflection.AssemblyName(args.Name)

			If an.Name <> args.Name Then
				result = CType(sender, AppDomain).Load(an.Name)
			End If

			Return result

		End Function

		''' <summary>
		''' Compares the vault hit with the local file. With the same extension and the same full
		''' path (ignoring case), the file already is the vault file and nothing changes. With the
		''' same extension but another path, it becomes an exchange. With a different extension,
		''' only the action text is set and ActionIndex keeps its previous value.
		''' </summary>
		Private Sub EpdmResultFound(exchangeData As EpdmExchangeData, activeChildCompInfo As FileInfo, searchResult As EpdmPartExchanger.SearchResult, parentState As Integer, onlyInLastVersion As Boolean)

			If activeChildCompInfo.Extension.Equals(Path.GetExtension(searchResult.File), StringComparison.OrdinalIgnoreCase) Then
				If activeChildCompInfo.FullName.Equals(searchResult.File, StringComparison.OrdinalIgnoreCase) Then
					exchangeData.Action = My.Resources.Languages.Language.Action_FileHasSameUiid
					exchangeData.ActionIndex = ExchangeAction.NoChanges
					exchangeData.FileExtension = activeChildCompInfo.Extension
				Else
					SetExchangeData(exchangeData, searchResult)
				End If
			Else
				exchangeData.Action = My.Resources.Languages.Language.Action_DifferentFiletypes
			End If
		End Sub

		Private Sub NoEpdmResultFound(exchangeData As EpdmExchangeData, parentState As Integer)

			Select Case parentState
				Case ExchangeAction.NoChanges
					exchangeData.Action = "Keine Aktion <- Fehler! Parent: keine Änderung; Child: speichern unter <- UIID nicht gefunden"
					exchangeData.ActionIndex = ExchangeAction.NoChanges
				Case ExchangeAction.SaveAsGenerateNumber
					SetSaveAsData(exchangeData)
				Case ExchangeAction.Exchange
					exchangeData.Action = "keine Aktion <- UIID nicht gefunden aber Eltern Komponente wird ausgetauscht"
					exchangeData.ActionIndex = ExchangeAction.NoChanges
				Case ExchangeAction.SaveAsSerialNumber
					SetSaveAsData(exchangeData)
				Case ExchangeAction.SaveAsName, ExchangeAction.SaveAsName + ExchangeAction.SaveAsGenerateNumber
			End Select

		End Sub

		''' <summary>
		''' Plans replacing the component with the vault file. If that file is not the latest
		''' version, the text names both numbers; for example, Version 3 and LatestVersion 5 yield
		''' the older-version message with "3" and "5".
		''' </summary>
		Private Sub SetExchangeData(exchangeData As EpdmExchangeData, replacementComponent As EpdmPartExchanger.SearchResult)

			If replacementComponent.Version < replacementComponent.LatestVersion Then
				exchangeData.Action = String.Format(My.Resources.Languages.Language.Action_ExchangeOlderVersion, replacementComponent.Version.ToString(), replacementComponent.LatestVersion.ToString())
			Else
				exchangeData.Action = My.Resources.Languages.Language.Action_Exchange
			End If

			exchangeData.ActionIndex = ExchangeAction.Exchange
			exchangeData.ActionPossible = ExchangeAction.Exchange
			exchangeData.ExchangeComponentName = Path.GetFileName(replacementComponent.File)
			exchangeData.ExchangeComponentDirectory = Path.GetDirectoryName(replacementComponent.File)
			exchangeData.FileExtension = Path.GetExtension(replacementComponent.File)
		End Sub

		''' <summary>
		''' Plans a save-as under a newly generated name and directory. It reads the path from
		''' _activeChildModelDoc, so the caller must have pointed that field at the component being
		''' described.
		''' </summary>
		Private Sub SetSaveAsData(exchangeData As EpdmExchangeData)
			Dim tmpfileinfo = New FileInfo(_activeChildModelDoc.GetPathName())
			With exchangeData
				.Action = My.Resources.Languages.Language.Action_SaveAs
				.ActionIndex = ExchangeAction.SaveAsGenerateNumber
				.ActionPossible = ExchangeAction.SaveAsName + ExchangeAction.SaveAsGenerateNumber
				.FileExtension = tmpfileinfo.Extension
				.ExchangeComponentName = _epdmFilenames.GetNewFilename(tmpfileinfo, _activeChildModelDoc)
				.ExchangeComponentDirectory = _epdmFilenames.GetNewDirectory(tmpfileinfo, _activeChildModelDoc)
			End With
			_epdmFilenames.SetNewNameByPriority(exchangeData, _activeChildModelDoc)
		End Sub

		''' <summary>
		''' Asks the vault which files reference compInfo and returns a save-as entry for each
		''' drawing among them, targeted at the parent's new directory. A file not found in the
		''' vault yields an empty list.
		''' </summary>
		Private Function FindDrawings(compInfo As FileInfo, parent As EpdmExchangeData) As List(Of EpdmExchangeData)

			Dim findingDrawings = New List(Of EpdmExchangeData)
			Dim refTree As IEdmReference7
			Dim parentRef As IEdmReference5
			Dim parentComp As IEdmFile5
			Dim parentFolder As IEdmFolder5 = Nothing
			Dim parentpos As IEdmPos5
			Dim parentCompInfo As FileInfo

			parentComp = CType(EpdmPartExchanger.EpdmVault, IEdmVault7).GetFileFromPath(compInfo.FullName, parentFolder)
			If parentComp Is Nothing Then
				Return findingDrawings
			End If

			refTree = CType(parentComp.GetReferenceTree(parentFolder.ID), IEdmReference7)
			' Walks the "where used" parents of the file's reference tree, one position at a time,
			' until the position is null.
			parentpos = refTree.GetFirstParentPosition2(0, False, 1)
			While Not parentpos.IsNull
				parentRef = refTree.GetNextParent(parentpos)
				parentCompInfo = New FileInfo(parentRef.FoundPath)
				If parentCompInfo.Extension.Equals(".slddrw", StringComparison.InvariantCultureIgnoreCase) Then
					' With OnlyInLastVersion set, a drawing whose reference does not point to the
					' file's current version is skipped. GetNextParent has already advanced the
					' position, so Continue While does not loop forever.
					If MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings.OnlyInLastVersion Then
						If Not parentRef.File.CurrentVersion = parentRef.VersionRef Then
							Continue While
						End If
					End If
					Dim dataDrawing = New EpdmExchangeData With {
							.Action = My.Resources.Languages.Language.Action_SaveAs_Drawing,
							.ActionIndex = ExchangeAction.SaveAsGenerateNumber,
							.ActionPossible = ExchangeAction.SaveAsDirectory + ExchangeAction.SaveAsName + ExchangeAction.SaveAsGenerateNumber,
							.ComponentDirectory = parentCompInfo.DirectoryName,
							.ComponentName = parentCompInfo.Name,
							.ExchangeComponentDirectory = parent.ExchangeComponentDirectory,
							.ExchangeComponentName = _epdmFilenames.GetNewFileInstanceName(parentCompInfo.DirectoryName, parentCompInfo.Name),
							.FileExtension = parentCompInfo.Extension
					}
					_epdmFilenames.SetNewNameByPriority(dataDrawing, parentCompInfo, "", "")

					' In model-name mode the entry switches state and gets a placeholder name.
					' SaveComponent later derives the real name from the parent's new name.
					If MacroSheet.MacroSheetMain.GetInstance().Settings.GlobalSettings.DrawingSaveMode = DialogEnums.DrawingSaveModeEnum.ModelName Then
						With dataDrawing
							.SwitchState(ExchangeAction.SaveDrawingAsModelName)
							.ExchangeComponentName = My.Resources.Languages.Language.ExchangeName_UseModelName
						End With
					End If
					findingDrawings.Add(dataDrawing)
				End If
			End While

			Return findingDrawings

		End Function

		''' <summary>
		''' Executes the planned actions. Parts come first, then assemblies in reverse list order,
		''' then drawings. Assemblies are listed before their contents during the walk, so reversing
		''' handles nested assemblies before their containers. Drawings come last because they
		''' repoint references to their parent's already-saved new file.
		''' </summary>
		Friend Sub ProcessExchanges()
			'Extract the data collection
			Dim dataCollection = _exchangeDataList.Where(Function(data) data.ActionIndex = ExchangeAction.SaveAsGenerateNumber Or data.ActionIndex = ExchangeAction.SaveAsName Or data.ActionIndex = ExchangeAction.SaveDrawingAsModelName Or data.ActionIndex = ExchangeAction.Exchange).Select(Function(data) data).ToArray()

			'Process Parts
			ProcessCollection(dataCollection.Where(Function(exchangeData) exchangeData.FileExtension.Equals(".sldprt", StringComparison.InvariantCultureIgnoreCase)).ToArray())
			'Process Assemblies
			ProcessCollection(dataCollection.Where(Function(exchangeData) exchangeData.FileExtension.Equals(".sldasm", StringComparison.InvariantCultureIgnoreCase)).Reverse())
			'Process Drawings
			ProcessCollection(dataCollection.Where(Function(exchangeData) exchangeData.FileExtension.Equals(".slddrw", StringComparison.InvariantCultureIgnoreCase)).ToArray())

		End Sub

		''' <summary>
		''' Dispatches each entry by ActionIndex; entries with other states are ignored.
		''' </summary>
		Private Sub ProcessCollection(collection As IEnumerable(Of EpdmExchangeData))

			For Each exchangeData As EpdmExchangeData In collection
				Select Case exchangeData.ActionIndex
					Case ExchangeAction.SaveAsGenerateNumber, ExchangeAction.SaveAsName
						SaveComponent(exchangeData)
					Case ExchangeAction.Exchange
						ReplaceComponent(exchangeData)
					Case ExchangeAction.SaveDrawingAsModelName
						SaveComponent(exchangeData)
				End Select
			Next

		End Sub

		''' <summary>
		''' Replaces the component selected by its selection string in the active assembly with the
		''' file at the exchange path. Drawings are not components, so they report success without
		''' doing anything. The method returns False if the selection fails.
		''' </summary>
		Private Shared Function ReplaceComponent(exchangeData As EpdmExchangeData) As Boolean

			If exchangeData.FileExtension.Equals(".slddrw", StringComparison.InvariantCultureIgnoreCase) Then
				Return True
			End If

			'Calc the result filename
			Dim replacedComponentPath = Path.Combine(exchangeData.ExchangeComponentDirectory, exchangeData.ExchangeComponentName)
			Dim swAssemblyDocument = CType(MacroSheet.MacroSheetMain.GetInstance().GetActiveModelDoc(), AssemblyDoc)
			Dim result = False

			' The selection is cleared first so that only this component is affected by the
			' replace.
			MacroSheet.MacroSheetMain.GetInstance().GetActiveModelDoc().ClearSelection2(True)
			If MacroSheet.MacroSheetMain.GetInstance().GetActiveModelDoc().Extension.SelectByID2(exchangeData.SelectionString, "COMPONENT", 0.0, 0.0, 0.0, False, 0, Nothing, 0) Then
				result = swAssemblyDocument.ReplaceComponents(replacedComponentPath, "", True, True)
			End If

			Return result

		End Function

		''' <summary>
		''' Saves a copy of the document under its planned name, checks it into the vault and then
		''' repoints users of the old file. Parts and assemblies are swapped in the assembly;
		''' drawings get their parent model reference replaced. It returns whether the final step
		''' succeeded.
		''' </summary>
		Private Function SaveComponent(exchangeData As EpdmExchangeData) As Boolean

			Dim errors As Integer
			Dim warnings As Integer

			If Not Directory.Exists(exchangeData.ExchangeComponentDirectory) Then
				Directory.CreateDirectory(exchangeData.ExchangeComponentDirectory)
			End If

			'Set Seriennummer
			Try
				' A name containing "Generator<" is a placeholder. It is swapped for a vault
				' serial number plus the extension. If this fails, a message is shown and the
				' placeholder name is kept.
				If exchangeData.ExchangeComponentName.Contains("Generator<") Then
					exchangeData.ExchangeComponentName = _serialGenerator.GenerateSerNo(_epdmFilenames.SerialGeneratorName, 0, "0", 0, 0, 0, 0) + exchangeData.FileExtension
				End If
			Catch ex As Exception
				MessageBox.Show("Es gab einen Fehler beim ziehen einer Seriennummer für das Teil: " + exchangeData.ExchangeComponentName + vbCrLf + ex.Message)
			End Try

			' Looks up the parent entry by Id; the drawing branch relies on it to find the model's
			' old and new paths.
			Dim parentexchangeData As EpdmExchangeData = _exchangeDataList.Where(Function(data) data.Id.Equals(exchangeData.Parent)).FirstOrDefault()
			Dim saveToPathResult = False
			Dim newFileInfo As FileInfo
			Dim modelDocExtension As ModelDocExtension

			'If the exchangeData is a drawing, but the parent component has a new name, we rename the drawing name 
			If exchangeData.FileExtension.Equals(".slddrw", StringComparison.CurrentCultureIgnoreCase) Then

				If exchangeData.ActionIndex = ExchangeAction.SaveDrawingAsModelName Then
					' The base names are taken without extensions. For example, if parent
					' "A100.sldprt" becomes "B200.sldprt", drawing "A100-1.slddrw" becomes
					' "B200-1.slddrw", and a drawing not containing "A100" becomes "B200.slddrw".
					Dim parentCurrentName As String = parentexchangeData.ComponentName.Replace(parentexchangeData.FileExtension, "")
					Dim parentNewName As String = parentexchangeData.ExchangeComponentName.Replace(parentexchangeData.FileExtension, "")

					If exchangeData.ComponentName.Contains(parentCurrentName) Then
						exchangeData.ExchangeComponentName = exchangeData.ComponentName.Replace(parentCurrentName, parentNewName)
					Else
						exchangeData.ExchangeComponentName = parentNewName + exchangeData.FileExtension
					End If
				End If

				'If the exchangeData has a name change, check the targetname and set an iterator if necessary
				newFileInfo = New FileInfo(Path.Combine(exchangeData.ExchangeComponentDirectory, exchangeData.ExchangeComponentName))
				' Avoids overwriting an existing file by appending a counter. For example, if
				' "B200.slddrw" exists, it tries "B200(1).slddrw", then "B200(2).slddrw", and so
				' on until a free name is found.
				If File.Exists(newFileInfo.FullName) Then
					Dim tmpBaseFileName As String = exchangeData.ExchangeComponentName.Replace(exchangeData.FileExtension, "")
					Dim iterator = 1
					While File.Exists(newFileInfo.FullName)
						exchangeData.ExchangeComponentName = tmpBaseFileName + "(" + iterator.ToString() + ")" + exchangeData.FileExtension
						newFileInfo = New FileInfo(Path.Combine(exchangeData.ExchangeComponentDirectory, exchangeData.ExchangeComponentName))
						iterator += 1
					End While
				End If

				'Open the drawing from old name
				Dim oldDrawingDoc = CType(MacroSheet.MacroSheetMain.GetInstance().SwApp.OpenDoc6(Path.Combine(exchangeData.ComponentDirectory, exchangeData.ComponentName), swDocumentTypes_e.swDocDRAWING, swOpenDocOptions_e.swOpenDocOptions_Silent, "", errors, warnings), ModelDoc2)
				If oldDrawingDoc Is Nothing Then
					MessageBox.Show(String.Format(My.Resources.Languages.Language.Error_CouldNotOpenDocument, Path.Combine(exchangeData.ComponentDirectory, exchangeData.ComponentName)), My.Resources.Languages.Language.Error_CouldNotOpenDocument_Header, MessageBoxButtons.OK, MessageBoxIcon.Error)
					Return saveToPathResult
				End If

				modelDocExtension = oldDrawingDoc.Extension

			Else
				newFileInfo = New FileInfo(Path.Combine(exchangeData.ExchangeComponentDirectory, exchangeData.ExchangeComponentName))
				' Parts and assemblies are reached through their component in the open top-level
				' assembly.
				modelDocExtension = GetModelDoc2BySelectionString(exchangeData.SelectionString).Extension
			End If

			'SaveAs to new name
			saveToPathResult = modelDocExtension.SaveAs(newFileInfo.FullName, swSaveAsVersion_e.swSaveAsCurrentVersion, swSaveAsOptions_e.swSaveAsOptions_Silent Or swSaveAsOptions_e.swSaveAsOptions_Copy, Nothing, errors, warnings)

			'Document to Vault einlagern
			EpdmPartExchanger.PutDocumentToVault(newFileInfo.FullName)

			If exchangeData.FileExtension.Equals(".slddrw", StringComparison.CurrentCultureIgnoreCase) Then
				'Replace Reference in parent drawing
				Dim swApp As SldWorks = MacroSheet.MacroSheetMain.GetInstance().SwApp
				' Both drawing documents are closed so that ReplaceReferencedDocument can edit the
				' new drawing file on disk.
				swApp.CloseDoc(Path.Combine(exchangeData.ComponentDirectory, exchangeData.ComponentName))
				swApp.CloseDoc(newFileInfo.FullName)
				Dim replaceReferenceResult As Boolean = swApp.ReplaceReferencedDocument(newFileInfo.FullName, Path.Combine(parentexchangeData.ComponentDirectory, parentexchangeData.ComponentName), Path.Combine(parentexchangeData.ExchangeComponentDirectory, parentexchangeData.ExchangeComponentName))
				If Not replaceReferenceResult Then
					MessageBox.Show(My.Resources.Languages.Language.Error_CouldNotReplaceReferencedDocument, My.Resources.Languages.Language.Error_CouldNotReplaceReferencedDocument_Header, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If
			Else
				' For parts and assemblies, the success of the save is overridden by the success
				' of the replacement.
				saveToPathResult = ReplaceComponent(exchangeData)
			End If

			If Not saveToPathResult Then
				MessageBox.Show(String.Format(My.Resources.Languages.Language.Error_CouldNotSaveComponentToPath, exchangeData.ExchangeComponentName, exchangeData.ExchangeComponentDirectory), My.Resources.Languages.Language.Error_CouldNotSaveComponentToPath_Header, MessageBoxButtons.OK, MessageBoxIcon.Error)
			End If

			Return saveToPathResult

		End Function

		''' <summary>
		''' Selects the component by its selection string in the active document and returns the
		''' model of the first selected component. It returns Nothing when the selection or the
		''' lookup fails.
		''' </summary>
		Private Shared Function GetModelDoc2BySelectionString(selectionString As String) As ModelDoc2

			Dim result As ModelDoc2 = Nothing
			If MacroSheet.MacroSheetMain.GetInstance().GetActiveModelDoc().Extension.SelectByID2(selectionString, "COMPONENT", 0.0, 0.0, 0.0, False, 0, Nothing, 0) Then
				Dim selectedComponent As Component2 = MacroSheet.MacroSheetMain.GetInstance().GetActiveSelectionMan().GetSelectedObjectsComponent3(1, -1)
				If selectedComponent IsNot Nothing Then
					result = CType(selectedComponent.GetModelDoc2(), ModelDoc2)
				End If
			End If

			Return result

		End Function

		''' <summary>
		''' Redirects the target directory of every entry whose selection string matches exactly,
		''' using a case-sensitive comparison. A selection string shared by several entries changes
		''' all of them.
		''' </summary>
		Public Sub UpdateExchangeDataDirectories(selectionStringOfCompToChange As String, newDirectoryPath As String)

			For Each exchangeData As EpdmExchangeData In _exchangeDataList
				If String.Compare(exchangeData.SelectionString, selectionStringOfCompToChange) = 0 Then
					exchangeData.ExchangeComponentDirectory = newDirectoryPath
				End If

			Next
		End Sub
	End Class
End Namespace
