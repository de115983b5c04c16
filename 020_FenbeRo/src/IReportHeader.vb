''' <summary>
''' Declares report heading state: header and sub-header flags, a HeadingLevel with Promote and
''' Demote, a name and the parent report.
''' </summary>
Public Interface IReportHeader
    ReadOnly Property IsReportHeader As Boolean
    ReadOnly Property IsReportSubHeader As Boolean
    Property HeadingLevel As Integer
    Sub Demote()
    Sub Promote()
    Property Name As String
    Property ParentReport As IReport

End Interface
