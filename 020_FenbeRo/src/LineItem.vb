''' <summary>
''' Defines a line item from the API. Does not include base model functions. See item from base model object
''' </summary>
<Serializable()>
Public Class LineItem
    Implements ILineItem

    ''' <summary>
    ''' All members are plain settable properties with no validation, so any of them may be Nothing
    ''' unless the caller supplies a value.
    ''' </summary>
    Public Property ComponentToUse As String Implements ILineItem.ComponentToUse
    Public Property CustomFormulas As List(Of String) Implements ILineItem.CustomFormulas
    Public Property Label As String Implements ILineItem.Label
    Public Property LineItemID As String Implements ILineItem.LineItemID
    Public Property Parameters As Dictionary(Of String, String) Implements ILineItem.Parameters
    Public Property Unit As String Implements ILineItem.Unit
    Public Property IsCost As Boolean Implements ILineItem.IsCost

    ''' <summary>
    ''' Each argument is stored as passed. The list and dictionary keep the caller's references, so
    ''' later changes on either side are seen by both.
    ''' </summary>
    Public Sub New(ByVal componentToUse As String, ByVal customFormulas As List(Of String), ByVal label As String, ByVal lineItemId As String, ByVal parameters As Dictionary(Of String, String), ByVal unit As String, ByVal isCost As Boolean)
        Me.ComponentToUse = componentToUse
        Me.CustomFormulas = customFormulas
        Me.Label = label
        Me.LineItemID = lineItemId
        Me.Parameters = parameters
        Me.Unit = unit
        Me.IsCost = isCost
    End Sub
End Class
