''' <summary>
''' Maps each StandardNameEnum value to the fixed display name of a standard model node, and tests
''' whether a given name is one of them. The single-argument lookup throws
''' ArgumentOutOfRangeException, with the numeric code as parameter name, for None and any value
''' without a case. The flag overload adds " flag" when asked, unless the name already ends with it
''' in any case, so ForecastPeriodFlag gives "Forecast period" or "Forecast period flag".
''' IsStandardName compares upper-cased names against every enum value except None, so it rejects
''' flag forms such as "Forecast period flag".
''' </summary>
Public NotInheritable Class StandardNodeNames

    Public Shared Function StandardNameForNode(nodeCode As StandardNameEnum, appendFlagIfNecessary As Boolean) As String

        Dim Ret = StandardNameForNode(nodeCode)

        If Not appendFlagIfNecessary OrElse Ret.ToLowerInvariant.EndsWith(" flag") Then

            Return Ret

        Else

            Return Ret & " flag"

        End If
    End Function

    Public Shared Function StandardNameForNode(nodeCode As StandardNameEnum) As String
        Select Case nodeCode
            Case StandardNameEnum.LastActualsPeriod
                Return "Last actuals period"
            Case StandardNameEnum.ActualsPeriod
                Return "Actuals period"
            Case StandardNameEnum.FirstForecastPeriod
                Return "First forecast period"
            Case StandardNameEnum.ForecastPeriodFlag
                Return "Forecast period"
            Case StandardNameEnum.LastForecastPeriodFlag
                Return "Last forecast period"
            Case StandardNameEnum.FinancialYearFunction
                Return "Financial year end month"
            Case StandardNameEnum.StartDate
                Return "Start date"
            Case StandardNameEnum.PeriodNumber
                Return "Period number"
            Case StandardNameEnum.ModelPeriodStart
                Return "Model period start"
            Case StandardNameEnum.ModelPeriodEnd
                Return "Model period end"
            Case StandardNameEnum.MonthsPerPeriod
                Return "Months per period"
            Case StandardNameEnum.LastActualsDate
                Return "Last actuals date"
            Case StandardNameEnum.CopyPasteCheck
                Return "Optimisation check"
            Case StandardNameEnum.LastSecondaryAxisDate
                Return "Last secondary axis period flag date"
            Case Else
                Throw New ArgumentOutOfRangeException(CStr(CInt(nodeCode)))
        End Select
    End Function

    Public Shared Function IsStandardName(name As String) As Boolean
        Dim testUpper = name.ToUpperInvariant
        For Each value In System.Enum.GetValues(GetType(StandardNameEnum))
            If value <> StandardNameEnum.None Then
                If StandardNameForNode(value).ToUpperInvariant() = testUpper Then Return True
            End If
        Next
        Return False
    End Function

End Class
