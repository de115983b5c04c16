' Works out the target directory and file name a component gets when it is exchanged, from two
' custom properties on its model, a configured serial generator and the files already present.
' Names are made unique by searching the vault for the same name and appending or raising a number
' in brackets until nothing is found. The vault handle is copied from EpdmPartExchanger when an
' instance is created, so instances must be made after a connection was set up there.
Imports System.IO
Imports EPDM.Interop.epdm
Imports SolidWorks.Interop.sldworks
Imports TalteVan.SwxCommon

Namespace EPDM
Friend Class EpdmFilenames
    Private ReadOnly _epdmVault As EdmVault5 = EpdmPartExchanger.EpdmVault
    Public Property SerialGeneratorName As String

    ''' <summary>
    ''' Reads the name and path properties named in the global settings from the open model and
    ''' passes them on together with the model's file path.
    ''' </summary>
    Friend Sub SetNewNameByPriority(exchangeData As EpdmExchangeData, activeChildModelDoc As ModelDoc2)
        Dim info As New System.IO.FileInfo(activeChildModelDoc.GetPathName)
        Dim saveNameProperty = SwxCustomProperties.GetPropertyValueFromModel(activeChildModelDoc, MacroSheet.MacroSheetMain.GetInstance.Settings.GlobalSettings.FileNameProp)
        Dim savePathProperty = SwxCustomProperties.GetPropertyValueFromModel(activeChildModelDoc, MacroSheet.MacroSheetMain.GetInstance.Settings.GlobalSettings.FilePathProp)
        SetNewNameByPriority(exchangeData, info, saveNameProperty, savePathProperty)
    End Sub

    ''' <summary>
    ''' Directory comes first: a path property is taken relative to the vault root, so "Parts\Steel"
    ''' becomes that subfolder of the root; otherwise the child's own directory is kept.
    ''' </summary>
    Friend Sub SetNewNameByPriority(exchangeData As EpdmExchangeData, childInfo As FileInfo, saveNameProperty As String, savePathProperty As String)
        SerialGeneratorName = MacroSheet.MacroSheetMain.GetInstance.Settings.GlobalSettings.EpdmSerialGenerator
        If savePathProperty.Length > 0 Then
            Dim newPath As String = Path.Combine(_epdmVault.RootFolderPath, savePathProperty)
            exchangeData.ExchangeComponentDirectory = newPath
        Else
            exchangeData.ExchangeComponentDirectory = childInfo.DirectoryName
        End If
        ' A configured serial generator wins over the name property: the name becomes a
        ' placeholder holding the generator name instead of a real file name.
        If SerialGeneratorName.Length > 0 Then
            Try
                exchangeData.ExchangeComponentName = "Generator<" & SerialGeneratorName & ">"
            Catch ex As System.Runtime.InteropServices.COMException
                ' This fallback uses the name property plus the child's extension and is made
                ' unique the same way as the branch below.
                exchangeData.ExchangeComponentName = saveNameProperty & childInfo.Extension
                If File.Exists(Path.Combine(exchangeData.ExchangeComponentDirectory, exchangeData.ExchangeComponentName)) Then
                    exchangeData.ExchangeComponentName = GetNewFileInstanceName(exchangeData.ExchangeComponentDirectory, exchangeData.ExchangeComponentName)
                End If
            End Try
        Else
            ' With neither property set the name is left as it was, although the directory has
            ' already been set above.
            If saveNameProperty.Length = 0 And savePathProperty.Length = 0 Then
                Exit Sub
            End If
            If saveNameProperty.Length > 0 Then
                exchangeData.ExchangeComponentName = saveNameProperty & childInfo.Extension
                ' The existence check looks at the file system, while the renaming searches the
                ' vault in that directory.
                If File.Exists(Path.Combine(exchangeData.ExchangeComponentDirectory, exchangeData.ExchangeComponentName)) Then
                    exchangeData.ExchangeComponentName = GetNewFileInstanceName(exchangeData.ExchangeComponentDirectory, exchangeData.ExchangeComponentName)
                End If
            Else
                ' Without a name property the child's own name is kept, so "part.sldprt" stays
                ' "part.sldprt".
                exchangeData.ExchangeComponentName = Path.GetFileNameWithoutExtension(childInfo.Name) & childInfo.Extension
            End If
        End If
    End Sub

    ''' <summary>
    ''' Searches only the given folder, not its subfolders; when the folder is not found in the
    ''' vault the start folder is left unset.
    ''' </summary>
    Friend Function GetNewFileInstanceName(pathname As String, filename As String) As String
        Dim sSearch As IEdmSearch5 = Nothing
        Try
            sSearch = _epdmVault.CreateSearch
            sSearch.FindFiles = True
            sSearch.FindFolders = False
            sSearch.FileName = filename
            sSearch.Recursive = False
            If _epdmVault.GetFolderFromPath(pathname) IsNot Nothing Then
                sSearch.StartFolderID = _epdmVault.GetFolderFromPath(pathname).ID
            End If
        Catch ex As NullReferenceException

        End Try

        Dim searchResult As IEdmSearchResult5 = sSearch.GetFirstResult
        Dim newFilename As String = filename
        Dim instance As UShort = 0
        Dim number As UShort

        ' Each hit moves on to the next candidate until the search finds nothing. If the original
        ' name has brackets, the number inside is raised, e.g. "Part (3).sldprt" becomes "Part
        ' (4).sldprt". Otherwise a counter from 0 is appended: "Part.sldprt" becomes "Part
        ' (0).sldprt", then "Part (1).sldprt". The branch depends on the original name, so the
        ' counter path continues even once newFilename holds brackets.
        Do Until searchResult Is Nothing
            If filename.Contains("(") And filename.Contains(")") Then
                ' The number is taken between the first "(" and the first ")" of the current
                ' candidate and has to parse as a UShort.
                Dim beginning As UShort = newFilename.IndexOf("(", StringComparison.InvariantCulture) + 1
                Dim ending As UShort = newFilename.IndexOf(")", StringComparison.InvariantCulture)
                Dim numberText As String = newFilename.Substring(beginning, ending - beginning)
                number = Convert.ToUInt16(numberText)
                newFilename = newFilename.Replace("(" & numberText & ")", "(" & (number + 1).ToString & ")")
            Else
                newFilename = Path.GetFileNameWithoutExtension(filename) & " (" & instance.ToString & ")" & Path.GetExtension(filename)
                instance += 1
            End If
            sSearch.FileName = newFilename
            searchResult = sSearch.GetFirstResult
        Loop
        Return newFilename
    End Function

    ''' <summary>
    ''' Uses the name property value plus the child's extension, else the child's current name, then
    ''' makes it unique in the child's directory; a name with no vault hit comes back unchanged.
    ''' </summary>
    Friend Function GetNewFilename(childCompFileInfo As FileInfo, childModelDoc As ModelDoc2) As String
        Dim filenameProperty = MacroSheet.MacroSheetMain.GetInstance.Settings.GlobalSettings.FileNameProp
        Dim newFilename As String = childCompFileInfo.Name
        If filenameProperty.Length > 0 Then
            Dim pValue = SwxCustomProperties.GetPropertyValueFromModel(childModelDoc, filenameProperty)
            If pValue.Length > 0 Then
                newFilename = pValue & childCompFileInfo.Extension
            End If
        End If
        newFilename = GetNewFileInstanceName(childCompFileInfo.DirectoryName, newFilename)
        Return newFilename
    End Function

    ''' <summary>
    ''' The path property value is returned as given, not combined with the vault root as
    ''' SetNewNameByPriority does; an empty setting or value keeps the child's directory.
    ''' </summary>
    Friend Function GetNewDirectory(childCompFileInfo As FileInfo, childModelDoc As ModelDoc2) As String
        Dim filePathProperty = MacroSheet.MacroSheetMain.GetInstance.Settings.GlobalSettings.FilePathProp
        Dim directory As String = childCompFileInfo.DirectoryName
        If filePathProperty.Length > 0 Then
            Dim pValue = SwxCustomProperties.GetPropertyValueFromModel(childModelDoc, filePathProperty)
            If pValue.Length > 0 Then
                directory = pValue
            End If
        End If
        Return directory
    End Function

End Class
End Namespace
