''' <summary>
''' Identifies an escalation Factor's parameters
''' </summary>
Public Interface IEscalationDescription
    Inherits FenbeRo.IFactorDescription
    ' The date at which any discounting is calculated from
    Property BaseDate() As Date

    ' The starting date of escalation
    Property FirstEscalationDate() As Date

    ' either all or occasionally.
    Property EscalationFrequency() As Nullable(Of FenbeRo.timeStep)

    ' The percentage annual increase in the escalaiton
    Property EscalationRate() As Double

    ' the time step of the rate, e.g. annually.  
    Property RateBasis() As FenbeRo.timeStep

    Property AllowMidPeriod() As Boolean

    Property AllowStartPeriod() As Boolean

    ''' <summary>
    ''' Same PeriodBasis type as IDiscountDescription.Basis. The rate's own time step is held
    ''' separately in RateBasis.
    ''' </summary>
    Property Basis() As PeriodBasis

End Interface
