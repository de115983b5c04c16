Imports System.IO
Imports NLog
Imports NLog.Config
Imports NLog.Targets
Imports TalteVan.Forms
Namespace MacroSheet
''' <summary>
''' One shared logger, loaded from a config file beside the add-in assembly, plus an optional
''' on-screen log panel target.
''' </summary>
Friend NotInheritable Class MacroSheetLog

    'Version of the running NLog Assembly
    Private Shared _versionNlog As Version = Nothing

    'Define any static variable
    Private Shared _log As Logger = Nothing

    Sub New()

    End Sub

    Public Shared Sub Init()
        Dim log As NLog.Logger = MacroSheetLog.Logger
        'Set NLog-variable ${Product} to My.Application.Info.ProductName
        Try
            ' Failures are ignored, so logging still works when Configuration is Nothing.
            log.Factory.Configuration.Variables("Product") = My.Application.Info.ProductName
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Get the singleton-instance of logger.
    ''' </summary>
    Friend Shared ReadOnly Property Logger As Logger
        Get
            ' If the attribute is missing or cannot be parsed as a Version, the field stays
            ' Nothing and the read is retried on the next access.
            If _versionNlog Is Nothing Then
                Try
                    _versionNlog = New Version(CType(GetType(LogManager).Assembly.GetCustomAttributes(GetType(System.Reflection.AssemblyInformationalVersionAttribute), False).FirstOrDefault(), System.Reflection.AssemblyInformationalVersionAttribute).InformationalVersion)
                Catch
                End Try
            End If
            If _log Is Nothing Then
                Try
                    ' A separate LogFactory keeps this configuration apart from the global
                    ' LogManager. If the file cannot be loaded, the global logger is used instead.
                    _log = New LogFactory(New XmlLoggingConfiguration(GetConfigFile())).GetCurrentClassLogger()
                Catch ex As Exception
                    _log = LogManager.GetCurrentClassLogger()
                End Try
            End If
            Return _log
        End Get
    End Property


    ''' -------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Creates an refernces for a viewer-control (user-control) as logging target. </summary>
    ''' <param name="targetName"> Name of the logging target. </param>
    ''' <param name="formName"> Name of the form where the user-control is placed (default = "ExcelAdmin"). </param>
    ''' <param name="controlName"> Name of the user-control on the form. </param>
    ''' -------------------------------------------------------------------------------------------
    Friend Shared Sub InitializeViewerCtrlLogger(Optional targetName As String = "AdminRichTextBox", Optional formName As String = "ExcelAdmin", Optional controlName As String = "rtbLog")

        Dim t As NlogViewerCtrlTarget
        t = New NlogViewerCtrlTarget With {.Name = targetName}

        Dim level As LogLevel = LogLevel.Info

        ' With no configuration, SimpleConfigurator makes this target, at Info and above, the
        ' whole configuration and returns.
        If Logger.Factory.Configuration Is Nothing Then
            NLog.Config.SimpleConfigurator.ConfigureForTargetLogging(t, level)
            Return
        End If

        'remove if an target exists in the configuration
        RemoveViewerCtrlLogger(targetName)

        ' Any earlier target with this name was removed just above, so repeated calls replace it
        ' rather than add a second one.
        Logger.Factory.Configuration.AddTarget(targetName, t)
        ' The "*" pattern sends every logger's Info and higher messages to the panel.
        Dim loggingRule As New LoggingRule("*", level, t)
        Logger.Factory.Configuration.LoggingRules.Add(loggingRule)
        ' Makes loggers that already exist, including the shared one, pick up the new rule.
        Logger.Factory.ReconfigExistingLoggers()

    End Sub

    ''' -------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Remove the target from the logging configuration. </summary>
    ''' <param name="targetName"> Name of the logging target. </param>
    '''
    ''' <remarks>
    ''' The user control must be disposed before (close of parent form).
    ''' </remarks>
    ''' -------------------------------------------------------------------------------------------
    Friend Shared Sub RemoveViewerCtrlLogger(Optional targetName As String = "AdminRichTextBox")

        ' Only the first rule that lists the target is removed. The target itself is always
        ' removed once found.
        If Not Logger.Factory.Configuration Is Nothing AndAlso Not Logger.Factory.Configuration.FindTargetByName(targetName) Is Nothing Then
            Dim myLoggingRule As LoggingRule = Nothing
            For Each l In Logger.Factory.Configuration.LoggingRules

                If l.Targets.Contains(Logger.Factory.Configuration.FindTargetByName(targetName)) Then
                    myLoggingRule = l
                    Exit For
                End If
            Next

            If Not myLoggingRule Is Nothing Then
                Logger.Factory.Configuration.LoggingRules.Remove(myLoggingRule)
            End If
            Logger.Factory.Configuration.RemoveTarget(targetName)
            Logger.Factory.ReconfigExistingLoggers()
        End If
    End Sub

    ''' <summary>
    ''' Writes the given message to the logfile and/or rich textbox, depending on the log levels
    ''' </summary>    
    ''' <param name="message">The message to be logged</param>
    ''' <param name="logLevel">The log-level of the  message</param>
    ''' <param name="rowNumber">Set a row number if the logging relates to a specific data row</param>
    ''' <param name="ex">Exception to be logged</param>
    Friend Shared Sub WriteLogMessage(message As String, logLevel As LogLevel, Optional rowNumber As UShort = 0, Optional ex As Exception = Nothing)
        ' An open ExcelAdmin form takes precedence over ExcelUser. Only one log panel is expanded.
        Dim adminExcel As ExcelAdmin = System.Windows.Forms.Application.OpenForms.OfType(Of ExcelAdmin)().FirstOrDefault()
        ' ExcelUser is found by its name: under Mono its type (its WPF log host) cannot be loaded.
        Dim userExcelOpen As Boolean = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(Function(f) f.Name = "ExcelUser")

        If adminExcel IsNot Nothing Then
            adminExcel.CollapseLogControl(False)
        ElseIf userExcelOpen Then
            ExpandUserLogControl()
        End If

        Dim rowNumberString As String = String.Empty

        ' Row 0 is the default and means no row prefix. UShort limits row numbers to 65535.
        If (rowNumber > 0) Then
            rowNumberString = String.Format(My.Resources.Languages.Language.Text_Row, rowNumber.ToString()) & Environment.NewLine
        End If

        Try
            If ex Is Nothing Then
                Logger.Log(logLevel, "- " & rowNumberString & message & Environment.NewLine)
            Else
                ' From NLog 4.3.11 on, or when the version is unknown, the exception-first
                ' overload is used. Older versions get the message-first overload.
                If _versionNlog Is Nothing OrElse _versionNlog.CompareTo(New System.Version("4.3.11")) >= 0 Then
                    Logger.Log(logLevel, ex, rowNumberString & message)
                Else
                    Logger.Log(logLevel, rowNumberString & message, ex)
                End If
            End If
        Catch exc As Exception
            'Logging-error should not affect the running process
        End Try
    End Sub

    Private Shared Sub ExpandUserLogControl()
        System.Windows.Forms.Application.OpenForms.OfType(Of ExcelUser)().First().CollapseLogControl(False)
    End Sub

    Private Shared Function GetConfigFile() As String
        ' CodeBase is a file URI and LocalPath turns it into a plain path. For example, a
        ' folder\X.dll yields folder\X.dll.config and folder\X.dll.nlog.
        Dim dllPath As String = New Uri(Reflection.Assembly.GetAssembly(GetType(MacroSheetLog)).CodeBase).LocalPath
        Dim dir As String = Path.GetDirectoryName(dllPath)
        Dim fileConfig As String = dllPath & ".config"

        'First, use the dllname.dll.config if it contains named targets
        If File.Exists(fileConfig) AndAlso New XmlLoggingConfiguration(fileConfig).ConfiguredNamedTargets.Count > 0 Then
            Return fileConfig
        End If

        'Second, try dllname.dll.nlog
        If File.Exists(dllPath & ".nlog") Then
            Return dllPath & ".nlog"
        End If

        'Third, check for 'NLog.config'
        If File.Exists(System.IO.Path.Combine(dir, "NLog.config")) Then
            Return Path.Combine(dir, "NLog.config")
        End If

        'Four, check for 'NLog.dll.nlog'
        If File.Exists(System.IO.Path.Combine(dir, "NLog.dll.nlog")) Then
            Return Path.Combine(dir, "NLog.dll.nlog")
        End If

        'Five, use dllname.dll.config, can be empty
        If File.Exists(fileConfig) Then
            Return fileConfig
        End If

        ' No candidate file was found.
        Return String.Empty
    End Function

    Private Shared Function GetLogLevel(level As LogLevel) As LogLevel
        ' Each standard level maps to itself. Any other value yields Off.
        Dim selectedLevel As LogLevel = LogLevel.Off

        Select Case level
            Case LogLevel.Off
                selectedLevel = LogLevel.Off
            Case LogLevel.Trace
                selectedLevel = LogLevel.Trace
            Case LogLevel.Debug
                selectedLevel = LogLevel.Debug
            Case LogLevel.Info
                selectedLevel = LogLevel.Info
            Case LogLevel.Warn
                selectedLevel = LogLevel.Warn
            Case LogLevel.Error
                selectedLevel = LogLevel.Error
            Case LogLevel.Fatal
                selectedLevel = LogLevel.Fatal
        End Select

        Return selectedLevel
    End Function

End Class
End Namespace
