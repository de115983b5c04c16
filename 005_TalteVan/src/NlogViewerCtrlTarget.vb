' NLog target that adds its MaxLines value to each event as the "maxLines" property, then passes
' the event to LogReceived subscribers.
Imports NLog
Imports NLog.Common
Imports NLog.Targets

<Target("NlogViewerCtrl")>
Friend Class NlogViewerCtrlTarget
    Inherits Target

    Public Event LogReceived As Action(Of AsyncLogEventInfo)

    Public Property MaxLines As Long = -1

    Protected Overrides Sub Write(logEvent As AsyncLogEventInfo)
        logEvent.LogEvent.Properties.Add("maxLines", MaxLines)
        RaiseEvent LogReceived(logEvent)
    End Sub
End Class
