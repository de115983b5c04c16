Imports System.Runtime.Serialization
Imports SpreadsheetGear

''' <summary>
''' A dictionary of model variables keyed by name, report-line flag, axis and elements, with lookups
''' that fall back to upper-cased names, to the other time axis, or to standard names. It implements
''' IEnumerable of both key/value pairs and variables, so LINQ calls on it need an explicit element
''' type, as Any, First and PeriodNumberVariable show.
''' </summary>
<Serializable()> _
Public Class SourceModelVariables
    Inherits System.Collections.Generic.Dictionary(Of VariableNameAndType, ISourceModelVariable)
    Implements System.Collections.Generic.IEnumerable(Of ISourceModelVariable)

    ''' <summary>
    ''' Gives each variable a fresh empty list, so no two variables share one list object.
    ''' </summary>
    Public Sub ClearLocalClones()
        For Each vrble As ISourceModelVariable In Me.Values
            vrble.SetUsedFunctionsLocal(New List(Of ISourceModelVariable), False, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Each variable is updated in turn. A NullReferenceException from one variable is reported
    ''' through Telemetry and the loop goes on, but any other exception stops the pass.
    ''' </summary>
    Public Sub UpdateLocations(newBook As IWorkbook)
        If newBook Is Nothing Then Throw New ArgumentNullException("newBook")
        For Each variable As ISourceModelVariable In Me.Values
            Try
                variable.UpdateLocations(newBook)
            Catch ex As NullReferenceException
                Telemetry.SubmitException(ex, Nothing)
                Telemetry.SubmitIssue("Could not update locations for " & variable.Name, Nothing)
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Axes are tried in the order Enum.GetValues returns them, which is by underlying value, and
    ''' the first axis that has a period-number variable wins. Returns Nothing when no axis has one.
    ''' </summary>
    Public Function PeriodNumberVariable() As ISourceModelVariable
        For Each axis As TimeAxis In [Enum].GetValues(GetType(TimeAxis))
            Dim res As ISourceModelVariable = PeriodNumberVariable(axis)
            If res IsNot Nothing Then Return res
        Next
        Return Nothing
    End Function
    Public Function PeriodNumberVariable(pAxis As TimeAxis) As ISourceModelVariable
        ' FirstOrDefault on a KeyValuePair structure gives a pair whose Value is Nothing, so a
        ' miss returns Nothing rather than throwing.
        Return (From x In CType(Me, IEnumerable(Of KeyValuePair(Of VariableNameAndType, ISourceModelVariable))) Where x.Value.StandardName = StandardNameEnum.PeriodNumber AndAlso x.Value.MainAxis = pAxis).FirstOrDefault().Value
    End Function

    ''' <summary>
    ''' Only standard names with a match on the given axis get an entry, so the dictionary can be
    ''' smaller than the enum.
    ''' </summary>
    Public Function StandardTimeVariables(pAxis As TimeAxis) As Dictionary(Of StandardNameEnum, ISourceModelVariable)
        Dim x1 As New Dictionary(Of StandardNameEnum, ISourceModelVariable)
        For Each nameEnum As StandardNameEnum In [Enum].GetValues(GetType(StandardNameEnum))
            If nameEnum <> StandardNameEnum.None Then
                Dim timeMainSheet As ISourceModelVariable = Item(nameEnum, pAxis)
                If timeMainSheet IsNot Nothing Then x1.Add(nameEnum, timeMainSheet)
            End If
        Next

        Return x1
    End Function

    ''' <summary>
    ''' StandardTimeVariableNames adds every member except None, so this returns "" only for None or
    ''' for a value outside the enum's defined members.
    ''' </summary>
    Public Function StandardTimeVariableName(pNameEnum As StandardNameEnum) As String
        Dim d As Dictionary(Of StandardNameEnum, String) = StandardTimeVariableNames()

        If d.ContainsKey(pNameEnum) Then
            Return d(pNameEnum)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Each name comes from the Primary-axis variable if there is one, otherwise from the
    ''' Secondary-axis variable, otherwise from the default node name. This way a name is produced
    ''' even when the model has no such variable.
    ''' </summary>
    Public Function StandardTimeVariableNames() As Dictionary(Of StandardNameEnum, String)
        Dim x1 As New Dictionary(Of StandardNameEnum, String)

        For Each nameEnum As StandardNameEnum In [Enum].GetValues(GetType(StandardNameEnum))
            If nameEnum <> StandardNameEnum.None Then
                Dim timeMainSheet As ISourceModelVariable = Item(nameEnum, TimeAxis.Primary)
                If timeMainSheet Is Nothing Then timeMainSheet = Item(nameEnum, TimeAxis.Secondary)
                If timeMainSheet Is Nothing Then
                    x1.Add(nameEnum, StandardNodeNames.StandardNameForNode(nameEnum))
                Else
                    x1.Add(nameEnum, timeMainSheet.Name)
                End If
            End If
        Next

        Return x1
    End Function

    Public Function Any() As Boolean
        Return Enumerable.Any(Of KeyValuePair(Of VariableNameAndType, ISourceModelVariable))(Me)
    End Function
    ''' <summary>
    ''' On a miss, a key built with the upper-cased name is tried against the stored keys. Calls
    ''' made through the base Dictionary type skip this fallback.
    ''' </summary>
    Public Overloads Function ContainsKey(key As VariableNameAndType) As Boolean
        If MyBase.ContainsKey(key) Then Return True
        Return possKeys(key).Any
    End Function

    Private Function possKeys(key As VariableNameAndType) As IEnumerable(Of VariableNameAndType)
        ' Elements are passed on, so only the name text differs from the given key.
        Dim key1 As VariableNameAndType = New VariableNameAndType(key.VariableName.ToUpper, key.IsReportLine, key.Axis, key.Elements)
        Return Keys.Where(Function(x) x.Equals(key1))
    End Function
    ''' <summary>
    ''' On any exception from the exact lookup, the first upper-cased match is used instead. If
    ''' there is none, First throws InvalidOperationException.
    ''' </summary>
    Private Function getItemCaseInsensitive(key As VariableNameAndType) As ISourceModelVariable
        Try
            Return MyBase.Item(key)
        Catch ex As Exception
            Return MyBase.Item(possKeys(key).First)
        End Try
    End Function
    ''' <summary>
    ''' A variable flagged with the standard name is preferred. Failing that, one whose Name equals
    ''' the default node name is used, which covers variables that were never flagged.
    ''' </summary>
    Public Shadows Function Item(key As StandardNameEnum, pAxis As TimeAxis) As ISourceModelVariable
        Dim res As ISourceModelVariable = (From x In Me.Values Where x.StandardName = key AndAlso x.MainAxis = pAxis).FirstOrDefault
        If res Is Nothing Then res = (From x In Me.Values Where x.Name = StandardNodeNames.StandardNameForNode(key) AndAlso x.MainAxis = pAxis).FirstOrDefault
        Return res
    End Function
    ''' <summary>
    ''' Lookup order: first the exact or upper-cased key, then the same name on the other axis,
    ''' which is accepted only if that variable is constant or not calculated separately per axis.
    ''' Any other miss throws KeyNotFoundException. The fallback keys are built without elements.
    ''' </summary>
    Public Shadows Function Item(key As VariableNameAndType) As ISourceModelVariable
        If ContainsKey(key) Then Return getItemCaseInsensitive(key)
        If key.Axis <> TimeAxis.Main Then
            Dim principalKey As New VariableNameAndType(key.VariableName, key.IsReportLine, TimeAxis.Primary)
            If ContainsKey(principalKey) Then
                Dim principal As ISourceModelVariable = MyBase.Item(principalKey)
                If principal.IsConstant OrElse principal.SeparateCalcsForEachAxis = False Then
                    Return principal
                Else
                    Throw New Generic.KeyNotFoundException("Could Not find " & key.VariableName)
                End If
            Else
                ' Example: "Rev!!BEG" on the Secondary axis becomes "Rev", which is looked up
                ' recursively on the same axis and may itself fall back to Primary. The result is
                ' used only if it is a placeholder; a miss inside the recursion throws from there.
                If key.VariableName.EndsWith("!!BEG") Then
                    Dim principalName = key.VariableName.Substring(0, key.VariableName.Length - "!!BEG".Length)
                    Dim principal As ISourceModelVariable = Item(New VariableNameAndType(principalName, key.IsReportLine, key.Axis))
                    If principal.IsPlaceholder Then Return principal
                End If
                Throw New Generic.KeyNotFoundException("Could Not find " & key.VariableName)
            End If
        Else
            Dim secondaryKey As New VariableNameAndType(key.VariableName, key.IsReportLine, TimeAxis.Secondary)
            If ContainsKey(secondaryKey) Then
                Dim secondary As ISourceModelVariable = MyBase.Item(secondaryKey)
                If secondary.IsConstant OrElse secondary.SeparateCalcsForEachAxis = False Then
                    Return secondary
                Else
                    Throw New Generic.KeyNotFoundException("Could Not find " & key.VariableName)
                End If

            Else
                Throw New Generic.KeyNotFoundException("Could Not find " & key.VariableName)
            End If

        End If
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Dictionary implements ISerializable, so this constructor is needed for instances of this
    ''' subclass to deserialize.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub


    ''' <summary>
    ''' The entry is added before any flag is changed, so a duplicate key throws ArgumentException
    ''' and leaves every variable untouched.
    ''' </summary>
    Public Sub AddReportLine(varToAdd As ISourceModelVariable)
        MyBase.Add(New VariableNameAndType(varToAdd, True), varToAdd)
        Dim nameUpper As String = varToAdd.Name.ToUpper()
        varToAdd.IsReportLine = True
        ' Non-report-line entries with the same name, ignoring case, take this report line's
        ' IsSumOfAbove value.
        For Each otherReportLineKVP As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In Me
            If otherReportLineKVP.Key.VariableName.ToUpper() = nameUpper AndAlso otherReportLineKVP.Key.IsReportLine = False Then
                otherReportLineKVP.Value.IsSumOfAbove = varToAdd.IsSumOfAbove
            End If
        Next
    End Sub
    ''' <summary>
    ''' Example with trimPOSBeg set: "CashPOS!!AXIS" becomes "CASHPOS", then "CASH". Trimming
    ''' happens after the suffixes are removed, and stored names are upper-cased but not trimmed.
    ''' </summary>
    Private Function FindCaseInsensitive(pKey As String, axis As TimeAxis, Optional trimPOSBeg As Boolean = False) As ISourceModelVariable
        Dim key As String = pKey.ToUpper()
        If key.EndsWith("!!AXIS") Then key = Left(key, Len(key) - Len("!!AXIS"))
        If trimPOSBeg Then
            If key.EndsWith("POS") Then key = Left(key, Len(key) - Len("POS"))
            If key.EndsWith("BEG") Then key = Left(key, Len(key) - Len("BEG"))
        End If
        key = key.Trim

        For Each key1 As VariableNameAndType In Me.Keys

            If key1.VariableName.ToUpper = key Then
                ' The Main axis matches a key on any axis, and the first one enumerated is
                ' returned.
                If axis = TimeAxis.Main Then Return MyBase.Item(key1)
                If axis = key1.Axis Then Return MyBase.Item(key1)
            End If
        Next
        Return Nothing
    End Function

    Public Function First() As KeyValuePair(Of VariableNameAndType, ISourceModelVariable)
        Return Enumerable.First(Of KeyValuePair(Of VariableNameAndType, ISourceModelVariable))(Me)
    End Function


    Public Function ContainsVariableOfName(keyString As String) As Boolean
        Return FindCaseInsensitive(keyString, TimeAxis.Main) IsNot Nothing
    End Function

    Public Overloads Function ItemByName(varName As String, Optional trimPOSBEG As Boolean = False) As ISourceModelVariable
        Return FindCaseInsensitive(varName, TimeAxis.Main, trimPOSBEG)
    End Function
    Public Overloads Function ItemByName(varName As String, axis As TimeAxis) As ISourceModelVariable
        Return FindCaseInsensitive(varName, axis)
    End Function


    ''' <summary>
    ''' Names match ignoring case. If either side has no elements, the first name match wins.
    ''' Otherwise exactMatch needs equal element sets, and the default needs the given elements to
    ''' contain all of the key's.
    ''' </summary>
    Public Function KeyAndVarByNameAndElements(varName As String, elements As MMElements, Optional exactMatch As Boolean = False) As KeyValuePair(Of VariableNameAndType, ISourceModelVariable)
        Dim varNameUpper = varName.ToUpper()
        For Each kvp As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In Me
            If kvp.Key.VariableName.ToUpper = varNameUpper Then
                If elements Is Nothing OrElse elements.Any = False OrElse kvp.Key.Elements Is Nothing OrElse kvp.Key.Elements.Any = False Then
                    Return kvp
                ElseIf exactMatch Then
                    If elements.Equals(kvp.Key.Elements) Then
                        Return kvp
                    End If
                Else
                    If elements.ContainsAll(kvp.Key.Elements) Then
                        Return kvp
                    End If
                End If
            End If
        Next
        ' A miss returns a pair built from Nothing rather than throwing.
        Return New KeyValuePair(Of VariableNameAndType, ISourceModelVariable)(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Code that enumerates through IEnumerable(Of ISourceModelVariable) gets the values. A plain
    ''' For Each on this class still gets Dictionary's key/value pairs, as AddReportLine relies on.
    ''' </summary>
    Private Function GetVariableEnumerator() As IEnumerator(Of ISourceModelVariable) Implements IEnumerable(Of ISourceModelVariable).GetEnumerator
        Return Me.Values.GetEnumerator
    End Function

    Public Function OptimisationVariables() As List(Of ISourceModelVariable)
        Return (From x In Me.Values Where x.IsOptimisationVariable).ToList
    End Function

    ''' <summary>
    ''' Example: with base "Rev" and suffix "_C", it tries "Rev_C", then "Rev_C_1", "Rev_C_2" and so
    ''' on. Names are checked ignoring case and across all axes, because the check uses the Main
    ''' axis.
    ''' </summary>
    Public Function FindUnusedName(baseName As String, suffix As String) As String
        Dim newName = baseName & suffix
        If ContainsVariableOfName(newName) = False Then Return newName
        Dim counter = 0
        Do
            counter += 1
            newName = baseName & suffix & "_" & counter.ToString
        Loop Until ContainsVariableOfName(newName) = False
        Return newName
    End Function
End Class
