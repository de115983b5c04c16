''' <summary>
''' Creates the calculation sheets for the model's single time group and maps each sheet name and
''' time axis to that group. If no time group exists, it throws. In the one-sheet layout it adds
''' nothing and returns one "Calculations" entry on the primary axis. Otherwise it adds one sheet
''' per axis, gives a tab colour to any axis other than Main, and tells the sheets apart by a
''' time-step suffix.
''' </summary>
Friend Class TimeSheetCreator

    Friend Shared Function TimeSheetLinks(ByVal groups As MMGroups, ByVal ssBook As SpreadsheetStructureAdder,
                                           ByVal noOfPeriods As Dictionary(Of TimeAxis, Integer), pTimeLines As Dictionary(Of TimeAxis, TimePeriod)) As Dictionary(Of SheetNameAxisElements, MMGroup)
        Dim tReturn As New Dictionary(Of SheetNameAxisElements, MMGroup)
        Dim tGroup = groups.Where(Function(x) x.IsTimeGroup).FirstOrDefault
        If tGroup Is Nothing Then Throw New InvalidOperationException("Could not find the time group")
        ' The one-sheet layout adds no sheet. It returns a single "Calculations" entry on the
        ' primary axis.
        If ModelMakerOptions.Instance.CalcSheetLayout = LayoutOption.OneSheet Then
            tReturn.Add(New SheetNameAxisElements("Calculations", TimeAxis.Primary), tGroup)
        Else
            ' timeShtSuffix looks up pTimeLines with the same axis, so each key here must also be
            ' in pTimeLines, unless pTimeLines holds only one timeline.
            For Each axis In noOfPeriods.Keys
                Dim sheet = ssBook.AddSheet(MMSheetType.CalculationSheet, tGroup, Nothing, timeShtSuffix(pTimeLines, axis), axis)
                tReturn.Add(New SheetNameAxisElements(sheet.Name, axis), tGroup)
                If axis <> TimeAxis.Main Then
                    applyColourNonPrimaryTimeSheet(sheet)
                End If
            Next
        End If

        Return tReturn

    End Function
    Private Shared Sub applyColourNonPrimaryTimeSheet(ByVal newSheet As WorksheetExtended)
        ' The RGB tab colour (255, 192, 0) marks sheets that are not on the main axis.
        newSheet.Tab.Color = SpreadsheetGear.Color.FromArgb(255, 192, 0)
    End Sub

    Private Shared Function timeShtSuffix(ByVal timeLines As Dictionary(Of TimeAxis, TimePeriod), ByVal axis As TimeAxis) As String
        ' A single timeline returns no suffix without any lookup. Steps not listed below also
        ' return "", so two such axes can get the same sheet name.
        If timeLines.Count = 1 Then Return ""
        Select Case timeLines(axis).TimeStep
            Case timeStep.Month
                Return " - M"
            Case timeStep.Quarter
                Return " - Q"
            Case timeStep.Year
                Return " - Y"
            Case timeStep.SemiAnnual
                Return " - S"
            Case Else
                Return ""
        End Select
    End Function
End Class
