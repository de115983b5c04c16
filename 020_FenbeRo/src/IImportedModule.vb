''' <summary>
''' Represents an individual module imported from elsewhere.
''' </summary>
Public Interface IImportedModule
    'Date at which the module was last updated.
    Property DateLastImported() As Date

    ''' <summary>
    ''' Held as a Uri rather than a string, so it is already parsed.
    ''' </summary>
    ReadOnly Property SourceURL() As Uri
End Interface
