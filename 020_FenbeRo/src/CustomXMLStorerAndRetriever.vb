' Keeps a model description as JSON in a custom XML part of an Excel workbook, with options in an
' Options child element. Each constructor finds the first part whose root element is ModelMaker.
' Paths and FilePointers go through the Open XML SDK read-only. A live NetOffice Workbook is read
' through its CustomXMLParts. RawNativeSourceModelDefn and OptionInfo then read that document
' lazily. To write, set RawNativeSourceModelDefn and call WriteToCustomXML, which rebuilds the
' document, saves it to a temporary file and puts it into the workbook file.
Imports System.IO

Imports DocumentFormat.OpenXml.Packaging
Imports System.Xml.Linq
Imports NetOffice.ExcelApi
Imports System.Diagnostics.CodeAnalysis

''' <summary>
''' A class which retrieves custom XML from a specific file
''' </summary>
Public Class CustomXMLStorerAndRetriever

    ''' <summary>
    ''' Cached options, filled on the first read of OptionInfo.
    ''' </summary>
    Private _OptionInfo As ModelMakerOptions

    ''' <summary>
    ''' The JSON text carried as the CDATA content of the ModelMaker root. It is read from the
    ''' loaded document on demand, or set before writing.
    ''' </summary>
    Private _modelDescriptionAsJSON As String

    ''' <summary>
    ''' Stays Nothing when no matching part was found or the path was empty, so the readers that
    ''' reach its Root need a loaded document.
    ''' </summary>
    Private _xDocumentCustomXMLToFromFile As XDocument 'document which will contain the ModelMaker XML
    Private _hasCustomXML As Boolean
    Private _rootElement As XElement

    ''' <summary>
    ''' Used as the relationship id when the part is added; parts are recognised by their root
    ''' element name, not by this id.
    ''' </summary>
    Public Const ModelMakerCustomXMLPartID As String = "ModelMaker"
    Private Const _optionsRootElementName As String = "Options"
    Private Const _descriptionRootElementName As String = "Description"

    Private Const _mmRootElementName As String = "ModelMaker"

    Public Sub New(SpreadsheetFullPath As String)

        getXML(SpreadsheetFullPath)


    End Sub

    Public Sub New(SpreadsheetPointer As FilePointer)

        getXML(SpreadsheetPointer.ToString)

    End Sub

    Public Sub New(WkBook As Workbook)

        getXML(WkBook)

    End Sub

    ''' <summary>
    ''' Returns the first part whose root element is ModelMaker, as the other readers match it.
    ''' Returns Nothing when there is no workbook, no parts or no match.
    ''' </summary>
    Public Shared Function GetModelMakerCustomXML(xlBook As Workbook) As NetOffice.OfficeApi.CustomXMLPart
        If xlBook Is Nothing Then
            Return Nothing
        ElseIf xlBook.CustomXMLParts Is Nothing Then
            Return Nothing
        ElseIf xlBook.CustomXMLParts.Count = 0 Then
            Return Nothing
        Else

            For Each MMXMLPart As NetOffice.OfficeApi.CustomXMLPart In xlBook.CustomXMLParts
                ' XDocument.Parse throws on a part whose XML is malformed, so such a part ends the
                ' search with an exception instead of being skipped.
                If XDocument.Parse(MMXMLPart.XML).Root.Name = _mmRootElementName Then
                    System.Diagnostics.Trace.WriteLine("Found applicable custom XML part")
                    Return MMXMLPart
                End If
            Next

            Return Nothing


        End If
    End Function

    Private Sub getXML(wkBook As Workbook)


        ' Cleared first so that every early exit below leaves HasCustomXML false.
        _hasCustomXML = False

        If wkBook Is Nothing OrElse wkBook.CustomXMLParts Is Nothing OrElse wkBook.CustomXMLParts.Count = 0 Then Exit Sub

        Dim XDoc As XDocument

        For Each MMXMLPart As NetOffice.OfficeApi.CustomXMLPart In wkBook.CustomXMLParts

            XDoc = XDocument.Parse(MMXMLPart.XML)

            If XDoc.Root.Name = CustomXMLStorerAndRetriever._mmRootElementName Then
                ' Same match as GetModelMakerCustomXML, but the parsed document is kept rather
                ' than the part.
                _xDocumentCustomXMLToFromFile = XDoc
                _hasCustomXML = True
                Exit Sub
            End If

        Next

    End Sub

    Private Sub getXML(filePath As String)

        ' An empty path returns without touching _hasCustomXML, which keeps its default of False.
        If String.IsNullOrEmpty(filePath) Then Exit Sub

        Dim xDoc = retrieveCustomXMLFromFile(filePath)

        If xDoc Is Nothing Then

            _hasCustomXML = False

        Else

            _hasCustomXML = True
            _xDocumentCustomXMLToFromFile = xDoc

        End If
    End Sub

    Public ReadOnly Property HasCustomXML As Boolean
        Get
            Return _hasCustomXML
        End Get
    End Property

    Public Sub WriteToCustomXML(FullNameOfExcelFileToWriteTo As FilePointer)

        Dim nodeCDATA As XNode
        ' A fresh document replaces any loaded one, so the part written holds only the ModelMaker
        ' root and its CDATA, without an Options element.
        _xDocumentCustomXMLToFromFile = New XDocument

        ' The field is used directly, not through the lazy getter, so set RawNativeSourceModelDefn
        ' before calling.
        nodeCDATA = New XCData(_modelDescriptionAsJSON)

        _rootElement = New XElement(_mmRootElementName, nodeCDATA)

        _xDocumentCustomXMLToFromFile.Add(_rootElement)

        addXMLToExcelAndSave(FullNameOfExcelFileToWriteTo)

        _hasCustomXML = True

    End Sub

    Private Function saveXMLToTempFile(xmlToWrite As XDocument) As String

        ' GetTempFileName creates an empty file and returns its path; Save then overwrites that
        ' file.
        Dim TmpFileName = Path.GetTempFileName()

        xmlToWrite.Save(TmpFileName)

        Return TmpFileName

    End Function

    Public Property OptionInfo As ModelMakerOptions
        Get
            If _OptionInfo Is Nothing Then
                ' RetrieveOptions returns Nothing when no document is loaded, which leaves the
                ' cache empty, so the next read tries again.
                _OptionInfo = RetrieveOptions()
            End If
            Return _OptionInfo
        End Get
        Set(value As ModelMakerOptions)
            _OptionInfo = value
        End Set
    End Property

    Public Property RawNativeSourceModelDefn As String
        Get
            If _modelDescriptionAsJSON = "" Then
                ' An unset field counts as empty here, because VB's string = treats Nothing like
                ' an empty string. The first read therefore loads the text from the document and
                ' caches it.
                Me._modelDescriptionAsJSON = retrieveRawNativeSourceFile()
            End If
            Return _modelDescriptionAsJSON
        End Get
        Set(value As String)
            _modelDescriptionAsJSON = value
        End Set
    End Property

    Private Sub addXMLToExcelAndSave(xlFileFullName As FilePointer)

        ' The XML goes through a temporary file because FeedData takes a stream; the file is
        ' deleted at the end.
        Dim TmpFileName = saveXMLToTempFile(_xDocumentCustomXMLToFromFile)

        Try

            ' Opening with True allows editing, and closing the package saves the new part into
            ' the file.
            Using document As SpreadsheetDocument = SpreadsheetDocument.Open(xlFileFullName.ToString, True)

                Dim mainPart As WorkbookPart = document.WorkbookPart

                ' The old ModelMaker part is removed first so that the file keeps one such part
                ' instead of gaining another on each write.
                Me.DeleteModelMakerCustomXMLPart(mainPart)

                Dim customXmlPart1 As CustomXmlPart = mainPart.AddCustomXmlPart(CustomXmlPartType.CustomXml, ModelMakerCustomXMLPartID)

                Using fileStream As FileStream = New FileStream(TmpFileName, FileMode.Open)
                    ' FeedData copies the temporary file's contents into the new part.
                    customXmlPart1.FeedData(fileStream)
                    fileStream.Close()
                End Using

                document.Close()

            End Using

        Catch ex As IOException

            ' Only IOExceptions raised from the ZIP layer, told apart by their stack trace, are
            ' reported to the user and telemetry and swallowed. Any other IOException is rethrown.
            If ex.StackTrace.Contains("Zip.ZipArchive") Then

                MsgBox("You tried to update part of a ZIP file, but this was not possible because the ZIP " &
                       "file is open in another program (possibly File Explorer). Please unzip the file and try again.")
                Telemetry.SubmitIssue("ZIP archive problem", Nothing)

            Else
                Throw
            End If
        End Try

        If File.Exists(TmpFileName) Then File.Delete(TmpFileName)

    End Sub

    Private Sub DeleteModelMakerCustomXMLPart(mainPart As WorkbookPart)

        If mainPart.CustomXmlParts.Count > 0 Then

            For Each xmlPart As CustomXmlPart In mainPart.CustomXmlParts

                ' Parts are matched by root element name, as in the readers, and each part's
                ' stream is parsed in full to check it.
                If XDocument.Load(xmlPart.GetStream).Root.Name = CustomXMLStorerAndRetriever._mmRootElementName Then
                    'This is the ModelMaker specific XMLPart
                    mainPart.DeletePart(mainPart.GetIdOfPart(xmlPart))
                    ' Stops after the first deletion, so enumeration does not go on over a
                    ' collection that has just changed; a second ModelMaker part would stay in
                    ' place.
                    Exit Sub
                End If
            Next

        End If

    End Sub

    Private Function retrieveRawNativeSourceFile() As String

        Dim rootElement As XElement

        ' Requires a loaded document, so read this only when HasCustomXML is true or after a
        ' write.
        rootElement = Me._xDocumentCustomXMLToFromFile.Root 'I could remove the root first and look for text, but at least we only have one element for now

        ' Returns the text of the first CDATA child of the root, skipping plain text and element
        ' children.
        For Each xNode As XNode In rootElement.Nodes 'Only one node in this case

            Dim x As XCData = TryCast(xNode, XCData)

            If x IsNot Nothing Then

                Return x.Value()

            End If
        Next

        ' Reached when the root has no CDATA child, for example an empty ModelMaker element.
        Throw New ArgumentOutOfRangeException

    End Function

    Private Function RetrieveOptions() As ModelMakerOptions

        Dim OptionElement As XElement

        ' A missing document makes the Root access throw, which gives Nothing. A document without
        ' an Options child instead passes Nothing to the ModelMakerOptions constructor.
        Try
            OptionElement = Me._xDocumentCustomXMLToFromFile.Root.Element(CustomXMLStorerAndRetriever._optionsRootElementName)
        Catch ex As Exception
            Return Nothing
        End Try


        Return New ModelMakerOptions(OptionElement)

    End Function


    Private Function retrieveCustomXMLFromFile(xlFileFullName As String) As XDocument

        If xlFileFullName.StartsWith("file:///") Then
            xlFileFullName = xlFileFullName.Substring(8)
        End If

        ' A missing file is reported to telemetry and the user and yields Nothing, so the
        ' constructor leaves HasCustomXML false.
        If Not File.Exists(xlFileFullName) Then
            Telemetry.SubmitIssue("Could not find the file " & xlFileFullName, Nothing)
            MsgBox("Could not find the file " & xlFileFullName & ". Please check that it is accessible and try again.", MsgBoxStyle.OkOnly, "Calmeto")
            Return Nothing
        End If

        Try

            ' False opens the package read-only. The returned XDocument is loaded into memory, so
            ' it stays usable after the package is closed.
            Using document As SpreadsheetDocument = SpreadsheetDocument.Open(xlFileFullName, False)

                Dim mainPart As WorkbookPart = document.WorkbookPart

                If mainPart.CustomXmlParts.Count = 0 Then
                    document.Close()
                    Return Nothing 'The file doesn't contain any custom parts so there is no XML to load
                End If

                For Each xmlPart As CustomXmlPart In mainPart.CustomXmlParts

                    Dim replXMLPart = XDocument.Load(xmlPart.GetStream)

                    If replXMLPart.Root.Name = _mmRootElementName Then
                        document.Close() 'We have everything we want to load, and we don't want an error to result from the save, so close the document
                        Return replXMLPart
                    End If
                Next

                document.Close()

            End Using
        Catch f As FileNotFoundException

            ' This handler comes before the IOException one because FileNotFoundException derives
            ' from IOException and would otherwise get the in-use message.
            Dim s = "Could not find the file " & xlFileFullName & ". Please check that it is accessible and try again."
            Telemetry.SubmitIssue(s, Nothing)
            MsgBox(s, MsgBoxStyle.OkOnly, "Calmeto")

        Catch i As IOException

            ' Any other IOException, such as a lock held by another program, gets the in-use
            ' message, and each handled error falls through to Return Nothing.
            Dim s = xlFileFullName & " is in use. It may be being synchronised by DropBox or OneDrive. Please wait a minute and try again."
            Telemetry.SubmitIssue(s, Nothing)
            MsgBox(s, MsgBoxStyle.OkOnly, "Calmeto")

        End Try

        Return Nothing

    End Function

End Class
