Imports System.Collections.Generic

Namespace Helper
''' <summary>
''' Casts untyped arrays from COM calls into typed lists.
''' </summary>
Friend NotInheritable Class TypeCastHelper

    '''<summary>
    '''Creates list of objects with specified type from passed object collection
    '''</summary>    
    ''' <param name="objectCollection">Collection of objects to cast</param>
    Friend Shared Function CastObjectCollectionTo(Of T)(objectCollection As Object()) As List(Of T)
        Dim result As New List(Of T)()

        If objectCollection IsNot Nothing Then
            For Each obj As Object In objectCollection
                ' Null entries are skipped, so the list can be shorter than the input. A null
                ' array gives an empty list.
                If obj IsNot Nothing Then
                    ' Throws InvalidCastException if an element is not of type T.
                    Dim castedObj As T = DirectCast(obj, T)
                    result.Add(castedObj)
                End If
            Next
        End If

        Return result
    End Function

End Class
End Namespace
