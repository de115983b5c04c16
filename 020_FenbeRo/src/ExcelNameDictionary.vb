Imports Newtonsoft.Json

''' <summary>
''' Holds names of ranges, other than the main data ranges, for a variable on a particular sheet
''' </summary>
<JsonArray>
Public Class ExcelNameDictionary
    Inherits Dictionary(Of MMElements, String)

    ''' <summary>
    ''' This is a shallow copy. Keys are the same MMElements instances, and strings are immutable,
    ''' so values need no copy.
    ''' </summary>
    Public Function Clone() As ExcelNameDictionary
        Dim Result As New ExcelNameDictionary
        For Each kvp As KeyValuePair(Of MMElements, String) In Me
            Result.Add(kvp.Key, kvp.Value)
        Next
        Return Result
    End Function
End Class
