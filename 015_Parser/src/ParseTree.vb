' Defines the syntax tree for formulas: a root ParseTree and the ParseNode elements beneath it.
' The root serves three purposes: printing the tree, starting evaluation, and searching for
' function calls such as BEG and PREVIOUSVALUE, including calls whose single argument is a given
' variable. Evaluation is a dispatch on each node's token type to overridable Eval methods that a
' derived node class must supply. Nodes also compute on demand whether their subtree is constant
' and collect the names of any variables that make it not constant.
Imports System.Xml.Serialization
Imports System.Text

''' <summary>
''' Root of a parse: its own token is a synthetic Start token, and the parsed formula hangs below it
''' as child nodes.
''' </summary>
<Serializable()> Public Class ParseTree
    Inherits ParseNode
    Public Skipped As List(Of Token)
    Public Sub New()
        MyBase.New(New Token(), "ParseTree")
        Me.Token.Type = TokenType.Start
        Me.Token.Text = "Root"
        ' Starts empty for each tree; tokens placed here are not part of the node hierarchy.
        Me.Skipped = New List(Of Token)
    End Sub
    ''' <summary>
    ''' Produces one line per node, depth first, indenting two spaces per level; for example, root
    ''' at 0, a child at 2 and a grandchild at 4.
    ''' </summary>
    Public Function PrintTree() As String
        Dim sb As New StringBuilder
        PrintNode(sb, Me, 0)
        Return sb.ToString()
    End Function
    Private Sub PrintNode(sb As StringBuilder, node As ParseNode, indent As Integer)
        Dim spaces As String = "".PadLeft(indent, " "c)
        sb.Append(spaces)
        sb.AppendLine(node.Text)
        For Each childnode As ParseNode In node.Nodes
            PrintNode(sb, childnode, indent + 2)
        Next
    End Sub
    ''' <summary>
    ''' Evaluation starts at the first child, with the tree itself passed as the context, so it
    ''' needs a tree with at least one node.
    ''' </summary>
    Public Overloads Function Eval(ParamArray paramlist As Object()) As Object
        Return Nodes(0).Eval(Me, paramlist)
    End Function

    ''' <summary>
    ''' Parses the text and then applies the tree-based overload below.
    ''' </summary>
    Public Shared Function ParsedFormulaContainsBEGFunctionNoArgs(formula As String) As Boolean
        Return ParsedFormulaContainsBEGFunctionNoArgs(parseFn(formula))
    End Function
    ''' <summary>
    ''' Null or empty text is turned into "" before the cache lookup, and a parse with any error
    ''' yields Nothing rather than a partial tree.
    ''' </summary>
    Private Shared Function parseFn(formulaText As String) As ParseTree
        If String.IsNullOrEmpty(formulaText) Then
            formulaText = ""
        End If
        Dim parser As ParseTree = ParserCached.ParserTreeFor(formulaText)
        If parser.Errors.Any Then
            Return Nothing
        End If
        Return parser
    End Function

    Public Shared Function ParsedFormulaContainsBEGFunctionNoArgs(parsedSource As ParseTree) As Boolean
        ' A formula that did not parse gives Nothing here, and so holds no BEG call.
        If parsedSource Is Nothing Then Return False
        ' Only the first BEG call in depth-first order is examined; any later BEG calls are not
        ' checked.
        Dim begNode As ParseNode = findChildNodeWithFunctionOfName(parsedSource, "BEG")
        If begNode Is Nothing Then Return False
        ' True only when the parent of that BEG node has exactly three children.
        Return begNode.Parent.Nodes.Count = 3
    End Function
    Public Shared Function ContainsBEGWithSelfRef(formula As String, rootNode As ParseNode, nameWithBrackets As String) As ParseNode
        ' A case-sensitive substring check skips the tree walk for formulas that cannot contain
        ' the name.
        If Not formula.Contains("BEG") Then
            Return Nothing
        End If
        Return containsFnWithSelfRef(formula, "BEG", rootNode, nameWithBrackets)
    End Function
    Public Shared Function ContainsPREVIOUSVALUEWithSelfRef(formula As String, rootNode As ParseNode, nameWithBrackets As String) As ParseNode
        If Not formula.Contains("PREVIOUSVALUE") Then
            Return Nothing
        End If
        Return containsFnWithSelfRef(formula, "PREVIOUSVALUE", rootNode, nameWithBrackets)
    End Function

    ''' <summary>
    ''' Does a depth-first search and returns the first function node named fnName whose argument is
    ''' the variable. An empty fnName accepts any function. Because the name is upper-cased before
    ''' comparison, fnName must itself be upper case to match. The formula argument is only passed
    ''' on through the recursion.
    ''' </summary>
    Private Shared Function containsFnWithSelfRef(formula As String, fnName As String, rootNode As ParseNode, varNameWithBrackets As String) As ParseNode
        If rootNode Is Nothing Then Throw New ArgumentNullException(NameOf(rootNode))
        Dim t = rootNode.Token
        If t Is Nothing Then Return Nothing
        If (t.Type = TokenType.FN OrElse t.Type = TokenType.FnWithArgs) AndAlso Not String.IsNullOrEmpty(t.Text) Then
            Dim name As String = t.Text.ToUpperInvariant
            ' Requires the parent to have at least three children, and reads the third of them as
            ' the argument.
            If (String.IsNullOrEmpty(fnName) OrElse name = fnName) AndAlso rootNode.Parent.Nodes.Count > 2 Then
                ' The call refers to the variable when its only argument is that variable.
                Dim arg = rootNode.Parent.Nodes(2)
                ' Descends through single-child wrapper nodes until reaching a node with zero or
                ' several children, so a variable nested in, for example, an expression-to-primary
                ' chain is still recognised.
                While arg.Nodes.Count = 1
                    arg = arg.Nodes(0)
                End While
                ' The comparison includes the brackets and ignores case, so "[Sales]" matches
                ' "[SALES]" but not "Sales".
                If arg.Token.Type = TokenType.VARIABLE AndAlso String.Equals(arg.Token.Text, varNameWithBrackets, StringComparison.OrdinalIgnoreCase) Then
                    Return rootNode
                End If
            End If
        End If
        If rootNode.Nodes IsNot Nothing Then
            For Each node In rootNode.Nodes
                Dim foundNode = containsFnWithSelfRef(formula, fnName, node, varNameWithBrackets)
                If foundNode IsNot Nothing Then
                    Return foundNode
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Follows the first child at each level until reaching a node with no children, which gives
    ''' the leftmost leaf.
    ''' </summary>
    Public Shared Function FindLeaf(pNode As ParseNode) As ParseNode
        If pNode.Nodes.Count > 0 Then
            Return FindLeaf(pNode.Nodes(0))
        Else
            Return pNode
        End If
    End Function

    ''' <summary>
    ''' A pre-order search: the node itself is tested before its children, and the first match wins.
    ''' The same name rules apply as in containsFnWithSelfRef, and an empty fnName returns the first
    ''' function node of either kind.
    ''' </summary>
    Public Shared Function findChildNodeWithFunctionOfName(rootNode As ParseNode, fnName As String) As ParseNode
        If rootNode Is Nothing Then Throw New ArgumentNullException(NameOf(rootNode))
        Dim t = rootNode.Token
        If t Is Nothing Then Return Nothing
        If (t.Type = TokenType.FN OrElse t.Type = TokenType.FnWithArgs) AndAlso Not String.IsNullOrEmpty(t.Text) Then
            Dim name As String = t.Text.ToUpperInvariant
            If String.IsNullOrEmpty(fnName) OrElse name = fnName Then
                Return rootNode
            End If
        End If
        If rootNode.Nodes IsNot Nothing Then
            For Each node In rootNode.Nodes
                Dim foundNode = findChildNodeWithFunctionOfName(node, fnName)
                If foundNode IsNot Nothing Then
                    Return foundNode
                End If
            Next
        End If
        Return Nothing
    End Function

