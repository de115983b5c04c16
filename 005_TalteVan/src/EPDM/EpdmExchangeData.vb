' Keeps the exchange choice for one component and lets it switch between actions while
' remembering, per action, the target directory, target name, extension and action text entered
' for it. SwitchState stores the current values under the old ActionIndex before moving to the new
' one, so switching back restores earlier edits.
Namespace EPDM
Friend Class EpdmExchangeData
    ''' <summary>
    ''' Snapshots keyed by action; each snapshot is a plain EpdmExchangeData whose own dictionary is
    ''' never filled.
    ''' </summary>
    Private ReadOnly _save As New Dictionary(Of ExchangeAction, EpdmExchangeData)

    Public Property FileExtension As String = ""
    Public Property Action As String = "keine Aktion"
    Public Property Uiid As String = ""
    Public Property ComponentName As String = ""
    Public Property ComponentDirectory As String = ""
    Public Property ExchangeComponentName As String = ""
    Public Property ExchangeComponentDirectory As String = ""
    Public Property ActionIndex As ExchangeAction = ExchangeAction.NoChanges
    Public Property SelectionString As String = ""
    Public Property Id As String = ""
    Public Property Parent As String = ""
    Public Property ActionPossible As ExchangeAction = ExchangeAction.NoChanges

    Public Function SwitchState(index As ExchangeAction) As Boolean
        Dim temp As EpdmExchangeData

        If _save.ContainsKey(ActionIndex) Then
            temp = _save(ActionIndex)
        Else
            temp = New EpdmExchangeData
            _save.Add(ActionIndex, temp)
        End If
        temp.ExchangeComponentDirectory = ExchangeComponentDirectory
        temp.ExchangeComponentName = ExchangeComponentName
        temp.FileExtension = FileExtension
        temp.Action = Action

        ' When the new action has no snapshot yet, False is returned and the current values simply
        ' carry over to it, as on the first switch away from NoChanges.
        ActionIndex = index

        If _save.ContainsKey(index) Then
            Dim data = _save(index)
            ExchangeComponentDirectory = data.ExchangeComponentDirectory
            ExchangeComponentName = data.ExchangeComponentName
            FileExtension = data.FileExtension
            Action = data.Action
            Return True
        End If

        Return False
    End Function

End Class
End Namespace
