''' <summary>
''' Pairs a sheet's tab name, its time axis and the element list it carries, and VariesOverArrays is
''' True when that list has any entries. It can be built from all three values, from a name and axis
''' with a fresh empty element list, or from a WorksheetExtended. Equals compares name, axis and
''' elements, using the elements' own Equals. GetHashCode XORs the same three hashes and skips the
''' elements when they are Nothing. VariesOverArrays and Equals need a non-null element list, and
''' GetHashCode needs a non-null name.
''' </summary>
Public Class SheetNameAxisElements
    Private _NameOnTab As String
    Private _Axis As TimeAxis
    Private _Elements As MMElements
    Public ReadOnly Property NameOnTab As String
        Get
            Return _NameOnTab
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
    Public ReadOnly Property VariesOverArrays As Boolean
        Get
            Return (Elements.Any())
        End Get
    End Property
    Public Sub New(ByVal TabName As String, ByVal SheetAxis As TimeAxis)
        _NameOnTab = TabName
        _Axis = SheetAxis
        _Elements = New MMElements
    End Sub

    Public Sub New(ByVal TabName As String, ByVal SheetAxis As TimeAxis, elements As MMElements)
        _NameOnTab = TabName
        _Axis = SheetAxis
        _Elements = elements
    End Sub
    Public Sub New(ByVal Sht As WorksheetExtended)
        _NameOnTab = Sht.Name
        _Axis = Sht.TimeAxis
        _Elements = Sht.Elements
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim pp As SheetNameAxisElements
        pp = TryCast(obj, SheetNameAxisElements)
        If pp Is Nothing Then
            Return False
        ElseIf pp.NameOnTab = NameOnTab AndAlso pp.Axis = Axis AndAlso pp.Elements.Equals(Elements) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        Dim aHC As Integer = NameOnTab.GetHashCode Xor Axis.GetHashCode
        If Elements Is Nothing Then Return aHC
        Return aHC Xor Elements.GetHashCode
    End Function

End Class
