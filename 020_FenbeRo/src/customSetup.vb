''' <summary>
''' Two serializable records describe a named custom setup and its list of parameters. Each
''' parameter holds an ID, a name and a value of any type. ModelBlueprintv2 searches CustomSetupList
''' by ParameterName to read boolean switches.
''' </summary>
<Serializable()>
Public Class CustomSetup
    Implements ICustomSetup

    Property CustomID As Integer Implements ICustomSetup.CustomID
    Property CustomSetupName As String Implements ICustomSetup.CustomSetupName
    Property CustomSetupList As List(Of CustomSetupParameter) Implements ICustomSetup.CustomSetupList

    ''' <summary>
    ''' The parameter list is stored by the reference given, not copied.
    ''' </summary>
    Public Sub New(ByVal customId As Integer, ByVal customSetupName As String, ByVal customSetupList As List(Of CustomSetupParameter))
        Me.CustomID = customId
        Me.CustomSetupName = customSetupName
        Me.CustomSetupList = customSetupList

    End Sub


End Class

<Serializable()>
Public Class CustomSetupParameter
    Implements ICustomSetupParameter

    Public Property ParameterID As Integer Implements ICustomSetupParameter.ParameterID
    Public Property ParameterName As String Implements ICustomSetupParameter.ParameterName
    ''' <summary>
    ''' The constructor does not set Type, so it stays Nothing unless assigned afterwards.
    ''' </summary>
    Public Property Type As String Implements ICustomSetupParameter.Type
    ''' <summary>
    ''' Typed Object, so readers must convert it. GetCustomParameterSwitchIfExists converts it to
    ''' Boolean.
    ''' </summary>
    Public Property ParameterValue As Object Implements ICustomSetupParameter.ParameterValue

    Public Sub New(ByVal parameterId As Integer, ByVal parameterName As String, ByVal parameterValue As Object)
        Me.ParameterID = parameterId
        Me.ParameterName = parameterName
        Me.ParameterValue = parameterValue
    End Sub


End Class
