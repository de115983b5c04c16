''' <summary>
''' Lists variables with their axis, report-line flag and element combination, and gives their names
''' as plain strings. VariableNameAndType equality depends on the name (ignoring case), the
''' report-line flag, the axis and the elements. Its hash uses the name alone.
''' </summary>
<Serializable>
Public Class ListOfVariableNamesAndTypes
    Inherits List(Of VariableNameAndType)

    ''' <summary>
    ''' Builds a new list on every read, in list order, keeping duplicates.
    ''' </summary>
    Public ReadOnly Property NamesOnly As List(Of String)
        Get
            Dim Result As New List(Of String)
            For i = 0 To Me.Count - 1
                Result.Add(Me(i).VariableName)
            Next
            Return Result
        End Get
    End Property


End Class

Public Class VariableNameAndType
    ''' <summary>
    ''' The axis on which the variable is held. Equal to TimeAxis.None for report lines
    ''' </summary>
    Public ReadOnly Property Axis As TimeAxis
    Public ReadOnly Property IsReportLine As Boolean
    ''' <summary>
    ''' Starts as an empty MMElements. The Var-and-flag constructor sets it to Nothing, and the
    ''' element-taking constructors may pass Nothing.
    ''' </summary>
    Private _Elements As New MMElements

    Public ReadOnly Property Elements As MMElements
        Get
            Return _Elements
        End Get
    End Property

    Private _variableName As String
    ''' <summary>
    ''' Kept in step with the name by the private setter, which is why every constructor assigns
    ''' through VariableName; Equals and GetHashCode read it.
    ''' </summary>
    Private _variableNameUpper As String
    Public Property VariableName As String
        Get
            Return _variableName
        End Get
        Private Set(value As String)
            _variableName = value
            _variableNameUpper = value.ToUpper
        End Set
    End Property

    Public Sub New(Var As ISourceModelVariable)
        Me.VariableName = Var.Name
        Me.Axis = Var.MainAxis
        Me.IsReportLine = False
    End Sub

    Public Sub New(Name As String, IsReport As Boolean, axis As TimeAxis, elements As MMElements)
        Me.VariableName = Name
        Me.IsReportLine = IsReport
        Me.Axis = axis
        Me._Elements = elements
    End Sub

    Public Sub New(Name As String, IsReport As Boolean, Axis As TimeAxis)
        Me.VariableName = Name
        Me.IsReportLine = IsReport
        Me.Axis = Axis

        ' Only this constructor checks that report lines use TimeAxis.None, and the values are
        ' already assigned when it throws.
        If IsReportLine AndAlso Axis <> TimeAxis.None Then
            Throw New ArgumentException()
        End If
    End Sub

    Public Sub New(Var As ISourceModelVariable, IsReport As Boolean)
        Me.VariableName = Var.Name
        Me.IsReportLine = IsReport
        Me.Axis = Var.MainAxis
        Me._Elements = Nothing
    End Sub

    Public Sub New(Var As ISourceModelVariable, pElemComb As MMElements)
        Me.VariableName = Var.Name
        ' Unlike the single-argument constructor, which sets IsReportLine to False, this one
        ' copies the flag from the variable.
        Me.IsReportLine = Var.IsReportLine
        Me.Axis = Var.MainAxis
        Me._Elements = pElemComb
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As VariableNameAndType

        If TypeOf obj Is VariableNameAndType Then
            other = obj

            If other.VariableName.ToUpper = _variableNameUpper AndAlso other.IsReportLine = Me.IsReportLine AndAlso other.Axis = Me.Axis Then
                ' Nothing on this side equals Nothing or an empty set on the other: elements
                ' Nothing against an empty MMElements gives True. Otherwise MMElements.Equals
                ' decides.
                If Me.Elements Is Nothing Then
                    If other.Elements Is Nothing OrElse Not other.Elements.Any Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return Me.Elements.Equals(other.Elements)
                End If
            Else
                Return False
            End If
        Else

            Return False

        End If

    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Equal objects have equal upper-case names, so hashing the name alone stays consistent
        ' with Equals.
        Return _variableNameUpper.GetHashCode()
    End Function

End Class
