Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.IO

Namespace SwxObjectDataSetters
''' <summary>Library feature rows of a part (SWLIBPOSFOLDER): the row's value names the library feature file.</summary>
Public NotInheritable Class SwxLibraryFeature
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Inserts the library feature file named in the row's value into the active part, unless a
    ''' feature of that name is there already. A missing file is logged against the row.
    ''' </summary>
    Public Shared Sub InsertLibraryFeature(data As MacroSheetDataRow)
        Dim part = TryCast(MacroSheetMain.GetInstance().GetActiveModelDoc(), SolidWorks.Interop.sldworks.PartDoc)
        Dim libraryFile = If(data.ObjectValue, "")
        If part Is Nothing OrElse Not System.IO.File.Exists(libraryFile) Then
            MacroSheetLog.WriteLogMessage(String.Format(My.Resources.Languages.Language.Error_ElementCouldNotBeSelected, libraryFile), NLog.LogLevel.Error, data.RowNumber)
            Return
        End If
        If part.FeatureByName(System.IO.Path.GetFileNameWithoutExtension(libraryFile)) Is Nothing Then
            part.InsertLibraryFeature(libraryFile)
        End If
    End Sub
End Class
End Namespace
