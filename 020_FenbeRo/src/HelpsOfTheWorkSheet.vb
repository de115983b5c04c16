' Builds SpreadsheetGear workbook sets that carry two custom worksheet functions and a command
' manager that changes copy and paste behaviour. WorkBookSetFactory creates the set, registers the
' singleton instance of each function, then, while holding the set's lock, constructs
' CommandManagerInterceptCopy for it. That manager records each range being copied and, before a
' paste or paste special, checks the clipboard's column count; when the check fails it returns
' DummyCommand so the paste changes nothing. Both custom functions evaluate to zero.
Imports SpreadsheetGear.CustomFunctions
Imports SpreadsheetGear
Imports SpreadsheetGear.Commands
Imports SG = SpreadsheetGear

''' <summary>
''' Registered under the name "*" as an invariant numeric function; every evaluation yields 0
''' whatever the arguments.
''' </summary>
Public Class ZALRANEXGetPivotFunction
    Inherits SG.CustomFunctions.Function

    Private Sub New()
        MyBase.New("*", Volatility.Invariant, SG.CustomFunctions.ValueType.Number)
    End Sub
    ''' <summary>
    ''' Created on first access and then reused, so every set built by the factory registers this
    ''' same instance.
    ''' </summary>
    Private Shared _getPivotFunction As ZALRANEXGetPivotFunction
    Public Shared ReadOnly Property GetPivotSingleton() As ZALRANEXGetPivotFunction
        Get
            If _getPivotFunction Is Nothing Then
                _getPivotFunction = New ZALRANEXGetPivotFunction()
            End If

            Return _getPivotFunction
        End Get
    End Property
    Public Overrides Sub Evaluate(ByVal arguments As IArguments, ByVal result As IValue)
        result.Number = 0
    End Sub

End Class

'Excel link used only when linking to fresh excel file and creating MMS.  both send and used to create excel files will show zeroes instead of the excel formulae.
Public Class PreviewExcelLinkFunction
    Inherits SG.CustomFunctions.Function

    Private Sub New()
        MyBase.New("EXCELLINK", Volatility.Volatile, SG.CustomFunctions.ValueType.Variant)
    End Sub
    Private Shared _getXLLinkFunction As PreviewExcelLinkFunction
    Public Shared ReadOnly Property GetExcelLinkSingleton() As PreviewExcelLinkFunction
        Get
            If _getXLLinkFunction Is Nothing Then
                _getXLLinkFunction = New PreviewExcelLinkFunction()
            End If

            Return _getXLLinkFunction
        End Get
    End Property
    ''' <summary>
    ''' Reads the first argument but yields 0 regardless of its value; if reading it throws, the
    ''' cell gets a #DIV/0! error instead.
    ''' </summary>
    Public Overrides Sub Evaluate(ByVal arguments As IArguments, ByVal result As IValue)
        Try
            Dim c = arguments(0)

            result.Number = 0

        Catch ex As Exception
            result.[Error] = SG.ValueError.Div0
        End Try
    End Sub
End Class

Public NotInheritable Class WorkbookSetWithCustomFunctions
    ''' <summary>
    ''' The culture chosen here is the one the new set is created with: invariant when
    ''' useInvariantCulture is True, otherwise the current culture.
    ''' </summary>
    Public Shared Function WorkBookSetFactory(Optional useInvariantCulture As Boolean = False) As IWorkbookSet
        Dim workbookSet As IWorkbookSet
        If useInvariantCulture Then
            workbookSet = Factory.GetWorkbookSet(System.Globalization.CultureInfo.InvariantCulture)
        Else
            workbookSet = Factory.GetWorkbookSet(System.Globalization.CultureInfo.CurrentCulture)
        End If
        workbookSet.Add(ZALRANEXGetPivotFunction.GetPivotSingleton)
        workbookSet.Add(PreviewExcelLinkFunction.GetExcelLinkSingleton)

        ' The lock is released in Finally even when building the manager fails; such a failure is
        ' sent to telemetry and the set is still returned.
        workbookSet.GetLock()
        Try
            Dim a As New CommandManagerInterceptCopy(workbookSet)
        Catch e As Exception
            Telemetry.SubmitException(e, Nothing)
        Finally
            workbookSet.ReleaseLock()
        End Try

        Return workbookSet
    End Function

End Class




''' <summary>
''' Does nothing, reports success and cannot be undone; returned in place of a real paste command to
''' cancel the paste.
''' </summary>
Public Class DummyCommand
    Inherits Commands.Command

    Public Sub New(rng As IRange)
        MyBase.New(rng.Worksheet.Workbook)
        ' Do nothing
    End Sub

    Public Overrides ReadOnly Property DisplayText() As String
        Get
            Return ""
        End Get
    End Property

    Protected Overrides Function Execute() As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property UndoSupport() As Commands.CommandUndoSupport
        Get
            Return CommandUndoSupport.NoUndo
        End Get
    End Property
End Class


Public Class CommandManagerInterceptCopy
    Inherits Commands.CommandManager

    Private _lastRangeCopied As SG.IRange
    Public Sub New(workbookSet As IWorkbookSet)
        MyBase.New(workbookSet)
    End Sub
    Public ReadOnly Property LastRangeCopied() As SG.IRange
        Get
            Return _lastRangeCopied
        End Get
    End Property
    ''' <summary>
    ''' Stores the copied range under the set's lock before building the normal copy command, so
    ''' LastRangeCopied gives the copy source rather than the paste target.
    ''' </summary>
    Public Overrides Function CreateCommandCopy(range As IRange) As Commands.Command
        range.WorkbookSet.GetLock()
        Try
            'intercept copy from ZALRANEX to capture range selected by user
            _lastRangeCopied = range
            'need to grab Range because Pasting into VBA writes two rows into R3:34 because of usedRange of Application.Selection so look to the last copied Range not the paste target

            Return MyBase.CreateCommandCopy(range)

        Finally
            range.WorkbookSet.ReleaseLock()
        End Try
    End Function
    Public Overrides Function CreateCommandPaste(range As IRange) As Commands.Command
        ' When ClipboardLinker reports too many columns on the clipboard, the user is told and a
        ' DummyCommand is returned instead of the normal paste.
        If ClipboardLinker.ClipboardLinker.ClipBoardContainsMoreThan255ExcelColumns(GlobalConstants.RowCapLetter, GlobalConstants.ColCapLetter) Then
            MsgBox("Because of an Excel limitation, it is not possible to copy more than 256 columns from Excel into Calmeto at one time.")
            Return New DummyCommand(range)
        End If
        Return MyBase.CreateCommandPaste(range)
    End Function
    Public Overrides Function CreateCommandPasteSpecial(range As IRange, pasteType As PasteType, pasteOperation As PasteOperation, skipBlanks As Boolean, transpose As Boolean) As Commands.Command


        ' The same column check as a plain paste, made before any paste type, operation,
        ' skip-blanks or transpose option is applied.
        If ClipboardLinker.ClipboardLinker.ClipBoardContainsMoreThan255ExcelColumns(GlobalConstants.RowCapLetter, GlobalConstants.ColCapLetter) Then
            MsgBox("Because of an Excel limitation, it is not possible to copy more than 256 columns from Excel into Calmeto at one time.")
            Return New DummyCommand(range)
        End If
        Dim res = MyBase.CreateCommandPasteSpecial(range, pasteType, pasteOperation, skipBlanks, transpose)

        Return res
    End Function
End Class
