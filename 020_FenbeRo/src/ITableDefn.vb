''' <summary>
''' A table shown on a dashboard. Like a chart, it is a tile, found on the dashboard sheet by its
''' title.
''' </summary>
Public Interface ITableDefn
    Inherits IDashboardTile
End Interface