End Class
''' <summary>
''' Allows a ParseTree to appear wherever a ParseNode is serialised as XML.
''' </summary>
<Serializable()> <XmlInclude(GetType(ParseTree))>
Public Class ParseNode
    Protected m_text As String
    Protected m_nodes As List(Of ParseNode)
    ''' <summary>
    ''' Holds an explicit value set through IsConstant. While it is Nothing, the getter returns the
    ''' computed result.
    ''' </summary>
    Private _isConstant As Boolean? = Nothing
    ''' <summary>
    ''' Replaced by the tree's error collection each time Eval runs on this node.
    ''' </summary>
    Protected _errors As ParseErrors = New ParseErrors()
    ''' <summary>
    ''' Accumulates the names of variables, without their brackets, found while IsConstant is
    ''' computed. Names are never removed from it.
    ''' </summary>
    Private _nonConstantVariableChildren As List(Of String) = New List(Of String)

    ' Nodes aren't serializable (yet)
    <XmlIgnore> Public Parent As ParseNode
    ''' <summary>
    ''' Its Type drives both Eval dispatch and the constant analysis.
    ''' </summary>
    Public Token As Token
    Public ReadOnly Property Errors As ParseErrors
        Get
            Return _errors
        End Get
    End Property
    Public ReadOnly Property NonConstantVariableChildren As List(Of String)
        Get
            Return _nonConstantVariableChildren
        End Get
    End Property

    ''' <summary>
    ''' Recomputes on every read and, as it does so, fills NonConstantVariableChildren for this node
    ''' and every descendant it visits. For example, for "[A]+1" the leaf "[A]" records "A" and
    ''' reports False, and its parent then merges "A" and also reports False.
    ''' </summary>
    Public Property IsConstant As Boolean
        Get
            Dim result As Boolean = True
            ' A PREVIOUSVALUE function node always reports False, even when a value was set
            ' explicitly, and it collects no variable names.
            If Token.Type = TokenType.FN AndAlso Token.Text = "PREVIOUSVALUE" Then
                Return False
            End If
            If m_nodes Is Nothing OrElse m_nodes.Count = 0 Then
                If Token.Type = TokenType.VARIABLE Then
                    Dim variableName As String = Token.Text.TrimEnd("]"c).TrimStart("["c)
                    If Not _nonConstantVariableChildren.Contains(variableName) Then
                        _nonConstantVariableChildren.Add(variableName)
                    End If
                    result = False
                End If
            End If
            ' Every child is visited, not only the first non-constant one, so the variable names
            ' from all branches are merged.
            For Each node In m_nodes
                If Not node.IsConstant Then
                    result = False
                    mergeChildNonConstantNodes(node.NonConstantVariableChildren)
                End If
            Next
            ' The subtree is walked first, so the name list is filled even when an explicit value
            ' overrides the result.
            If Not _isConstant.HasValue Then
                Return result
            Else
                Return _isConstant.Value
            End If
        End Get
        Set(value As Boolean)
            _isConstant = value
        End Set
    End Property
    ''' <summary>
    ''' Adds names without duplicates and keeps the order of first appearance.
    ''' </summary>
    Private Sub mergeChildNonConstantNodes(nonConstantVariableChildren As List(Of String))
        For Each node In nonConstantVariableChildren
            If Not _nonConstantVariableChildren.Contains(node) Then
                _nonConstantVariableChildren.Add(node)
            End If
        Next
    End Sub
    Public ReadOnly Property Nodes As List(Of ParseNode)
        Get
            Return m_nodes
        End Get
    End Property
    ' Property must have getter AND setter or serialization is neither able to read
    ' nor write the value.
    <XmlIgnore> Public Property Text As String
        Get
            Return m_text
        End Get
        Set(value As String)
            m_text = value
        End Set
    End Property

    ''' <summary>
    ''' Copies the text, the token and the whole child structure, and links each copy to its new
    ''' parent. The clone starts with fresh errors, no explicit constant value and an empty variable
    ''' list.
    ''' </summary>
    Public Function Clone(parent As ParseNode) As ParseNode
        Dim node As ParseNode = New ParseNode(Token, Text)
        node.Parent = parent
        If Not (Nodes Is Nothing) Then
            For Each item As ParseNode In Nodes
                node.Nodes.Add(item.Clone(node))
            Next
        End If
        Return node
    End Function
    ''' <summary>
    ''' A factory that derived node classes can override. It sets Parent but does not add the node
    ''' to Nodes, so the caller must add it.
    ''' </summary>
    Public Overridable Function CreateNode(token As Token, text As String) As ParseNode
        Return New ParseNode(token, text) With {
            .Parent = Me
        }
    End Function

    Protected Sub New(token As Token, text As String)
        Me.Token = token
        Me.m_text = text
        Me.m_nodes = New List(Of ParseNode)
    End Sub

    ''' <summary>
    ''' Passes index by value, so the caller's counter stays unchanged.
    ''' </summary>
    Protected Function GetValue(tree As ParseTree, type As TokenType, index As Integer) As Object
        Return GetValueByRef(tree, type, index)
    End Function
    ''' <summary>
    ''' Returns the evaluated value of the (index+1)th child whose token type matches. With index 1,
    ''' for example, the first match brings index to 0 and the second brings it to -1, and that
    ''' second match is evaluated. When no such child exists, the result is Nothing, and a negative
    ''' index also gives Nothing.
    ''' </summary>
    Protected Function GetValueByRef(tree As ParseTree, type As TokenType, ByRef index As Integer) As Object
        Dim result As Object = Nothing
        If (index < 0) Then
            Return result
        End If
        For Each node In Nodes
            If node.Token.Type = type Then
                ' Only the decrement of index has an effect here.
                Math.Max(Threading.Interlocked.Decrement(index), index + 1)
                If index < 0 Then
                    result = node.Eval(tree)
                    Exit For
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Token types without a case in the Select simply return the token text, which is how
    ''' terminals such as variables evaluate unless they are overridden.
    ''' </summary>
    Public Overridable Function Eval(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Dim result As Object = Nothing
        Select Case Token.Type
            Case TokenType.Start
                result = EvalStart(tree, paramlist)
            Case TokenType.FnWithArgs
                result = EvalFnWithArgs(tree, paramlist)
            Case TokenType.PrimaryExpression
                result = EvalPrimaryExpression(tree, paramlist)
            Case TokenType.ParenthesizedExpression
                result = EvalParenthesizedExpression(tree, paramlist)
            Case TokenType.PowerExpression
                result = EvalPowerExpression(tree, paramlist)
            Case TokenType.MultiplicativeExpression
                result = EvalMultiplicativeExpression(tree, paramlist)
            Case TokenType.AdditiveExpression
                result = EvalAdditiveExpression(tree, paramlist)
            Case TokenType.ConcatEpression
                result = EvalConcatEpression(tree, paramlist)
            Case TokenType.RelationalExpression
                result = EvalRelationalExpression(tree, paramlist)
            Case TokenType.EqualityExpression
                result = EvalEqualityExpression(tree, paramlist)
            Case TokenType.Literal
                result = EvalLiteral(tree, paramlist)
            Case TokenType.Expression
                result = EvalExpression(tree, paramlist)
            Case TokenType.Params
                result = EvalParams(tree, paramlist)
            Case Else
                result = Me.Token.Text
        End Select
        ' After any evaluation, this node's Errors refers to the tree's collection, so errors are
        ' shared rather than kept per node.
        _errors = tree.Errors
        Return result
    End Function

    ''' <summary>
    ''' The only default with a result. Every other Eval method below throws until a derived node
    ''' class overrides it.
    ''' </summary>
    Protected Overridable Function EvalStart(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Return "Could not interpret input; no semantics implemented."
    End Function
    Protected Overridable Function EvalFnWithArgs(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalPrimaryExpression(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalParenthesizedExpression(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalPowerExpression(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalMultiplicativeExpression(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalAdditiveExpression(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalConcatEpression(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalRelationalExpression(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalEqualityExpression(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalLiteral(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalExpression(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
    Protected Overridable Function EvalParams(tree As ParseTree, ParamArray paramlist As Object()) As Object
        Throw New NotImplementedException
    End Function
End Class
