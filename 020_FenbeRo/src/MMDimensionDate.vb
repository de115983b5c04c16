''' <summary>
''' Dimension whose elements must all be MMElementDate. The element constructor first hands them to
''' the base, which sets their parents, then throws ArgumentException if any element is another
''' type.
''' </summary>
Public Class MMDimensionDate
    Inherits MMDimension

    Public Sub New
        'Empty constructor - needed for serialization
    End Sub

    Sub New(Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(Name As String, dimensionElements As MMElements)
        MyBase.New(Name, dimensionElements)

        If dimensionElements IsNot Nothing Then
            For Each elem In dimensionElements
                If TypeOf elem IsNot MMElementDate Then
                    Throw New ArgumentException()
                End If
            Next
        End If
    End Sub
End Class
