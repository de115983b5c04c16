''' <summary>
''' Resolves the worksheet for a full combination of model elements by finding the one sheet whose
''' element key is a subset of that combination.
''' </summary>
Friend Class SheetsByElementCode
    Private groupToSheetMappingFull As Dictionary(Of MMGroup, NullableDictionary(Of MMElements, WorksheetExtended))

    Private Shared Function containsRange(allElems As MMElements, containedElements As MMElements) As Boolean
        ' A Nothing key is contained in every set, so a sheet keyed with no elements matches any
        ' combination.
        If containedElements Is Nothing Then
            Return True
        End If
        For Each elem In containedElements
            If Not allElems.Contains(elem) Then
                Return False
            End If
        Next
        Return True
    End Function

    Friend Function groupToSheetMapping(sheetByElems As NullableDictionary(Of MMElements, WorksheetExtended), fullElems As MMElements) As WorksheetExtended
        If sheetByElems Is Nothing Then Throw New ArgumentNullException(NameOf(sheetByElems))
        If fullElems Is Nothing Then
            ' Without a full combination there is nothing to match against, so only a dictionary
            ' holding exactly one sheet gives an answer.
            If sheetByElems.Count = 1 Then 'there will only be a blank one, so there will only be one
                Return sheetByElems.First.Value
            Else
                Throw New InvalidOperationException("Multiple sheets could match")
            End If
        End If

        ' SingleOrDefault throws if two keys fit; if none fit, the default pair gives a Nothing
        ' sheet.
        Return sheetByElems.Where(Function(x) containsRange(fullElems, x.Key)).SingleOrDefault.Value
    End Function

End Class
