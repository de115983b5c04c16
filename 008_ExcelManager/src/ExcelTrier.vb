' Wraps NetOffice calls into a running Excel instance so that passing COM failures are retried
' instead of surfacing at once. Most methods follow one pattern. They run a delegate or read a
' property. On COMException they sleep sleepTime ms and try again until the try count passes its
' limit. On ObjectDisposedException they submit a Telemetry issue and return an empty result. When
' the retries run out, some methods ask the user whether to keep waiting, which starts a fresh
' round. Otherwise they throw OfficeException or return Nothing, False or "". Higher-level helpers
' such as the sheet deletes save DisplayAlerts and ScreenUpdating, switch them off, act, and
' restore the saved values in Finally.
Imports FenbeRo
Imports System.Runtime.CompilerServices
Imports NetOffice
Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums
Imports System.Runtime.InteropServices


Public Class ExcelTrier

    ''' <summary>
    ''' Limit used by the retry loops as "tries &lt;= maxTries", so a round makes up to six
    ''' attempts: a failure at tries 5 becomes 6 and ends it.
    ''' </summary>
    Private Const maxTries = 5
    ''' <summary>
    ''' Pause in milliseconds after each COMException; six failed attempts cost 6 × 750 = 4.5
    ''' seconds per round.
    ''' </summary>
    Private Const sleepTime = 750

    Public Shared Function TryDeleteSheet(pSheet As NetOffice.ExcelApi.Worksheet, Optional throwIfCant As Boolean = True) As Boolean
        ' DisplayAlerts is switched off first so that Delete does not raise a confirmation
        ' prompt. throwIfCant True makes a failure to switch it off throw rather than return
        ' False. Alerts are put back as they were after the delete.
        Dim xlApp = If(pSheet Is Nothing, Nothing, pSheet.Application)
        ' Nothing when the application or its DisplayAlerts cannot be read; the Finally then
        ' restores True through GetValueOrDefault.
        Dim origDisplayAlerts = If(xlApp Is Nothing, Nothing, tryGetDisplayAlerts(xlApp))
        ' AndAlso short-circuits, so a workbook without another visible worksheet is refused
        ' before DisplayAlerts is touched, and Finally never runs on that path.
        If hasEnoughVisibleSheets(pSheet) AndAlso trySetDisplayAlerts(pSheet.Application, False, True) Then
            Try
                ' askUser is False, so the delete gets a single round of retries and no prompt;
                ' the returned Boolean is the delete's outcome.
                Return tryExcelAction(Sub() pSheet.Delete(), False, throwIfCant)
            Finally
                ' Runs even when the delete throws; throwIfCant False keeps a failed restore from
                ' replacing the delete's own exception.
                trySetDisplayAlerts(xlApp, origDisplayAlerts.GetValueOrDefault(True), False)
            End Try
        Else
            Return False
        End If
    End Function


    Public Shared Function TryDeleteSheet(pSheet As NetOffice.ExcelApi.Chart, Optional throwIfCant As Boolean = True) As Boolean
        ' Same guard as the Worksheet overload: it needs another visible worksheet, and alerts
        ' are turned off so the delete runs without a prompt, then put back.
        Dim xlApp = If(pSheet Is Nothing, Nothing, pSheet.Application)
        Dim origDisplayAlerts = If(xlApp Is Nothing, Nothing, tryGetDisplayAlerts(xlApp))
        If hasEnoughVisibleSheets(pSheet) AndAlso trySetDisplayAlerts(pSheet.Application, False, True) Then
            Try
                Return tryExcelAction(Sub() pSheet.Delete(), False, throwIfCant)
            Finally
                trySetDisplayAlerts(xlApp, origDisplayAlerts.GetValueOrDefault(True), False)
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A zero result from the Win32 call means the Excel main window does not currently accept
    ''' input; Hwnd is read directly, with no retry.
    ''' </summary>
    Public Shared Function IsDisabled(xlApp As NetOffice.ExcelApi.Application) As Boolean
        Return IsWindowEnabled(xlApp.Hwnd) = 0
    End Function


    ''' <summary>
    ''' Only worksheets are counted, so another visible chart sheet does not count as enough for
    ''' deleting a chart.
    ''' </summary>
    Private Shared Function hasEnoughVisibleSheets(pSheet As NetOffice.ExcelApi.Chart) As Boolean
        If pSheet Is Nothing Then Return False

        ' The value is thrown away. The call only retries reading Parent until Excel answers, and
        ' throwIfCant defaults to True, so it throws OfficeException if Parent never becomes
        ' readable.
        tryExcelFunction(Function() pSheet.Parent, False)

        ' Parent is read again directly here; anything that is not a Workbook gives Nothing and
        ' refuses the delete.
        Dim parent = TryCast(pSheet.Parent, NetOffice.ExcelApi.Workbook)


        If parent Is Nothing Then
            Return False
        End If

        ' With throwIfCant False an unreadable name comes back as "", so every worksheet with a
        ' name is then counted.
        Dim ss = tryExcelFunction(Function() pSheet.Name, False, throwIfCant:=False)
        Dim count = 0
        For Each xw In parent.Worksheets
            Dim w = TryCast(xw, NetOffice.ExcelApi.Worksheet)
            ' The sheet being deleted is left out by matching its name, not by object reference.
            If w IsNot Nothing AndAlso w.Name <> ss Then
                ' Hidden and very hidden sheets do not count. Example: Sheet1 visible, Sheet2
                ' hidden, deleting Sheet1 gives count 0, so an issue is submitted and False
                ' returned.
                If w.Visible = XlSheetVisibility.xlSheetVisible Then count += 1
            End If
        Next

        If count = 0 Then
            Telemetry.SubmitIssue("Tried to delete a sheet called " & ss & " but it was the only visible one")
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same check as the Chart overload, but the sheet excluded by name is itself a worksheet.
    ''' </summary>
    Private Shared Function hasEnoughVisibleSheets(pSheet As NetOffice.ExcelApi.Worksheet) As Boolean
        If pSheet Is Nothing Then Return False

        tryExcelFunction(Function() pSheet.Parent, False)

        Dim parent = TryCast(pSheet.Parent, NetOffice.ExcelApi.Workbook)


        If parent Is Nothing Then
            Return False
        End If

        Dim ss = tryExcelFunction(Function() pSheet.Name, False, throwIfCant:=False)
        Dim count = 0
        ' Each worksheet's Name and Visible are read directly inside the loop, without the retry
        ' wrapper.
        For Each xw In parent.Worksheets
            Dim w = TryCast(xw, NetOffice.ExcelApi.Worksheet)
            If w IsNot Nothing AndAlso w.Name <> ss Then
                If w.Visible = XlSheetVisibility.xlSheetVisible Then count += 1
            End If
        Next

        If count = 0 Then
            Telemetry.SubmitIssue("Tried to delete a sheet called " & ss & " but it was the only visible one")
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Runs the Object overload with the default retry limit, then converts the result with
    ''' TryCast, which yields Nothing when the value is not an Object(,).
    ''' </summary>
    Public Shared Function tryExcelFunction(tFunc As Func(Of Object(,)), Optional askUserIfExcelBusy As Boolean = False, Optional throwIfCant As Boolean = True) As Object(,)
        Return TryCast(tryExcelFunction(tFunc, maxTries, askUserIfExcelBusy, throwIfCant), Object(,)) '<- This cast does not work if the Function() returns an object - it works if you add an edition of AslineOf hat casts to a 2d array of objects but it doesn't seem appropriate.
    End Function

    ''' <summary>
    ''' Uses the class retry limit; askUserIfExcelBusy decides whether a prompt can start another
    ''' round.
    ''' </summary>
    Public Shared Function tryExcelFunction(tFunc As Func(Of Object), Optional askUserIfExcelBusy As Boolean = False, Optional throwIfCant As Boolean = True) As Object
        Return tryExcelFunction(tFunc, maxTries, askUserIfExcelBusy, throwIfCant)
    End Function

    ''' <summary>
    ''' Called once per exhausted round, after the last COMException of that round.
    ''' </summary>
    Private Shared Sub alertToException(ex As Exception)
        Telemetry.SubmitIssue("Could not access Excel for some reason: " & ex.Message)
    End Sub

    ''' <summary>
    ''' Outer loop: rounds that the user agrees to. Inner loop: attempts within a round. The first
    ''' value produced without an exception is returned at once, even if it is Nothing.
    ''' </summary>
    Public Shared Function tryExcelFunction(tFunc As Func(Of Object), pTries As Integer, askUser As Boolean, Optional throwIfCant As Boolean = True) As Object
        Dim tries As Integer
        Dim lastEx As COMException
        Dim retVal As Object

        Do
            ' Reset per round, so each round the user accepts gets the full pTries + 1 attempts
            ' again.
            tries = 0

            Do
                Try
                    retVal = tFunc()
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                    Return Nothing

                Catch ex As COMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    ' Continue Do goes to the Loop While test. With pTries 5, failures take tries
                    ' from 1 to 6 and the sixth ends the round.
                    Continue Do
                End Try
                Return retVal
            Loop While tries <= pTries

            ' Reached only after the inner loop gives up, which needs at least one COMException.
            If lastEx IsNot Nothing Then
                alertToException(lastEx)
            End If

        Loop While userWantsToKeepWaiting(askUser)

        ' lastEx is passed to OfficeException as the inner cause, so the caller can still see the
        ' last COM failure.
        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns Boolean? so that "gave up" or "disposed" (Nothing) is distinct from a genuine False
    ''' from the delegate.
    ''' </summary>
    Public Shared Function tryExcelFunction(tFunc As Func(Of Boolean), Optional askUserIfExcelBusy As Boolean = False, Optional throwIfCant As Boolean = True) As Boolean?
        Return tryExcelFunction(tFunc, maxTries, askUserIfExcelBusy, throwIfCant)
    End Function

    ''' <summary>
    ''' With askUser False the answer is always No, so callers that do not ask make exactly one
    ''' round of retries.
    ''' </summary>
    Private Shared Function userWantsToKeepWaiting(askUser As Boolean) As Boolean
        If Not askUser Then
            Return False
        Else
            Try
                Telemetry.SubmitIssue("Waiting for Excel")
                ' Modal box that blocks the calling thread until answered; Yes restarts a full
                ' round of retries in the caller.
                Dim ans = MsgBox("Excel is not responding. It may be busy, showing a dialog box, or waiting for input from you. Do you want Openbox to keep waiting for Excel to respond?", MsgBoxStyle.YesNo, "Openbox") = MsgBoxResult.Yes
                Telemetry.SubmitIssue("User ok to wait?" & ans.ToString())
                Return ans
            Catch ex As Exception
                Telemetry.SubmitException(ex)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Same control flow as the Object version; retryVal is a plain Boolean, lifted to Boolean?
    ''' only on return.
    ''' </summary>
    Public Shared Function tryExcelFunction(tFunc As Func(Of Boolean), pTries As Integer, askUser As Boolean, Optional throwIfCant As Boolean = True) As Boolean?
        Dim tries As Integer
        Dim lastEx As COMException
        Dim retVal As Boolean

        Do
            tries = 0

            Do
                Try
                    retVal = tFunc()
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                    Return Nothing

                Catch ex As COMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    Continue Do
                End Try
                Return retVal
            Loop While tries <= pTries

            If lastEx IsNot Nothing Then
                alertToException(lastEx)
            End If

        Loop While userWantsToKeepWaiting(askUser)

        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function tryExcelFunction(tFunc As Func(Of String), Optional askUserIfExcelBusy As Boolean = False, Optional throwIfCant As Boolean = True) As String
        Return tryExcelFunction(tFunc, maxTries, askUserIfExcelBusy, throwIfCant)
    End Function

    ''' <summary>
    ''' Unlike the other overloads, giving up without throwing returns "" here, while a disposed
    ''' object still returns Nothing.
    ''' </summary>
    Public Shared Function tryExcelFunction(tFunc As Func(Of String), pTries As Integer, askUser As Boolean, Optional throwIfCant As Boolean = True) As String
        Dim tries As Integer
        ' Initialized here, so the OfficeException below always gets a defined inner exception.
        Dim lastEx As COMException = Nothing
        Dim retVal As String
        Do
            tries = 0
            Do
                Try
                    retVal = tFunc()
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                    Return Nothing

                Catch ex As COMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    Continue Do
                End Try
                Return retVal
            Loop While tries <= pTries

            If lastEx IsNot Nothing Then
                alertToException(lastEx)
            End If

        Loop While userWantsToKeepWaiting(askUser)

        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' A single round with no user prompt. throwIfCant defaults to False, so callers usually get
    ''' Nothing on failure and fall back with GetValueOrDefault.
    ''' </summary>
    Public Shared Function tryGetDisplayAlerts(app As NetOffice.ExcelApi.Application, Optional throwIfCant As Boolean = False) As Boolean?
        Dim tries As Integer = 0
        Dim lastEx As COMException = Nothing
        Dim retVal As Boolean
        Do
            Try
                retVal = app.DisplayAlerts
            Catch ex As ObjectDisposedException
                ' Unlike the delegate overloads, this submits the exception itself as well as the
                ' stack-trace issue.
                Telemetry.SubmitException(ex)
                Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                Return Nothing

            Catch ex As COMException
                lastEx = ex
                tries += 1
                Threading.Thread.Sleep(sleepTime)
                Continue Do
            End Try
            Return retVal
        Loop While tries <= maxTries

        If lastEx IsNot Nothing Then
            alertToException(lastEx)
        End If


        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Mirror of tryGetDisplayAlerts for ScreenUpdating; throwIfCant has no default here.
    ''' </summary>
    Public Shared Function tryGetUpdating(app As NetOffice.ExcelApi.Application, throwIfCant As Boolean) As Boolean?
        Dim tries As Integer = 0
        Dim lastEx As COMException = Nothing
        Dim retVal As Boolean
        Do
            Try
                retVal = app.ScreenUpdating
            Catch ex As ObjectDisposedException
                Telemetry.SubmitException(ex)
                Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                Return Nothing

            Catch ex As COMException
                lastEx = ex
                tries += 1
                Threading.Thread.Sleep(sleepTime)
                Continue Do
            End Try
            Return retVal
        Loop While tries <= maxTries

        If lastEx IsNot Nothing Then
            alertToException(lastEx)
        End If


        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Writes the value and then reads it back, returning True only when the read-back equals
    ''' display.
    ''' </summary>
    Public Shared Function trySetDisplayAlerts(app As NetOffice.ExcelApi.Application, display As Boolean, Optional throwIfCant As Boolean = False) As Boolean
        Dim tries As Integer = 0
        Dim lastEx As COMException = Nothing
        Do
            Try
                app.DisplayAlerts = display

                If app.DisplayAlerts = display Then
                    Return True
                End If
            Catch ex As ObjectDisposedException
                ' A disposed application gives False at once, even when throwIfCant is True.
                Telemetry.SubmitException(ex)
                Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                Return False

            Catch ex As COMException
                lastEx = ex
                tries += 1
                Threading.Thread.Sleep(sleepTime)
                Continue Do
            End Try

        Loop While tries <= maxTries

        If lastEx IsNot Nothing Then
            alertToException(lastEx)
        End If


        ' Throws only after the retries run out; otherwise falls through to return False.
        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        End If

        Return False
    End Function

    ''' <summary>
    ''' Allows at most five attempts ("tries &lt; 5"), one fewer than the maxTries loops, and has no
    ''' flag to stop the final throw.
    ''' </summary>
    Public Shared Sub TrySetUpdating(xlApp As NetOffice.ExcelApi.Application, updating As Boolean)
        Dim tries As Integer = 0
        Dim ok As Boolean = False
        Dim lastEx As COMException = Nothing
        Do
            Try
                xlApp.ScreenUpdating = updating
                ok = True
            Catch ex As ObjectDisposedException
                Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                Return

            Catch ex As COMException
                lastEx = ex
                tries += 1
                Threading.Thread.Sleep(sleepTime)
            End Try

        Loop While Not ok AndAlso tries < 5

        ' ok False with lastEx set means all five attempts hit a COMException.
        If Not ok AndAlso lastEx IsNot Nothing Then
            Throw New OfficeException(lastEx, "Excel not responding")
        End If
    End Sub

    Public Shared Function tryExcelFunction(tFunc As Func(Of Integer), Optional askUserIfExcelBusy As Boolean = False, Optional throwIfCant As Boolean = True) As Integer?
        Return tryExcelFunction(tFunc, maxTries, askUserIfExcelBusy, throwIfCant)
    End Function

    ''' <summary>
    ''' Integer version of the same pattern; Nothing on disposal or on giving up without throwing.
    ''' </summary>
    Public Shared Function tryExcelFunction(tFunc As Func(Of Integer), pTries As Integer, askUser As Boolean, Optional throwIfCant As Boolean = True) As Integer?
        Dim tries As Integer
        Dim lastEx As COMException
        Dim retVal As Integer

        Do
            tries = 0

            Do
                Try
                    retVal = tFunc()
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                    Return Nothing

                Catch ex As COMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    Continue Do
                End Try
                Return retVal
            Loop While tries <= pTries

            If lastEx IsNot Nothing Then
                alertToException(lastEx)
            End If

        Loop While userWantsToKeepWaiting(askUser)

        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function tryExcelAction(act As System.Action, Optional askUserIfExcelBusy As Boolean = False, Optional throwIfCant As Boolean = True) As Boolean
        Return tryExcelAction(act, maxTries, askUserIfExcelBusy, throwIfCant)

    End Function

    ''' <summary>
    ''' The maxTries parameter hides the class constant, so callers such as TrySave can raise the
    ''' limit; with 20 a round is 21 attempts.
    ''' </summary>
    Public Shared Function tryExcelAction(act As System.Action, maxTries As Integer, askUser As Boolean, throwIfCant As Boolean) As Boolean
        Dim tries As Integer
        Dim lastEx As COMException
        Dim passed As Boolean

        Do
            tries = 0

            Do
                Try
                    act()
                    passed = True
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                    Return False
                Catch ex As Exceptions.PropertyGetCOMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    Continue Do
                Catch ex As Exceptions.PropertySetCOMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    Continue Do
                Catch ex As COMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    Continue Do
                End Try
                ' Reached only when act completed, so passed is True here.
                Return passed
            Loop While tries <= maxTries

            If lastEx IsNot Nothing Then
                ' Same message as alertToException, written out inline.
                Telemetry.SubmitIssue("Could not access Excel for some reason: " & lastEx.Message)
            End If

        Loop While userWantsToKeepWaiting(askUser)

        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A probe: when Interactive is already off the answer is False. Otherwise it flips Interactive
    ''' off and on, and any exception from that flip yields True.
    ''' </summary>
    Public Shared Function UserIsEditing(xlApp As NetOffice.ExcelApi.Application) As Boolean
        If Not xlApp.Interactive Then Return False
        Try
            xlApp.Interactive = False
            xlApp.Interactive = True
        Catch
            Return True
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Picks the String overload with no prompt and no throw, so an unreadable name comes back as
    ''' "" after the retries, or Nothing if disposed.
    ''' </summary>
    Public Shared Function getUserName(excelApp As NetOffice.ExcelApi.Application) As String
        Return tryExcelFunction(Function() excelApp.UserName, False, False)
    End Function

    ''' <summary>
    ''' The usual retry rounds around reading the workbook's Application; Nothing on disposal or
    ''' when giving up without throwing.
    ''' </summary>
    Public Shared Function tryGetApplication(pBook As NetOffice.ExcelApi.Workbook, maxTries As Integer, askUser As Boolean, throwIfCant As Boolean) As NetOffice.ExcelApi.Application
        Dim tries As Integer
        Dim lastEx As COMException
        Dim retVal As NetOffice.ExcelApi.Application

        Do
            tries = 0

            Do
                Try
                    retVal = pBook.Application
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                    Return Nothing

                Catch ex As COMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    Continue Do
                End Try
                Return retVal
            Loop While tries <= maxTries

            If lastEx IsNot Nothing Then
                alertToException(lastEx)
            End If

        Loop While userWantsToKeepWaiting(askUser)

        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' This shorter overload always allows the wait prompt.
    ''' </summary>
    Public Shared Function tryGetworksheets(excelFile As NetOffice.ExcelApi.Workbook, throwIfCant As Boolean) As NetOffice.ExcelApi.Sheets
        Return tryGetworksheets(excelFile, True, throwIfCant)
    End Function

    Public Shared Function tryGetworksheets(excelFile As NetOffice.ExcelApi.Workbook, askUser As Boolean, throwIfCant As Boolean) As NetOffice.ExcelApi.Sheets
        ' A null workbook is rejected before any retry, so it never reaches the retry rounds.
        If excelFile Is Nothing Then Throw New ArgumentNullException("excelFile")
        Dim tries As Integer
        Dim lastEx As COMException
        Dim retVal As NetOffice.ExcelApi.Sheets

        Do
            tries = 0

            Do
                Try
                    retVal = excelFile.Worksheets
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                    Return Nothing

                Catch ex As COMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    Continue Do
                End Try
                Return retVal
            Loop While tries <= maxTries

            If lastEx IsNot Nothing Then
                alertToException(lastEx)
            End If

        Loop While userWantsToKeepWaiting(askUser)

        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Applies action to each worksheet in order and returns True only if every one succeeded.
    ''' </summary>
    Friend Shared Function applyActionToEachWorksheet(excelFile As NetOffice.ExcelApi.Workbook, askUser As Boolean, action As System.Action(Of NetOffice.ExcelApi.Worksheet), throwIfCant As Boolean) As Boolean
        If excelFile Is Nothing Then Return False
        Dim wss As NetOffice.ExcelApi.Sheets = tryGetworksheets(excelFile, askUser)
        If wss Is Nothing Then Return False
        ' Entries that are not Worksheet objects are skipped silently.
        For Each w In wss
            Dim ws = TryCast(w, NetOffice.ExcelApi.Worksheet)
            If ws IsNot Nothing Then
                ' Stops at the first worksheet whose action fails. Sheets already handled keep
                ' their changes; with throwIfCant True an OfficeException is thrown instead of
                ' returning False.
                If Not tryExcelAction(Sub() action.Invoke(ws), askUser, throwIfCant) Then Return False
            End If

        Next
        Return True
    End Function

    ''' <summary>
    ''' Range-typed copy of the retry pattern, so callers get a Range without casting; throws by
    ''' default when Excel stays unreachable.
    ''' </summary>
    Public Shared Function TryGetRange(p As Func(Of NetOffice.ExcelApi.Range), Optional askUser As Boolean = False, Optional throwIfCant As Boolean = True) As NetOffice.ExcelApi.Range
        Dim tries As Integer
        Dim lastEx As COMException
        Dim retVal As NetOffice.ExcelApi.Range

        Do
            tries = 0

            Do
                Try
                    retVal = p.Invoke
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                    Return Nothing

                Catch ex As COMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    Continue Do
                End Try
                Return retVal
            Loop While tries <= maxTries

            If lastEx IsNot Nothing Then
                alertToException(lastEx)
            End If

        Loop While userWantsToKeepWaiting(askUser)

        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' A null range gives an empty list rather than an exception; a null condition is an argument
    ''' error. Results keep area order, then row-major order within each area.
    ''' </summary>
    Public Shared Function GetCellsMatchingCondition(pRange As NetOffice.ExcelApi.Range, condition As Func(Of NetOffice.ExcelApi.Range, Boolean)) As List(Of NetOffice.ExcelApi.Range)
        If pRange Is Nothing Then Return New List(Of NetOffice.ExcelApi.Range)
        If condition Is Nothing Then Throw New ArgumentNullException("condition")
        Dim cells As New List(Of NetOffice.ExcelApi.Range)
        ' Areas splits a multi-area selection. Example: "A1:B2,D5" gives a 2×2 area yielding up to
        ' four cells, then a one-cell area.
        For Each a In pRange.Areas
            cells.AddRange(getCellsOfAreaMatchingCondition(a, condition))
        Next
        Return cells
    End Function

    Private Shared Function getCellsOfAreaMatchingCondition(pArea As NetOffice.ExcelApi.Range, condition As Func(Of NetOffice.ExcelApi.Range, Boolean)) As IEnumerable(Of NetOffice.ExcelApi.Range)
        ' Only a single rectangular area is accepted, so Rows and Columns below describe one
        ' block.
        If pArea.Areas.Count <> 1 Then Throw New ArgumentException("pArea")

        Dim lst As New List(Of NetOffice.ExcelApi.Range)
        ' Cells(i, j) is relative to the area's top-left corner. For an area starting at C3, (1,
        ' 1) is C3 and (2, 2) is D4.
        For i = 1 To pArea.Rows.Count
            For j = 1 To pArea.Columns.Count
                Try
                    ' The cell is indexed twice, once for the test and once for the add. A cell
                    ' whose test throws is left out and the scan carries on.
                    If condition.Invoke(pArea.Cells(i, j)) Then
                        lst.Add(pArea.Cells(i, j))
                    End If
                Catch ex As Exception 'Could be caused if disposedOf when mid way through so ignore
                End Try
            Next
        Next

        Return lst
    End Function

    ''' <summary>
    ''' 20 retries, no prompt, no throw: up to 21 attempts, about 15.75 seconds of sleeping, before
    ''' returning False.
    ''' </summary>
    Public Shared Function TrySave(sourceWB As NetOffice.ExcelApi.Workbook) As Boolean
        Return tryExcelAction(Sub() sourceWB.Save(), 20, False, False)
    End Function

    ''' <summary>
    ''' Same retry budget as TrySave; sourceWbFullName is passed straight to SaveAs.
    ''' </summary>
    Public Shared Function TrySaveAs(sourceWbCopy As NetOffice.ExcelApi.Workbook, sourceWbFullName As String) As Boolean
        Return tryExcelAction(Sub() sourceWbCopy.SaveAs(sourceWbFullName), 20, False, False)
    End Function

    ''' <summary>
    ''' Excel's SpecialCells raises an error when no cell matches, so Nothing here covers both "no
    ''' formulas" and a failed call.
    ''' </summary>
    Public Shared Function GetFormulaCellsOnSheet(worksheet As NetOffice.ExcelApi.Worksheet) As NetOffice.ExcelApi.Range
        Try
            Return worksheet.Cells.SpecialCells(XlCellType.xlCellTypeFormulas)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Sub tryDeleteSelectedSheets(wb As NetOffice.ExcelApi.Workbook, sheetsToDelete As List(Of NetOffice.ExcelApi.Worksheet))
        'Deletes the sheets listed, but fails gracefuly if some sheets cannot be deleted

        If wb Is Nothing Then Throw New ArgumentNullException("wb")
        If sheetsToDelete Is Nothing Then Throw New ArgumentNullException("sheetsToDelete")

        ' Read directly, without the retry wrapper; the saved values below are taken from this
        ' application.
        Dim xlapp = wb.Application

        ' Both originals are nullable, so an unreadable setting is later restored as True.
        Dim origDisplayAlerts = ExcelTrier.tryGetDisplayAlerts(xlapp)
        Dim origUpdating As Boolean? = tryGetUpdating(xlapp, False)

        Try

            trySetDisplayAlerts(xlapp, False, False)
            ' TrySetUpdating can throw; the Finally below still restores both settings.
            TrySetUpdating(xlapp, False)

            ' With no first window nothing is selected or deleted. The early Return still passes
            ' through Finally.
            Dim w = TryCast(tryExcelFunction(Function() wb.Windows.First, False, False), NetOffice.ExcelApi.Window)
            If w Is Nothing Then
                Telemetry.SubmitIssue("Couldn't access the first workbook window")
                Return
            Else
                Dim replaceSelection = True
                ' replaceSelection turns False only after a Select succeeds. Example: for A, B, C,
                ' if A fails then B replaces the selection and C extends it.
                For Each s In sheetsToDelete
                    ' The first sheet selected replaces the current selection, which holds the active
                    ' sheet; Select(False) then extends it, so only the listed sheets end up grouped
                    ' for a single Delete.
                    If tryExcelAction(Sub() s.Select(replaceSelection), False, False) Then replaceSelection = False
                Next
            End If


            ' The result of the earlier DisplayAlerts call is ignored, so this second attempt
            ' comes right before the delete.
            trySetDisplayAlerts(wb.Application, False, False)
            ' A failed delete is neither reported to the caller nor thrown; selected sheets may be
            ' left grouped.
            tryExcelAction(Sub() w.SelectedSheets.Delete(), False, False)

        Finally
            ' xlapp was read before the Try, so this check only skips the restore when the
            ' workbook gave no application.
            If Not xlapp Is Nothing Then
                trySetDisplayAlerts(xlapp, origDisplayAlerts.GetValueOrDefault(True), False)
                TrySetUpdating(xlapp, origUpdating.GetValueOrDefault(True))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' One round of retries, no prompt, no throw; False means Interactive could not be set.
    ''' </summary>
    Public Shared Function TrySetInteractive(excelApp As NetOffice.ExcelApi.Application, interactiveOn As Boolean) As Boolean
        Return tryExcelAction(Sub() excelApp.Interactive = interactiveOn, False, False)
    End Function

    ''' <summary>
    ''' Same single-round, non-throwing wrapper as TrySetInteractive, applied to the calculation
    ''' mode.
    ''' </summary>
    Public Shared Function trySetCalculation(excelApp As NetOffice.ExcelApi.Application, calcState As NetOffice.ExcelApi.Enums.XlCalculation) As Boolean
        Return tryExcelAction(Sub() excelApp.Calculation = calcState, False, False)
    End Function

    ''' <summary>
    ''' Single-round read of the calculation mode; Nothing when it cannot be read and throwIfCant is
    ''' False.
    ''' </summary>
    Public Shared Function tryGetCalculation(app As NetOffice.ExcelApi.Application, throwIfCant As Boolean) As NetOffice.ExcelApi.Enums.XlCalculation?
        Dim tries As Integer = 0
        Dim lastEx As COMException = Nothing
        Dim retVal As NetOffice.ExcelApi.Enums.XlCalculation
        Do
            Try
                retVal = app.Calculation
            Catch ex As ObjectDisposedException
                Telemetry.SubmitException(ex)
                Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                Return Nothing

            Catch ex As COMException
                lastEx = ex
                tries += 1
                Threading.Thread.Sleep(sleepTime)
                Continue Do
            End Try
            Return retVal
        Loop While tries <= maxTries

        If lastEx IsNot Nothing Then
            alertToException(lastEx)
        End If


        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Selects formula cells whose result is an error value. Any failure, including the
    ''' OfficeException thrown after the retries, becomes Nothing.
    ''' </summary>
    Public Shared Function tryGetErrorCells(tSheet As NetOffice.ExcelApi.Worksheet) As NetOffice.ExcelApi.Range
        Try
            Return tryExcelFunction(Function() tSheet.Cells.SpecialCells(XlCellType.xlCellTypeFormulas, XlSpecialCellsValue.xlErrors), False)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only a Workbook parent is searched; any other parent, or any exception while looking up the
    ''' name, gives Nothing.
    ''' </summary>
    Public Shared Function tryGetName(parent As Object, namedRangeEquiv As String) As NetOffice.ExcelApi.Name
        Try
            Dim wb = TryCast(parent, NetOffice.ExcelApi.Workbook)
            If wb Is Nothing Then
                Return Nothing
            Else
                Return tryExcelFunction(Function() wb.Names(namedRangeEquiv), False)
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Status text is set with one round of retries and no prompt; throwIfCant decides whether a
    ''' lasting failure throws.
    ''' </summary>
    Public Shared Sub TrySetStatusBar(excelApp As NetOffice.ExcelApi.Application, v As String, throwIfCant As Boolean)
        tryExcelAction(Sub() excelApp.StatusBar = v, False, throwIfCant)
    End Sub

    Public Shared Sub TryResetStatusBar(excelApp As NetOffice.ExcelApi.Application, throwIfCant As Boolean)
        ' Assigning False rather than text hands the status bar back to Excel's own messages.
        tryExcelAction(Sub() excelApp.StatusBar = False, False, throwIfCant)
    End Sub

    ''' <summary>
    ''' Sheets includes chart sheets as well as worksheets, unlike the Worksheets collection
    ''' returned by tryGetworksheets.
    ''' </summary>
    Public Shared Function tryGetSheets(dbBook As NetOffice.ExcelApi.Workbook, throwIfCant As Boolean, Optional askUser As Boolean = False) As NetOffice.ExcelApi.Sheets
        Dim tries As Integer
        Dim lastEx As COMException
        Dim retVal As NetOffice.ExcelApi.Sheets

        Do
            tries = 0

            Do
                Try
                    retVal = dbBook.Sheets
                Catch ex As ObjectDisposedException
                    Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                    Return Nothing

                Catch ex As COMException
                    lastEx = ex
                    tries += 1
                    Threading.Thread.Sleep(sleepTime)
                    Continue Do
                End Try
                Return retVal
            Loop While tries <= maxTries

            If lastEx IsNot Nothing Then
                alertToException(lastEx)
            End If

        Loop While userWantsToKeepWaiting(askUser)

        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A single round with no prompt; a null application is rejected up front.
    ''' </summary>
    Public Shared Function tryGetWorkbooks(excelApp As NetOffice.ExcelApi.Application, throwIfCant As Boolean) As NetOffice.ExcelApi.Workbooks
        If excelApp Is Nothing Then Throw New ArgumentNullException("excelApp")
        Dim tries As Integer = 0
        Dim lastEx As COMException
        Dim retVal As NetOffice.ExcelApi.Workbooks

        Do
            Try
                retVal = excelApp.Workbooks
            Catch ex As ObjectDisposedException
                Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " & ex.StackTrace)
                Return Nothing

            Catch ex As COMException
                lastEx = ex
                tries += 1
                Threading.Thread.Sleep(sleepTime)
                Continue Do
            End Try
            Return retVal
        Loop While tries <= maxTries

        If lastEx IsNot Nothing Then
            alertToException(lastEx)
        End If

        If throwIfCant Then
            Throw New OfficeException(lastEx, "Excel is not responding")
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Win32 import used by IsDisabled; it returns nonzero when the window accepts input, and the
    ''' handle is passed as a 32-bit Integer.
    ''' </summary>
    Friend Declare Function IsWindowEnabled Lib "user32" (ByVal hwnd As Integer) As Integer
End Class
