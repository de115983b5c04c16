''' <summary>
''' Event data for a merge: whether to create a duplicate, the new name, and which equation node's
''' equation takes precedence. SuffixForSecondItem is set only through its public field.
''' </summary>
Public Class MergeEventArgs
    Inherits EventArgs

    Public NewName As String
    Public VarThatTakesPrecedenceForEquation As IEquationNode
    Public CreateDuplicate As Boolean
    Public SuffixForSecondItem As String

    Public Sub New(createDuplicate As Boolean, name As String, diagNodeWithPrecedence As IEquationNode)
        Me.CreateDuplicate = createDuplicate
        Me.NewName = name
        Me.VarThatTakesPrecedenceForEquation = diagNodeWithPrecedence
    End Sub

    Public Sub New()
        'default version
    End Sub

End Class
