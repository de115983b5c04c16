''' <summary>
''' ParameterValue is typed Object, so readers must cast it according to Type. Only the type names
''' listed for Type are supported.
''' </summary>
Public Interface ICustomSetupParameter

    Property ParameterID As Integer

    ''' <summary>
    ''' Parameter/option parameter e.g. to select CORP or TLG
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Property ParameterName As String

    ''' <summary>
    ''' Value that will be used in parameter selection, e.g. a path to a folder
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Property ParameterValue As Object

    ''' <summary>
    ''' "string", "bool" are supported as a type of parameter
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Property Type As String

End Interface
