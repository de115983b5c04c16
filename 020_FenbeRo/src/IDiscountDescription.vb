''' <summary>
''' Captures information for a single discount factor (e.g. base year for the year)
''' </summary>
Public Interface IDiscountDescription
    Inherits FenbeRo.IFactorDescription
    'Base Date for the discount
    Property BaseDate As Date
    'Discount rate
    Property DiscountRate As Double
    'Whether the rate is applied per month or per year.
    Property Basis As PeriodBasis

End Interface
