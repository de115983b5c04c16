''' <summary>
''' Defines what list of items should be outputted as whole returned to C#
''' </summary>
<Serializable()>
Public Class Output
    Implements IOutput

    ''' <summary>
    ''' Groups output line items under an ID and a sheet name. Each line item refers to a line item
    ''' by its LineItemID string.
    ''' </summary>
    Public Property OutputID As String Implements IOutput.OutputID
    Public Property OutputLineItems As List(Of OutputLineItem) Implements IOutput.OutputLineItems
    Public Property SheetName As String Implements IOutput.SheetName

    Public Sub New(ByVal outputId As String, ByVal outputLineItems As List(Of OutputLineItem), ByVal sheetName As String)
        Me.OutputID = outputId
        Me.OutputLineItems = outputLineItems
        Me.SheetName = sheetName
    End Sub
End Class

<Serializable()>
Public Class OutputLineItem
    Implements IOutputLineItem

    Public Property LineItemID As String Implements IOutputLineItem.LineItemID
    Public Property Style As String Implements IOutputLineItem.Style
    Public Property BlankLineAfter As Boolean Implements IOutputLineItem.BlankLineAfter

    ''' <summary>
    ''' The switchSign argument goes into SwitchSignForReport, which is declared below the
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal lineItemId As String, ByVal style As String, ByVal blankLineAfter As Boolean, ByVal switchSign As Boolean)
        Me.LineItemID = lineItemId
        Me.Style = style
        Me.BlankLineAfter = blankLineAfter
        Me.SwitchSignForReport = switchSign
    End Sub
    ''' <summary>
    ''' DefaultValue only records False as the default for serializers and designers and does not
    ''' assign it. A Boolean already starts as False.
    ''' </summary>
    <ComponentModel.DefaultValue(False)>
    Property SwitchSignForReport As Boolean

End Class
