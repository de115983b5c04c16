''' <summary>
''' Values are implicit from None = 0, so inserting a member renumbers every later one. Add new
''' members at the end.
''' </summary>
Public Enum StandardNameEnum
    None = 0
    LastActualsPeriod 'this is a synonym for LastHistoricalPeriod - both should do the same thing for backwards compatibility with existing models.
    ActualsPeriod
    FirstForecastPeriod 'not used in charts, only WRKS_MODEL_SETTINGS
    ForecastPeriodFlag 'not used in charts, only WRKS_MODEL_SETTINGS

    LastForecastPeriodFlag 'this is a synonym for LastImpactPeriod - both should do the same thing for backwards compatibility with existing models.

    FinancialYearFunction
    StartDate
    PeriodNumber
    ModelPeriodStart
    ModelPeriodEnd
    MonthsPerPeriod
    LastActualsDate
    CopyPasteCheck 'This is used to insert values from a copied Clipboard into Excel where the # of columns in the excel format changes
    LastSecondaryAxisDate
End Enum
