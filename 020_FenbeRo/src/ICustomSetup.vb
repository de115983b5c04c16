''' <summary>
''' A named set of custom setup parameters, as CustomSetup holds it.
''' </summary>
Public Interface ICustomSetup
    Property CustomID As Integer
    Property CustomSetupName As String
    Property CustomSetupList As List(Of CustomSetupParameter)
End Interface
