''' <summary>
''' A line item from the API, as LineItem holds it.
''' </summary>
Public Interface ILineItem
    Property ComponentToUse As String
    Property CustomFormulas As List(Of String)
    Property Label As String
    Property LineItemID As String
    Property Parameters As Dictionary(Of String, String)
    Property Unit As String
    Property IsCost As Boolean
End Interface
