''' <summary>
''' Keeps objects without duplicates: Add throws InvalidOperationException when an equal item is
''' already present.
''' </summary>
Public Class GroupChildren
    Inherits List(Of Object)

    Public Overloads Sub Add(itemToAdd As Object)
        If MyBase.Contains(itemToAdd) Then Throw New InvalidOperationException
        MyBase.Add(itemToAdd)
    End Sub
End Class
