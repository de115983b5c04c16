' Gathers a model's line items, outputs and setup parameters into one serializable blueprint. It
' can also look up a boolean switch among the custom setup parameters by name, falling back to a
' default value.
Imports Newtonsoft.Json

''' <summary>
''' Top level object defining a model definition in one object.
''' </summary>
<Serializable()>
Public Class ModelBlueprintv2
    Implements IModelBlueprintv2
    Property LineItems As List(Of LineItem) Implements IModelBlueprintv2.LineItems
    Property Outputs As List(Of Output) Implements IModelBlueprintv2.Outputs
    Property SetupParameters As SetupParameters Implements IModelBlueprintv2.SetupParameters

    ''' <summary>
    ''' Leaves all three properties Nothing until they are assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal lineItems As List(Of LineItem), ByVal outputs As List(Of Output), ByVal setupParameters As SetupParameters)
        Me.LineItems = lineItems
        Me.Outputs = outputs
        Me.SetupParameters = setupParameters
    End Sub

    Public Function GetCustomParameterSwitchIfExists(paramName As String, defaultValue As Boolean) As Boolean Implements IModelBlueprintv2.GetCustomParameterSwitchIfExists
        Try
            ' Takes the first parameter with a matching name. A missing setup or list, no match,
            ' or a value that cannot convert to Boolean all throw here and return defaultValue. A
            ' match whose value is Nothing gives False.
            Return SetupParameters.CustomSetup.CustomSetupList.Where(Function(x) x.ParameterName = paramName).FirstOrDefault.ParameterValue
        Catch ex As System.Exception
            Return defaultValue
        End Try
    End Function
End Class
