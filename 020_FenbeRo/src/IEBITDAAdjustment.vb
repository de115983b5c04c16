''' <summary>
''' Interface that captures information about a single EBITDA adjustment.
''' </summary>
Public Interface IEBITDAAdjustment
    'Name of the adjustment
    Property Name As String
    'Type of EBITDA Adjustment
    Property Type As String
End Interface
