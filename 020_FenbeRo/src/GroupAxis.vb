' Holds a group, a time axis and an optional set of elements as one value with equality, suitable
' for use as a dictionary or set key. The two-argument constructor takes the axis from the group:
' table groups get TimeAxis.Unknown, time groups get the group's own axis, and any other group
' type throws InvalidOperationException.
Imports Newtonsoft.Json

Public Class GroupAxis

    Private _Group As MMGroup
    Private _Axis As TimeAxis
    Private _Elements As MMElements


    Public ReadOnly Property Group As MMGroup
        Get
            Return _Group
        End Get
    End Property

    Public ReadOnly Property Axis As TimeAxis
        Get
            Return _Axis
        End Get
    End Property

    Public ReadOnly Property Elements As MMElements
        Get
            Return _Elements
        End Get
    End Property

    Public Sub New(pGroup As MMGroup, pAxis As TimeAxis, elems As MMElements)
        ' Only this constructor rejects a null group.
        If pGroup Is Nothing Then
            Throw New ArgumentNullException(NameOf(pGroup))
        End If
        _Group = pGroup
        _Axis = pAxis
        _Elements = elems
    End Sub

    Public Sub New(pGroup As MMGroup, elems As MMElements)
        _Group = pGroup
        Select Case pGroup.GroupXAxisType
            Case SheetXAxisType.Table
                _Axis = TimeAxis.Unknown
            Case SheetXAxisType.Time
                _Axis = pGroup.TimeAxis
            Case Else
                Throw New InvalidOperationException
        End Select
        _Elements = elems
    End Sub

    ''' <summary>
    ''' Instances match on the group's fully qualified name, axis and elements; the hash uses only
    ''' the name and axis. No elements and an empty set of elements match each other.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim p As GroupAxis = TryCast(obj, GroupAxis)
        If p Is Nothing Then
            Return False
        End If
        Dim sameElements As Boolean = If(Elements Is Nothing OrElse Elements.IsNull, p.Elements Is Nothing OrElse p.Elements.IsNull, Elements.Equals(p.Elements))
        If p.Group.FullyQualifiedName = Group.FullyQualifiedName AndAlso p.Axis = Axis AndAlso sameElements Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Overrides Function GetHashCode() As Integer
        ' The hash leaves out the elements, so instances that Equals treats as equal always hash
        ' alike. A null name hashes as an empty string.
        Return If(Group.FullyQualifiedName, String.Empty).GetHashCode() Xor Axis.GetHashCode
    End Function

End Class
