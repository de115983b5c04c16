''' <summary>
''' Contains the information needed to create or update a chart.
''' This is an MVVC-style object that can be edited by a Windows control.
''' Manages all information needed to display a chart.
''' </summary>
Public Interface IChartDefn
    Inherits IDashboardTile

    ''' <summary>
    ''' Type of chart to plot.  Only a few of these will be implemented at any time.
    ''' Since we're using Spreadsheetgear. these numbers are the same as that uses.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Property ChartType As SpreadsheetGear.Charts.ChartType

End Interface
