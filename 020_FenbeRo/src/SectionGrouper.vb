' Tracks open row-group start rows per worksheet on a shared stack, so nested StartGrouping and
' StopGrouping calls pair up last-in first-out. A stop pops the most recent start and outlines
' those rows, unless the nesting is already at the maximum depth. State is shared across all
' callers until Reset replaces it.
Imports SpreadsheetGear

Friend NotInheritable Class SectionGrouper
    Private Shared GroupStack As New Dictionary(Of IWorksheet, Stack(Of Integer))
    ''' <summary>
    ''' Read once when the type is first used; later changes to the option are not seen.
    ''' </summary>
    Private Shared maxDepth As Integer = ModelMakerOptions.MaximumGroupingDepth
    Friend Shared Sub StartGrouping(tSheet As IWorksheet, startRow As Integer)
        addToStack(tSheet, startRow)
    End Sub

    Private Shared Sub addToStack(tSheet As IWorksheet, startRow As Integer)
        If Not GroupStack.ContainsKey(tSheet) Then
            GroupStack.Add(tSheet, New Stack(Of Integer))
        End If
        GroupStack.Item(tSheet).Push(startRow)
    End Sub


    Friend Shared Sub StopGrouping(tSheet As IWorksheet, stopRow As Integer, collapseGroup As Boolean)
        If GroupStack.ContainsKey(tSheet) Then

            ' Requires a matching StartGrouping for this sheet, because Pop on an empty stack
            ' throws. Once the start is popped, the stack count gives the nesting depth: 0 for an
            ' outermost group.
            Dim startRow As Integer = GroupStack.Item(tSheet).Pop()
            Dim lvl As Integer = GroupStack.Item(tSheet).Count
            ' A group nested at or beyond the maximum depth is popped but not outlined.
            If lvl >= maxDepth Then
                Return
            End If
            If stopRow > startRow Then
                groupSheet(tSheet, startRow, stopRow)
                If collapseGroup Then
                    For i As Integer = startRow To stopRow
                        ' Collapses at the first row in the range whose outline level reaches the
                        ' depth, then stops. A failure is reported and the next row is tried.
                        If tSheet.Range("A" & i).EntireRow.OutlineLevel >= lvl Then
                            Try
                                tSheet.Range("A" & i).EntireRow.ShowDetail = False
                                Exit For
                            Catch ex As Exception
                                Telemetry.SubmitException(ex, Nothing)
                            End Try
                        End If
                    Next
                End If
            End If
        Else
            Telemetry.SubmitIssue("Could not find the sheet " & tSheet.Name & " when grouping", Nothing)
        End If
    End Sub

    Private Shared Sub groupSheet(tSheet As IWorksheet, ByVal startRow As Integer, ByVal stopRow As Integer)
        If stopRow > startRow Then
            Try
                ' Item offsets are zero-based from A1, so the offsets startRow and stopRow select
                ' rows startRow+1 to stopRow+1.
                tSheet.Range("A1").Item(startRow, 0, stopRow, 0).EntireRow.Group()
            Catch ex As Exception
            End Try
        End If
    End Sub


    Friend Shared Sub Reset()
        GroupStack = New Dictionary(Of IWorksheet, Stack(Of Integer))
    End Sub
End Class
