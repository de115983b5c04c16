''' <summary>
''' Defines two exceptions that record where a problem arose. One holds the offending variable and
''' reports to telemetry as soon as it is built. The other holds a node or a variable and exposes
''' that item's name.
''' </summary>
Public Class CalmetoFormulaException
    Inherits Exception

    Private _problemVar As ISourceModelVariable
    Public ReadOnly Property ProblemVar As ISourceModelVariable
        Get
            Return _problemVar
        End Get
    End Property
    ''' <summary>
    ''' Telemetry is sent when the exception is constructed, even if it is never thrown. problemVar
    ''' must not be Nothing, because its Name is read here.
    ''' </summary>
    Public Sub New(problemVar As ISourceModelVariable)
        _problemVar = problemVar
        Telemetry.SubmitIssue("Problem with this variable " & problemVar.Name, Nothing)
    End Sub
    ''' <summary>
    ''' Sends the given message to telemetry instead of the variable's name.
    ''' </summary>
    Public Sub New(problemVar As ISourceModelVariable, message As String)
        MyBase.New(message)
        _problemVar = problemVar
        Telemetry.SubmitIssue(message, Nothing)
    End Sub

End Class
<Serializable>
Public Class CalmetoReportException
    Inherits Exception

    Private _locationNode As INode
    Private _locationSourceVar As ISourceModelVariable
    ''' <summary>
    ''' The node's name wins over the variable's. The result is an empty string when the exception
    ''' was built without either.
    ''' </summary>
    Public ReadOnly Property LocationName As String
        Get
            If _locationNode IsNot Nothing Then Return _locationNode.Name
            If _locationSourceVar IsNot Nothing Then Return _locationSourceVar.Name
            Return ""
        End Get
    End Property
    Public Sub New(message As String, whereProblem As INode)
        MyBase.New(message, Nothing)
        _locationNode = whereProblem
    End Sub

    Public Sub New(message As String, whereProblem As ISourceModelVariable)
        MyBase.New(message, Nothing)
        _locationSourceVar = whereProblem
    End Sub
    Public Sub New(message As String)
        MyBase.New(message, Nothing)
    End Sub

    Public Sub New()
    End Sub
    Public Sub New(message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
