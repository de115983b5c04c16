''' <summary>
''' Models an item on the statement of cashflows
''' </summary>
''' <remarks></remarks>
Public Class RevenueOrCostItem
    Implements IRevenueOrCostItem
    ''' <summary>
    ''' All fields are assigned only in the constructor and exposed through read-only properties.
    ''' </summary>
    Private _Name As String
    Private _Type As String
    Private _Division As String
    Private _ReplacementText As List(Of String)
    Private _IncludeGrowthRate As Boolean

    ''' <summary>
    ''' Being private, this constructor stops outside code from creating an item without a name,
    ''' type, division and text.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' The text list is kept by reference, so later changes to the caller's list show through
    ''' ReplacementText.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal pType As String, ByVal Division As String, ByVal text As List(Of String))
        _Name = Name
        _Type = pType
        _Division = Division
        _ReplacementText = text
    End Sub

    Public ReadOnly Property Name As String Implements IRevenueOrCostItem.Name
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property Type As String Implements IRevenueOrCostItem.Type
        Get
            Return _Type
        End Get
    End Property

    Public ReadOnly Property Division As String Implements IRevenueOrCostItem.Division
        Get
            Return _Division
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored list itself, so callers can add or remove entries even though the
    ''' property is read-only.
    ''' </summary>
    Public ReadOnly Property ReplacementText As List(Of String) Implements IRevenueOrCostItem.ReplacementText
        Get
            Return _ReplacementText
        End Get
    End Property

    Public ReadOnly Property IncludeGrowthRate As Boolean Implements IRevenueOrCostItem.IncludeGrowthRate
        Get
            Return _IncludeGrowthRate
        End Get
    End Property


End Class
