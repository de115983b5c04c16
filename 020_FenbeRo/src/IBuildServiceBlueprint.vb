''' <summary>
''' Holds the settings for a build: name, currency, monetary scale, last accounts and transaction
''' dates, revenue and cost items, divisions, gross profit item names and EBITDA adjustments.
''' </summary>
Public Interface IBuildServiceBlueprint

    Property Name As String
    Property Currency As String
    Property StandardMonetaryScale As String
    Property LastAccountsDate As DateTime

    Property TransactionDate As DateTime

    Property RevenueItems As List(Of IRevenueOrCostItem)

    Property CostItems As List(Of IRevenueOrCostItem)
    Property Divisions As List(Of String)

    Property GrossProfitItems As List(Of String)

    ''' <summary>
    ''' Corporate/Group ones only
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Property EBITDAAdjustments As List(Of IEBITDAAdjustment)
End Interface
