''' <summary>
''' Pairs a copy node and a paste node that belong to an original equation node, and keeps their
''' names derived from that node's name. The shared helpers build each standard name by adding a
''' suffix. UpdateNames compares each node against its standard name and renames it through the copy
''' node's parent when they differ.
''' </summary>
Public Class AssociatedOptimisationNodes
    Private ReadOnly _copyNode As IEquationNode
    Private ReadOnly _pasteNode As IEquationNode

    Public Sub New(ByVal copyNode As IEquationNode, ByVal pasteNode As IEquationNode)
        _copyNode = copyNode
        _pasteNode = pasteNode
    End Sub

    Public ReadOnly Property CopyNode As IEquationNode
        Get
            Return _copyNode
        End Get
    End Property

    Public ReadOnly Property PasteNode As IEquationNode
        Get
            Return _pasteNode
        End Get
    End Property

    ''' <summary>
    ''' Updates associated nodes with the passed in value (should be the new name of the original node) 
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub UpdateNames(ByVal value As String)

        ' Both renames ask the copy node's parent for a free name, so the paste node's own parent
        ' is never consulted.
        Dim parent = _copyNode.Parent

        Dim tmpCopyName = StandardCopyName(value)
        Dim tmpPasteName = StandardPasteName(value)

        ' A node that already has the standard name is left alone. Otherwise it gets whatever
        ' UnusedName returns, which need not equal the standard name.
        If Not _copyNode.Name = tmpCopyName Then
                _copyNode.Name = parent.UnusedName(True, StandardCopyName(value))
        End If

        If Not _pasteNode.Name = tmpPasteName Then
            _pasteNode.Name = parent.UnusedName(True, StandardPasteName(value))
        End If
    End Sub

    ''' <summary>
    ''' For example, "Rev" becomes "Rev_copy", and StandardPasteName gives "Rev_paste".
    ''' </summary>
    Public Shared Function StandardCopyName(ByVal baseName As String) As String
        Return baseName & "_copy"
    End Function


    Public Shared Function StandardPasteName(ByVal baseName As String) As String
        Return baseName & "_paste"
    End Function
End Class
