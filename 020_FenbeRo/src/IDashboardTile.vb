''' <summary>
''' Title is used to locate a tile on the dashboard sheet, so tiles on one sheet need distinct
''' titles.
''' </summary>
Public Interface IDashboardTile
    ''' <summary>
    ''' The list of ISourceModelVariable items that say where we read data from.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Property SourceData As List(Of ISourceModelVariable)
    ''' <summary>
    ''' Every chart/table must have a title for displaying and for locating on the dashboard sheet.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Property Title As String
End Interface
