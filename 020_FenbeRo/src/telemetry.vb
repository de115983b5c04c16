' Wraps the default Exceptionless client so the program can report exceptions, issues and user
' actions, and can read a broadcast message from the client's server settings. Every submission is
' gated by ReportExceptions, reached through the ModelMakerOptions import. Issues and the public
' one-argument SubmitLog are only queued in a shared list, and that list is flushed just before an
' exception is sent by tryToSubmit, so those lines travel with error reports instead of as
' separate requests. User actions are sent at once. Client failures are swallowed, and a submit
' with attached data falls back to one without it.
Imports FenbeRo.ModelMakerOptions
Public Class Telemetry

    ''' <summary>
    ''' gets the most recent message from Exceptionless, BUT will NOT show the same message twice in a row
    ''' </summary>
    Public Shared Function GetBroadcastMessageFromExceptionless() As String

        ' Reading the settings can fail, for example before the client is configured, so any
        ' exception here yields an empty string rather than reaching the caller.
        Dim settings As Exceptionless.Models.SettingsDictionary
        Try
            settings = Exceptionless.ExceptionlessClient.Default.Configuration.Settings
        Catch ex As Exception
            Return ""
        End Try
        If settings.ContainsKey(broadCastMessageSetting) Then
            Dim newMsg As String = settings.Item(broadCastMessageSetting)
            ' Only reads the stored ModelMakerOptions.MostRecentBroadCastMessage and does not
            ' record newMsg, so a repeat is suppressed only once that stored value matches what is
            ' on the server.
            If newMsg = ModelMakerOptions.MostRecentBroadCastMessage Then
                Return ""
            Else
                Return newMsg
            End If
        End If
        Return ""

    End Function
    ''' <summary>
    ''' Gates every submission, but not the corruption warning in SubmitException or the tags added
    ''' by SetTag.
    ''' </summary>
    Private Shared ReadOnly Property AllowTelemetry As Boolean
        Get
            Return ReportExceptions
        End Get
    End Property
    Private Const broadCastMessageSetting As String = "BroadcastMessage"

    Private Shared ReadOnly Property [Base] As Exceptionless.ExceptionlessClient
        Get
            Return Exceptionless.ExceptionlessClient.Default
        End Get
    End Property

    ''' <summary>
    ''' With data, the attached-object submit is tried first; if it throws, the exception goes out
    ''' again without the data through tryToSubmit. The corruption warning below runs whether or not
    ''' telemetry is allowed.
    ''' </summary>
    Public Shared Sub SubmitException(ex2 As Exception, Optional ByVal data As Object = Nothing)
        If AllowTelemetry Then
            If data Is Nothing Then
                tryToSubmit(ex2)
            Else
                Try
                    Base.CreateException(ex2).AddObject(data).Submit()

                Catch ex As Exception
                    tryToSubmit(ex2)
                End Try
            End If
        End If
        ' A TypeLoadException is read as a sign of damaged installed files, so the user is told to
        ' reinstall.
        If TypeOf (ex2) Is System.TypeLoadException Then
            tryToWarnAboutPossibleCorruption(ex2)
        End If
    End Sub
    Private Shared Sub tryToWarnAboutPossibleCorruption(ex2 As Exception)
        Try
            ' A message box can fail in a non-interactive context, so any exception is dropped and
            ' the caller continues.
            MsgBox("Some of the files in the Calmeto installation appear to be damaged. We recommend uninstalling, then reinstalling the latest version from our website www.vendor.example/download-page/", MsgBoxStyle.Critical, "Calmeto")
        Catch ex As Exception
            Return
        End Try
    End Sub
    Private Shared Sub tryToSubmit(ex2 As Exception)
        Try
            ' Queued log lines are flushed first so they are submitted before the exception they
            ' lead up to; any failure, in the flush or the submit, is swallowed.
            submitIssuesToDate()
            Base.SubmitException(ex2)
        Catch ex As Exception
            Return
        End Try
    End Sub

    Private Shared Sub submitIssuesToDate()
        ' Each queued item is sent through the LogItem overload, which passes putOnStack False so
        ' it is submitted now instead of being queued again.
        For Each tLogMessage In logStack
            SubmitLog(tLogMessage)
        Next
        ' Replaced with a fresh list after the loop, so items are sent once; a throw during the
        ' loop leaves the list unchanged.
        logStack = New List(Of LogItem)
    End Sub
    ''' <summary>
    ''' Holds one queued log line until it is flushed alongside an exception.
    ''' </summary>
    Private Class LogItem
        Friend message As String
        Friend logLevel As Exceptionless.Logging.LogLevel
        Friend data As Object

        Sub New(message As String, logLevel As Exceptionless.Logging.LogLevel, data As Object)
            Me.message = message
            Me.logLevel = logLevel
            Me.data = data
        End Sub
    End Class
    ''' <summary>
    ''' Shared by all callers; items build up here until the next exception sent through tryToSubmit
    ''' flushes them.
    ''' </summary>
    Private Shared logStack As List(Of LogItem) = New List(Of LogItem)
    ''' <summary>
    ''' The callers' name for SubmitException. The third argument tells whether the program carried
    ''' on after the error; the report is the same either way.
    ''' </summary>
    Public Shared Sub ReportException(ex As Exception, Optional data As Object = Nothing, Optional handled As Boolean = False)
        SubmitException(ex, data)
    End Sub
    ''' <summary>
    ''' Queued at Warn level with its data rather than sent, so it only reaches the server with a
    ''' later exception.
    ''' </summary>
    Public Shared Sub SubmitIssue(message As String, Optional ByVal data As Object = Nothing)
        ' some here that are marked warn are actually fairly low level

        SubmitLog(message, Exceptionless.Logging.LogLevel.Warn, True, data)
    End Sub
    ''' <summary>
    ''' Sent immediately at Info level, unlike SubmitIssue and the one-argument SubmitLog, which
    ''' only queue.
    ''' </summary>
    Public Shared Sub LogUserAction(description As String, Optional ByVal data As Object = Nothing)
        SubmitLog(description, Exceptionless.Logging.LogLevel.Info, False, data)
    End Sub
    Private Shared Sub SubmitLog(tLogMessage As LogItem)
        SubmitLog(tLogMessage.message, tLogMessage.logLevel, False, tLogMessage.data)
    End Sub
    Private Shared Sub SubmitLog(message As String, logLevel As Exceptionless.Logging.LogLevel, putOnStack As Boolean)
        SubmitLog(message, logLevel, putOnStack, Nothing)
    End Sub
    Private Shared Sub SubmitLog(message As String, logLevel As Exceptionless.Logging.LogLevel, putOnStack As Boolean, data As Object)

        ' With telemetry off nothing is queued either, so switching it on later does not send
        ' earlier lines.
        If AllowTelemetry Then
            If putOnStack Then
                ' not submit now, but put on stack to be sent with any errors
                ' so as not to have too many requests
                logStack.Add(New LogItem(message, logLevel, data))
            Else
                If data Is Nothing Then
                    submitLogWithoutData(message, logLevel)
                Else
                    submitLogIncludingData(message, logLevel, data)
                End If
            End If
        End If
    End Sub
    Private Shared Function submitLogIncludingData(message As String, logLevel As Exceptionless.Logging.LogLevel, data As Object) As Boolean
        Try
            ' Adding the object can fail; the fallback sends the message alone, and the Boolean
            ' reports whether any submit succeeded.
            Base.CreateLog(message, logLevel).AddObject(data).Submit()
            Return True
        Catch ex As Exception
            Return submitLogWithoutData(message, logLevel)
        End Try
    End Function
    Private Shared Function submitLogWithoutData(message As String, logLevel As Exceptionless.Logging.LogLevel) As Boolean
        Try
            Base.SubmitLog(message, logLevel)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queued at Info level (putOnStack True), so despite its name it sends nothing until an
    ''' exception is submitted.
    ''' </summary>
    Public Shared Sub SubmitLog(message As String)
        SubmitLog(message, Exceptionless.Logging.LogLevel.Info, True)
    End Sub

    Public Shared Sub SetTag(tagText As String)
        ' Added to the default client's configuration, so the tag goes on every later event; this
        ' is not gated by AllowTelemetry.
        Base.Configuration.DefaultTags.Add(tagText)
    End Sub
End Class
