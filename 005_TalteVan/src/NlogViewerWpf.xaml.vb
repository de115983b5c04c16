' Shows NLog events in a WPF list view. Each NlogViewerCtrlTarget found in the logger
' configuration raises LogReceived, which turns the event into an indented, colored LogItem. On
' the UI thread the item is queued in LogAdd, and MoveLines then moves it into the bound Log
' collection while trimming the oldest rows. LogViewerData is the control's DataContext and holds
' the rows, the current selection and the copy and clear commands built on RelayCommand. Handlers
' are attached once OnLoggerChanged has filled the target list, and also when LogViewer is
' switched back to False. Setting LogViewer to True detaches them and reorders the columns.
Imports System.ComponentModel
Imports System.Windows.Media
Imports NLog
Imports NLog.Common
Imports System.Text
Imports NLog.LayoutRenderers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Runtime.CompilerServices
Partial Public Class NlogViewerWpf
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Raised by a double click when exactly one row is selected and that row has a Row number.
    ''' </summary>
    Public Event RowDoubleclick(sender As Object, e As RowDoubleclickedEventArgs)

    ''' <summary>
    ''' Set when OnLoggerChanged finds at least one viewer target; at initialization it decides
    ''' whether Data.Padding is taken from IndentationPadding.
    ''' </summary>
    Private _isTargetConfigured As Boolean

    ''' <summary>
    ''' Targets whose LogReceived is currently handled, kept so the handlers can be removed before
    ''' the list is rebuilt or when LogViewer becomes True.
    ''' </summary>
    Private _targets As New List(Of NlogViewerCtrlTarget)

    Private _logViewer As Boolean = False

    ''' <summary>
    ''' Created with the control and used as its DataContext, so the XAML bindings for rows and
    ''' commands resolve against it.
    ''' </summary>
    Public Property Data As LogViewerData = New LogViewerData

    Public Class LogViewerData
        Implements INotifyPropertyChanged

        Private _log As Object = New ObjectModel.ObservableCollection(Of LogItem)
        Public Property Log As ObjectModel.ObservableCollection(Of LogItem)
            Get
                Return _log
            End Get
            Set(value As ObjectModel.ObservableCollection(Of LogItem))
                _log = value
                ' Lets a binding pick up a replaced collection; changes inside the collection are
                ' reported by ObservableCollection itself.
                OnPropertyChanged("Log")
            End Set
        End Property

        ''' <summary>
        ''' Mirror of the list view's selection, refreshed by ListViewNlog_SelectionChanged and read
        ''' by the copy command and the double-click handler.
        ''' </summary>
        Public Property SelectedItems As New List(Of LogItem)

        ''' <summary>
        ''' Staging queue filled on the UI thread by LogReceived and drained by MoveLines.
        ''' </summary>
        Public Property LogAdd As New List(Of LogItem)

        Public Sub MoveLines()
            ' The count is read once and each pass takes index 0, so exactly the queued items move
            ' in arrival order while LogAdd shrinks. With MaxLines 500 and 500 rows, adding one
            ' gives 501 and the oldest row at index 0 is dropped. A value of 0 or less disables
            ' trimming.
            For i = 0 To LogAdd.Count - 1
                Log.Add(LogAdd(0))
                LogAdd.RemoveAt(0)
                If MaxLines > 0 Then
                    While Log.Count > MaxLines
                        Log.RemoveAt(0)
                    End While
                End If
            Next
        End Sub

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Triggers the PropertyChanged Event
        ''' </summary>
        ''' <param name="propertyName">Name of the changed poperty</param>
        Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Overwritten by LogReceived from each event's "maxLines" property.
        ''' </summary>
        Public Property MaxLines As Long = 500

        ''' <summary>
        ''' Inserted once per indentation level in front of messages, and placed between timestamp
        ''' and message when copying.
        ''' </summary>
        Public Property Padding As String = String.Empty

        Private _copyToClipboardCommand As ICommand
        Public ReadOnly Property CopyToClipboardCommand As ICommand
            Get
                ' Created on first access, so every later read returns the same command instance.
                If _copyToClipboardCommand Is Nothing Then
                    _copyToClipboardCommand = New RelayCommand(AddressOf CopyToClipboard, AddressOf CanCopyToClipboard)
                End If
                Return _copyToClipboardCommand
            End Get
        End Property

        ''' <summary>
        ''' Copies listview entries to clipboard
        ''' </summary>
        Private Sub CopyToClipboard(obj As Object)
            Dim clipBoard As String = ""
            If Log.Count = 0 Then Return
            ' With two or more selected rows only those are copied; with one or none the whole log
            ' is copied. Each entry is timestamp, Padding and message, then the exception on its
            ' own line if present, and ends with a line break.
            If SelectedItems.Count > 1 Then
                For Each row In SelectedItems
                    clipBoard &= row.Timestamp
                    clipBoard &= Padding
                    clipBoard &= row.Message
                    If Not String.IsNullOrEmpty(row.Exception) Then
                        clipBoard &= vbNewLine
                        clipBoard &= row.Exception
                    End If
                    clipBoard &= vbNewLine
                Next
            Else
                For Each row In Log
                    clipBoard &= row.Timestamp
                    clipBoard &= Padding
                    clipBoard &= row.Message
                    If Not String.IsNullOrEmpty(row.Exception) Then
                        clipBoard &= vbNewLine
                        clipBoard &= row.Exception
                    End If
                    clipBoard &= vbNewLine
                Next
            End If
            ' Uses the Windows Forms clipboard rather than the WPF one.
            System.Windows.Forms.Clipboard.SetText(clipBoard)
        End Sub

        ''' <summary>
        ''' Checks if items exist in listview
        ''' </summary>
        Private Function CanCopyToClipboard(obj As Object) As Boolean
            ' Keeps the copy menu item disabled while the log is empty.
            Return Log.Count > 0
        End Function

        Private _clearListCommand As ICommand
        Public ReadOnly Property ClearListCommand As ICommand
            Get
                If _clearListCommand Is Nothing Then
                    _clearListCommand = New RelayCommand(AddressOf ClearList, AddressOf CanClearList)
                End If
                Return _clearListCommand
            End Get
        End Property

        Private Sub ClearList(obj As Object)
            Log.Clear()
        End Sub

        Private Function CanClearList(obj As Object) As Boolean
            ' Like copying, clearing is only offered while rows exist.
            Return Log.Count > 0
        End Function

    End Class

    ''' <summary>
    ''' One row of the list view; besides the log data it carries per-row display values that the
    ''' item template can bind to.
    ''' </summary>
    Public Class LogItem

        Private _message As String

        Public Property Message As String
            Get
                Return _message
            End Get
            Set(value As String)
                ' Trailing line breaks are removed first, so a message that only ends in one is
                ' not treated as multi-line.
                While value.EndsWith(vbNewLine)
                    value = value.Substring(0, value.Length - vbNewLine.Length)
                End While
                If value IsNot Nothing AndAlso value.Contains(vbNewLine) Then
                    Dim lines() As String = value.Split({vbNewLine}, StringSplitOptions.None)
                    ' A multi-line message whose first line is "- " plus the Text_Row resource
                    ' text without "{0}", followed by digits, carries a row number. The digits
                    ' after the last space become Row, and that line and any blank lines after it
                    ' are dropped. Any other text is stored unchanged.
                    If System.Text.RegularExpressions.Regex.Match(lines(0), "^- " & My.Resources.Languages.Language.Text_Row.Replace("{0}", "") & "[0-9]+$").Success Then
                        Row = CInt(lines(0).Substring(lines(0).LastIndexOf(" ") + 1))
                        lines = lines.Skip(1).ToArray
                        While lines.Length > 0 AndAlso String.IsNullOrWhiteSpace(lines.First)
                            lines = lines.Skip(1).ToArray
                        End While
                        _message = Join(lines, vbNewLine)
                        Return
                    End If
                End If
                _message = value
            End Set
        End Property

        Public Property Timestamp As String

        Public Property Level As String

        Public Property Exception As String

        Public Property Color As Brush

        Public Property ToolTip As String

        Public Property ToolTipDuration As Integer = Integer.MaxValue

        ''' <summary>
        ''' Set only by the Message setter when a row line is found; RowDoubleclick is raised only
        ''' for rows that have it.
        ''' </summary>
        Public Property Row As Integer?

        Public Property No As Integer?

        Public Property TextWrapping As TextWrapping = System.Windows.TextWrapping.NoWrap

        Public Property TextMaxHeight As Double = 12

        Public Property ListViewItemMaxHeight As Double = 40
    End Class

    Public Class RowDoubleclickedEventArgs
        Inherits System.EventArgs

        Public Property Row As Integer
    End Class

    Public Property LogViewer As Boolean
        Get
            Return _logViewer
        End Get
        Set(value As Boolean)
            ' Only an actual change acts, so handlers are never added or removed twice for the
            ' same state. True detaches the handler from every known target; False attaches it
            ' again.
            If Not _logViewer.Equals(value) Then
                _logViewer = value
                For Each target In _targets
                    If _logViewer Then
                        RemoveHandler target.LogReceived, AddressOf LogReceived
                    Else
                        AddHandler target.LogReceived, AddressOf LogReceived
                    End If
                Next
                If _logViewer Then
                    ' Each Move puts one column at the next index, giving Timestamp, Level, Row,
                    ' Message, No, Exception from left to right. No gets a width of 40, and a
                    ' width of NaN lets WPF size Exception to its content.
                    Dim columns As GridViewColumnCollection = TryCast(ListViewNlog.View, GridView).Columns
                    HeaderNo.Width = 40
                    columns.Move(columns.IndexOf(HeaderTimestamp), 0)
                    columns.Move(columns.IndexOf(HeaderLevel), 1)
                    columns.Move(columns.IndexOf(HeaderRow), 2)
                    columns.Move(columns.IndexOf(HeaderMessage), 3)
                    columns.Move(columns.IndexOf(HeaderNo), 4)
                    HeaderException.Width = Double.NaN
                    columns.Move(columns.IndexOf(HeaderException), 5)
                End If
            End If
        End Set
    End Property

    Public Sub New()
        IsTargetConfigured = False
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Bindings declared in the XAML resolve against Data from here on.
        DataContext = Data
    End Sub

    ''' <summary>
    ''' Rebuilds the subscriptions from the current logger configuration; while LogViewer is True it
    ''' does nothing.
    ''' </summary>
    Public Sub OnLoggerChanged()

        If Not LogViewer Then
            ' Old handlers are removed first, so a target that is still configured is not
            ' subscribed twice.
            For Each target In _targets
                RemoveHandler target.LogReceived, AddressOf LogReceived
            Next

            _targets.Clear()
            ' Only NlogViewerCtrlTarget instances in the configuration of this logger's factory
            ' are used. IsTargetConfigured becomes True if at least one is found.
            For Each target In MacroSheet.MacroSheetLog.Logger.Factory.Configuration.AllTargets.Where(Function(t) TypeOf t Is NlogViewerCtrlTarget).Cast(Of NlogViewerCtrlTarget)()
                _targets.Add(target)
                IsTargetConfigured = True
                AddHandler target.LogReceived, AddressOf LogReceived
            Next
        End If
    End Sub

    Private Sub NlogViewerWpf_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        HeaderMessage.Header = My.Resources.Languages.Language.NlogViewer_Message
        HeaderTimestamp.Header = My.Resources.Languages.Language.NlogViewer_Timestamp
        HeaderLevel.Header = My.Resources.Languages.Language.NlogViewer_Level
        HeaderException.Header = My.Resources.Languages.Language.NlogViewer_Exception
        HeaderRow.Header = My.Resources.Languages.Language.NlogViewer_Row
        MenuItemCopyToClipboard.Header = My.Resources.Languages.Language.NlogViewer_CopyToClipboard
        MenuItemClearList.Header = My.Resources.Languages.Language.NlogViewer_ClearList

        ' Padding is taken only when no target is configured yet and LogViewer is off; otherwise
        ' it keeps its current value.
        If Not IsTargetConfigured AndAlso Not LogViewer Then Data.Padding = New IndentationLayoutRenderer().IndentationPadding
    End Sub

    ''' <summary>
    ''' Copied into Data because the commands live on LogViewerData and cannot see the list view.
    ''' </summary>
    Private Sub ListViewNlog_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If ListViewNlog.SelectedItems Is Nothing Then
            Data.SelectedItems = New List(Of LogItem)
        Else
            Data.SelectedItems = ListViewNlog.SelectedItems.Cast(Of LogItem).ToList
        End If
    End Sub

    Private Sub ListViewNlog_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If Data.SelectedItems.Count = 1 Then
            If Data.SelectedItems.First.Row IsNot Nothing Then
                RaiseEvent RowDoubleclick(Me, New RowDoubleclickedEventArgs() With {.Row = Data.SelectedItems.First.Row})
            End If
        End If
    End Sub

    Public Property IsTargetConfigured As Boolean
        Get
            Return _isTargetConfigured
        End Get
        Private Set(value As Boolean)
            _isTargetConfigured = value
        End Set
    End Property

    Public Sub Clear()
        Data.Log.Clear()
        Refresh()
    End Sub

    Private Sub Refresh()
        ' Invoking an empty action at Render priority returns only after queued dispatcher work at
        ' that priority or above has run. The new rows are therefore laid out before the caller
        ' continues.
        ListViewNlog.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Render, New Action(Sub() Return))
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Data.Log.Count
        End Get
    End Property

    ''' <summary>
    ''' Runs on the thread that logs. The item is built there and then handed to the UI thread.
    ''' </summary>
    Protected Sub LogReceived(log As AsyncLogEventInfo)
        ' MaxLines follows the "maxLines" property of every event, so each event is expected to
        ' carry it.
        Data.MaxLines = log.LogEvent.Properties("maxLines")
        Dim message As New StringBuilder(log.LogEvent.FormattedMessage)
        Dim length = message.Length
        Dim padding As Integer = 0
        ' A numeric first format parameter is the indentation level: with 2, Data.Padding is
        ' inserted twice in front of the message. A missing or non-numeric parameter means no
        ' indentation.
        If log.LogEvent.Parameters IsNot Nothing AndAlso log.LogEvent.Parameters.Count > 0 AndAlso IsNumeric(log.LogEvent.Parameters(0)) Then padding = CInt(Val(log.LogEvent.Parameters(0)))
        For i = 1 To padding
            message.Insert(0, Data.Padding)
        Next
        Dim item = New LogItem() With {
            .Message = message.ToString,
            .Timestamp = log.LogEvent.TimeStamp.ToString,
            .Level = log.LogEvent.Level.ToString,
            .Exception = log.LogEvent.Exception?.ToString
        }
        ' Debug is gray, Warn orange, Error red and Fatal dark red; Info, Trace and any other
        ' level are black.
        Select Case log.LogEvent.Level
            Case LogLevel.Debug
                item.Color = Brushes.Gray
            Case LogLevel.Warn
                item.Color = Brushes.Orange
            Case LogLevel.Error
                item.Color = Brushes.Red
            Case LogLevel.Fatal
                item.Color = Brushes.DarkRed
            Case Else
                item.Color = Brushes.Black
        End Select
        ' The tooltip shows the message without indentation, and before the Message setter removes
        ' a row line.
        item.ToolTip = log.LogEvent.FormattedMessage
        ' Dispatcher.Invoke waits until the UI thread has added the item, because Log is bound to
        ' the list view and must change on that thread. The newest row is then scrolled into view.
        Dispatcher.Invoke(Sub()
                              Data.LogAdd.Add(item)
                              Data.MoveLines()
                              ListViewNlog.ScrollIntoView(Data.Log.Last)
                              Refresh()
                          End Sub)
    End Sub

#Region "RelayCommand"

    ''' <summary>
    ''' ICommand that forwards Execute and CanExecute to the delegates given to the constructor; the
    ''' copy and clear commands of LogViewerData use it.
    ''' </summary>
    Public Class RelayCommand

        Implements ICommand

        '''<Summary>
        ''' Command to delegate
        '''</Summary>
        Private ReadOnly _execute As Action(Of Object)

        Private ReadOnly _canExecute As Predicate(Of Object)

        '''<Summary>
        ''' Instantiates the Command Delegate
        '''</Summary>
        Public Sub New(executeDelegate As Action(Of Object), Optional canExecuteDelegate As Predicate(Of Object) = Nothing)

            Me._execute = executeDelegate
            Me._canExecute = canExecuteDelegate

        End Sub
        '''<Summary>
        ''' <see cref="ICommand.CanExecute"/>
        '''</Summary>
        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute

            ' Without a predicate the command is always enabled.
            Return Me._canExecute Is Nothing OrElse Me._canExecute(parameter)

        End Function

        ''' <summary>
        ''' Forwards to WPF's CommandManager.RequerySuggested, so the bound menu items ask CanExecute
        ''' again after input, for example when the log has been filled or cleared meanwhile.
        ''' </summary>
        Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
            AddHandler(value As EventHandler)
                AddHandler CommandManager.RequerySuggested, value
            End AddHandler
            RemoveHandler(value As EventHandler)
                RemoveHandler CommandManager.RequerySuggested, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As EventArgs)
            End RaiseEvent
        End Event

        '''<Summary>
        ''' <see cref="ICommand.Execute"/>
        '''</Summary>
        Public Sub Execute(parameter As Object) Implements ICommand.Execute

            ' Passes the command parameter to the delegate; the copy and clear methods ignore it.
            Me._execute(parameter)

        End Sub

    End Class
#End Region
End Class
