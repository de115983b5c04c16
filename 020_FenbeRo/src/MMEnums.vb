Public Enum SourceModelFormat
    Unknown = 0
    ModelMaker = 1
    InsightMaker = 2
End Enum


''' <summary>
''' Unknown is 0, so an unset value is Unknown even though it is listed last.
''' </summary>
Public Enum LocationType
    StandardOrClosing = 1 'these are similar to Closing in that their sign is reversed (-) compared to opening ones (+)
    Opening = 2
    SignSwitch = 3
    Movement = 4

    Unknown = 0
End Enum

Public Enum PeriodBasis
    BasisFlexible = 0
    BasisStart = 1
    BasisMid = 2
    BasisEnd = 3
End Enum


''' <summary>
''' Values start at 1001, so they never coincide with PeriodBasis's 0 to 3.
''' </summary>
Public Enum PeriodEndBasis
    Unknown = 0
    CalendarYearEnd = 1001
    FinancialYearEnd = 1002
    ModelYearEnd = 1003
End Enum
Public Enum NamedNumberFormat
    DefaultFormat = 0
    [Date] = 1
    Percent = 2
    Factor = 3
    Currency = 4
    General = 5
    Custom = 6 'if the user specifies the number format explicitly then this is used
End Enum

Public Enum IssueParameterType
    Unknown = 0
    Text = 1
    DateType = 2
    Number = 3
    YesNo = 4
End Enum

Public Enum SubscriptTreatmentType
    Unknown = 0
    Alternatives = 1
    Segments = 2
End Enum


''' <summary>
''' Minute to Year (1 to 8) run from shortest to longest period, and the hybrids and Custom follow,
''' so comparing by value orders length only up to Year.
''' </summary>
Public Enum timeStep
    Unknown = 0
    Minute = 1
    Hour = 2
    Day = 3
    Week = 4
    Month = 5
    Quarter = 6 'This option gives you the equivalent to a 3-Month
    SemiAnnual = 7 'equivalent to a 6-Month
    Year = 8
    MonthQuarterHybrid = 9
    MonthSemiAnnualHybrid = 10
    MonthYearHybrid = 11
    QuarterSemiAnnualHybrid = 12
    QuarterYearHybrid = 13
    SemiAnnualYearHybrid = 14
    Custom = 15
End Enum

Public Enum SheetXAxisType
    Unknown = 0
    Table = 1
    Time = 2
End Enum

''' <summary>
''' Primary and Secondary are 0 and 1, and the special axes are negative so they never clash with
''' those.
''' </summary>
Public Enum TimeAxis
    Primary = 0
    Secondary = 1
    Main = -1
    Report = -2
    Unknown = -3
    None = -4 'the axis of report lines, which have none of their own
End Enum

''' <summary>
''' Undefined is -1 and NamedRangeTableSheet is 9 though listed after it, so numbering follows the
''' explicit values, not the order.
''' </summary>
Public Enum MMSheetType
    CoverSheet = 0 'there is only one sheet like this and it always appears in the same place and has the time axis name in it
    InputSheet = 1
    InputSheetTable = 2
    CalculationSheet = 3
    CalculationSheetTable = 4
    ResultsSheet = 5
    ResultsSheetTable = 6
    SecondaryTimeBaseSheet = 7
    PowerBISheet = 8
    Undefined = -1
    NamedRangeTableSheet = 9
    Composite = 10 'a sheet made of other sheets' blocks; it has no time header of its own
    VariablesOnCalcSheet = 11
    VariablesOnReportSheet = 12
    Income = 13
    Balance = 14
    CAlloc = 15
    Cashflow = 16
    Equity = 17
    Memo = 18
End Enum

Public Enum LayoutOption
    OneSheet
    OneSheetPerGroup
    OneSheetPerElementKeyDimension
    OneSheetForConstantsOneForSeries
End Enum
