''' <summary>
''' Named dimension that owns a set of elements and records whether its subscripts are treated as
''' alternatives or segments and whether the elements act as inputs. Whenever elements are handed
''' over, each one's Parent is pointed at this dimension. Identity is the name, compared without
''' regard to case.
''' </summary>
<Serializable>
Public Class MMDimension

    Protected _elements As MMElements
    Private _myName As String
    Private _alternativesOrSegments As SubscriptTreatmentType = SubscriptTreatmentType.Segments
    Private _ElementsAsInputs As Boolean

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As MMDimension = TryCast(obj, MMDimension)

        If other Is Nothing Then
            Return False
        End If

        ' A dimension with an empty or missing name equals nothing, not even itself, while
        ' "Region" and "REGION" are equal.
        If String.IsNullOrEmpty(Me.Name) OrElse String.IsNullOrEmpty(other.Name) Then
            Return False
        Else
            Return Me.Name.ToUpperInvariant() = other.Name.ToUpperInvariant()
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Follows Equals: the name, ignoring case.
        Return If(Name, "").ToUpperInvariant().GetHashCode()
    End Function

    Public Sub New
        'Empty constructor - needed for serialization
    End Sub

    Public Sub New(Name As String)
        _myName = Name
        ' The new element set is given this dimension as its owner.
        _elements = New MMElements(Me)
    End Sub

    Public Sub New(Name As String, dimensionElements As MMElements)
        _myName = Name
        _elements = dimensionElements
        ' Nothing is accepted here and leaves Elements as Nothing.
        If dimensionElements IsNot Nothing Then

            For Each elem In _elements
                elem.Parent = Me
            Next
        End If
    End Sub

    Public Property Elements As MMElements
        Get
            Return _elements
        End Get
        Set(value As MMElements)
            _elements = value
            ' The new value must not be Nothing, because For Each over Nothing throws.
            For Each elem In _elements
                elem.Parent = Me
            Next
        End Set
    End Property

    Public Property Name As String
        Get
            Return Me._myName
        End Get
        Set(value As String)
            Me._myName = value
        End Set
    End Property

    Public Property AlternativesOrSegments As SubscriptTreatmentType
        Get
            Return _alternativesOrSegments
        End Get
        Set(value As SubscriptTreatmentType)
            ' Unknown is never assigned, so the value stays Alternatives or Segments (the default).
            If value <> SubscriptTreatmentType.Unknown Then
                _alternativesOrSegments = value
            End If
        End Set
    End Property

    Public Property ElementsAsInputs As Boolean
        Get
            Return _ElementsAsInputs
        End Get
        Set(value As Boolean)
            _ElementsAsInputs = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
