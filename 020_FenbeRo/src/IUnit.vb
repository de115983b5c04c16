Imports System.ComponentModel

''' <summary>
''' Units are attached to nodes (variables, report lines), to deeper classes,) and to input, output, etc. tables
''' Units use numbers of the form 0.0 so they can render with the correct decimal places
''' Units for export data are just number formats
''' </summary>
''' <remarks></remarks>
Public Interface IUnit
    Inherits INotifyPropertyChanged

#Region "Functions"

    Function DivideBy(ByVal value2 As IUnit) As IUnit
    Function Equivalent(ByVal value2 As IUnit) As Boolean

    Function Multiply(ByVal value2 As IUnit) As IUnit

    ''' <summary>
    ''' A call through an IUnit reference binds here. A call through Object binds to
    ''' Object.ToString, which the class may or may not route to the same code.
    ''' </summary>
    Overloads Function ToString() As String

    Function IsDefaultUnit(ByVal project As IProject) As Boolean
    ReadOnly Property IsDimensionless() As Boolean
    ReadOnly Property ExternalRepresentation As String

    Sub ReplaceSMU(ByVal NewStandardUnitText As String)
    Function MakeNew(ByVal v As String) As IUnit
    ''' <summary>
    ''' Clone returns an IUnit, and MakeNew builds one from a string.
    ''' </summary>
    Function Clone() As IUnit

#End Region

#Region "Properties"

    ''' <summary>
    ''' A settable named default sits beside the string NumberFormatOverride.
    ''' </summary>
    Property DefaultNumberFormat() As NamedNumberFormat

    ReadOnly Property ItemsOnBottom As List(Of String)
    ReadOnly Property ItemsOnTop As List(Of String)

    ReadOnly Property MatchAnything As Boolean
    ReadOnly Property IsDate As Boolean
    Property NumberFormatOverride As String
    ReadOnly Property IsCurrency As Boolean

    ReadOnly Property IsFactor As Boolean

    ReadOnly Property ContainsSMU As Boolean

    ReadOnly Property IsCheck As Boolean
    ReadOnly Property IsAlert As Boolean

    ReadOnly Property IsRatio As Boolean
    ReadOnly Property IsFlag As Boolean
    ReadOnly Property IsPercent As Boolean
    ReadOnly Property IsSMU As Boolean
    ReadOnly Property IsEmpty As Boolean

    ''' <summary>
    ''' Settable, unlike the other flag properties here.
    ''' </summary>
    Property InsertRowTotal() As Boolean
    Property IgnoreWhenDeterminingExpectedUnits As Boolean

#End Region

End Interface
