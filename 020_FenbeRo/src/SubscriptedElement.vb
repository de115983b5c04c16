''' <summary>
''' Pairs a source-model variable with the subscript elements that index it, both held as public
''' fields set by the constructor.
''' </summary>
Friend Class SubscriptedElement
    Public Variable As ISourceModelVariable
    Public Subscripts As MMElements

    Public Sub New(var As ISourceModelVariable, subs As MMElements)
        Variable = var
        Subscripts = subs
    End Sub
End Class
