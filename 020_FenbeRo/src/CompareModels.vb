''' <summary>
''' Compares two parsed models, the original and the modified, and sorts their variables into sets
''' keyed by VariableNameAndType: added, deleted, changed equation, changed dimensions, changed
''' units, changed time base, moved to another group, and unmodified. Compare checks its arguments,
''' then privCompare stores both parsers and their Functions dictionaries and runs the detection
''' passes in a fixed order. FindUnModifiedVariables must run last, because it keeps only keys that
''' no earlier pass has claimed. The passes run independently, so one variable can appear in several
''' change sets. _comparisonDone is set at the end and gates FoundChanges and GetReportProperties.
''' </summary>
Public NotInheritable Class CompareModels
    ''' <summary>
    ''' Each model's Functions dictionary. Every change pass walks the modified tree and looks up
    ''' the same key in the original one.
    ''' </summary>
    Dim _originalCalcTree As SourceModelVariables
    Dim _modifiedCalcTree As SourceModelVariables
    Dim _originalParser As IModelParser
    Dim _modifiedParser As IModelParser
    ''' <summary>
    ''' Result sets created once per instance. Nothing in this class clears them, so a second
    ''' Compare on the same instance adds into the same collections.
    ''' </summary>
    ReadOnly _addedVariables As New SourceModelVariables
    ReadOnly _deletedVariables As New SourceModelVariables
    ReadOnly _equationModifiedVariables As New SourceModelVariables
    ReadOnly _dimensionModifiedVariables As New SourceModelVariables
    ReadOnly _unitsModifiedVariables As New SourceModelVariables
    ReadOnly _timeBaseModifiedVariables As New SourceModelVariables
    ''' <summary>
    ''' Unlike the other sets, each entry here keeps both versions of the variable and both groups,
    ''' so callers can show where it moved from and to.
    ''' </summary>
    ReadOnly _groupModifiedVariables As New Dictionary(Of VariableNameAndType, VarInNewGroup)
    ReadOnly _unmodifiedVariables As New SourceModelVariables
    ReadOnly _resultsChangedToCalcs As New SourceModelVariables

    ReadOnly _addedDimensions As New MMDimensions
    ReadOnly _deletedDimensions As New MMDimensions
    ReadOnly _modifiedDimensions As New MMDimensions
    ReadOnly _unmodifiedDimensions As New MMDimensions

    ''' <summary>
    ''' Becomes True only after every pass in privCompare has finished.
    ''' </summary>
    Dim _comparisonDone As Boolean

    ''' <summary>
    ''' Replaced by the original parser's TimePeriods during the comparison. The modified model's
    ''' periods are never read.
    ''' </summary>
    Dim _originalTimePeriod As New Dictionary(Of TimeAxis, TimePeriod)

    Public ReadOnly Property TimePeriod As Dictionary(Of TimeAxis, TimePeriod)
        Get
            Return _originalTimePeriod
        End Get
    End Property

    ''' <summary>
    ''' Reads the stored parser, which stays Nothing until Compare has run, so reading this earlier
    ''' throws a NullReferenceException.
    ''' </summary>
    Public ReadOnly Property OriginalGroups As MMGroups
        Get
            Return _originalParser.Groups
        End Get
    End Property
    Public ReadOnly Property ModifiedGroups As MMGroups
        Get
            Return _modifiedParser.Groups
        End Get
    End Property

    Public Sub Compare(OriginalParser As IModelParser, NewParser As IModelParser)
        If OriginalParser Is Nothing Then Throw New ArgumentNullException(NameOf(OriginalParser))
        If NewParser Is Nothing Then Throw New ArgumentNullException(NameOf(NewParser))
        privCompare(OriginalParser, NewParser)
    End Sub

    ''' <summary>
    ''' The parsers are stored first because the group properties and every pass read these fields
    ''' rather than the arguments.
    ''' </summary>
    Private Sub privCompare(OriginalParser As IModelParser, NewParser As IModelParser)

        _originalParser = OriginalParser
        _modifiedParser = NewParser
        _originalCalcTree = OriginalParser.Functions
        _modifiedCalcTree = NewParser.Functions

        _originalTimePeriod = OriginalParser.TimePeriods()

        ' Added and deleted keys are found first. The later passes skip keys missing from either
        ' model because they only act when both trees contain the key.
        FindNewVariables()

        FindDeletedVariables()

        findChangesToEquations()

        findChangesToDimensionsInAnyVariable()

        findChangesToUnits()

        findChangesToTimeBases()

        findVariablesMovedBetweenGroups()

        ' Must stay after every pass that fills a set it checks.
        FindUnModifiedVariables()

        _comparisonDone = True
    End Sub

    ''' <summary>
    ''' A key of the modified tree counts as unmodified only if it is in none of the added,
    ''' equation, dimension, units, time-base or group sets. For example, a variable whose units
    ''' alone changed is excluded. Deleted keys are never checked because they cannot occur in the
    ''' modified tree.
    ''' </summary>
    Private Sub FindUnModifiedVariables()
        Dim found As Boolean
        For Each kv As VariableNameAndType In _modifiedCalcTree.Keys
            found = False
            If _addedVariables.ContainsKey(kv) Then found = True
            If _equationModifiedVariables.ContainsKey(kv) Then found = True
            If _dimensionModifiedVariables.ContainsKey(kv) Then found = True
            If _unitsModifiedVariables.ContainsKey(kv) Then found = True
            If _timeBaseModifiedVariables.ContainsKey(kv) Then found = True
            If _groupModifiedVariables.ContainsKey(kv) Then found = True
            If Not found Then
                _unmodifiedVariables.Add(kv, _modifiedCalcTree.Item(kv))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The stored value is the modified model's variable object.
    ''' </summary>
    Private Sub FindNewVariables()
        ' Collects variables in _modified but not in _original
        For Each kv As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In _modifiedCalcTree
            If Not _originalCalcTree.ContainsKey(kv.Key) Then
                _addedVariables.Add(kv.Key, kv.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The stored value is the original model's object, since the key has no counterpart in the
    ''' modified model.
    ''' </summary>
    Private Sub FindDeletedVariables()
        ' Collects variables in _original but not in _modified
        For Each kv As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In _originalCalcTree
            If Not _modifiedCalcTree.ContainsKey(kv.Key) Then
                _deletedVariables.Add(kv.Key, kv.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Report-line keys are skipped, so they never count as having a changed equation. Keys present
    ''' only in the modified model are left to FindNewVariables.
    ''' </summary>
    Private Sub findChangesToEquations()
        For Each kv As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In _modifiedCalcTree
            If kv.Key.IsReportLine Then Continue For
            If _originalCalcTree.ContainsKey(kv.Key) Then
                ' The modified variable is passed first. calcsAreTheSame gives the same result for
                ' either order.
                If Not calcsAreTheSame(kv.Value, _originalCalcTree.Item(kv.Key)) Then
                    _equationModifiedVariables.Add(kv.Key, kv.Value)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recomputed on every read by checking, with MMGroups.Contains, each modified group against
    ''' the original groups.
    ''' </summary>
    Friend ReadOnly Property AddedGroups As MMGroups
        Get
            Dim addedGroup As New MMGroups
            For Each grp As MMGroup In ModifiedGroups
                If Not OriginalGroups.Contains(grp) Then
                    addedGroup.Add(grp)
                End If
            Next
            Return addedGroup
        End Get
    End Property

    ''' <summary>
    ''' The mirror of AddedGroups: original groups that the modified model's groups do not contain.
    ''' </summary>
    Friend ReadOnly Property DeletedGroups As MMGroups
        Get
            Dim deletedGroup As New MMGroups
            For Each grp As MMGroup In OriginalGroups
                If Not ModifiedGroups.Contains(grp) Then
                    deletedGroup.Add(grp)
                End If
            Next
            Return deletedGroup
        End Get
    End Property

    ''' <summary>
    ''' Groups are compared by FullyQualifiedName, because the two parsers produce separate group
    ''' objects for what may be the same group.
    ''' </summary>
    Private Sub findVariablesMovedBetweenGroups()
        Dim oldGrp As MMGroup
        Dim newGrp As MMGroup
        Dim vn As New VarInNewGroup
        For Each kv As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In _modifiedCalcTree
            newGrp = kv.Value.Group
            If _originalCalcTree.ContainsKey(kv.Key) Then
                oldGrp = _originalCalcTree.Item(kv.Key).Group
                If Not newGrp.FullyQualifiedName = oldGrp.FullyQualifiedName Then
                    vn = New VarInNewGroup
                    vn.VariableNewModel = kv.Value
                    vn.VariableOldModel = _originalCalcTree.Item(kv.Key)
                    vn.NewGroup = newGrp
                    vn.OldGroup = oldGrp
                    _groupModifiedVariables.Add(kv.Key, vn)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Compares the UnitsSource of the two versions with &lt;&gt;. Any difference adds the modified
    ''' version.
    ''' </summary>
    Private Sub findChangesToUnits()
        Dim origVar As ISourceModelVariable
        For Each kv As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In _modifiedCalcTree
            If _originalCalcTree.ContainsKey(kv.Key) Then
                origVar = _originalCalcTree.Item(kv.Key)
                If kv.Value.UnitsSource <> origVar.UnitsSource Then
                    _unitsModifiedVariables.Add(kv.Key, kv.Value)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Delegates to subscriptsAreTheSame, which compares element combinations, not dimension names.
    ''' </summary>
    Private Sub findChangesToDimensionsInAnyVariable()
        For Each kv As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In _modifiedCalcTree
            If _originalCalcTree.ContainsKey(kv.Key) Then
                If Not subscriptsAreTheSame(kv.Value, _originalCalcTree.Item(kv.Key)) Then
                    _dimensionModifiedVariables.Add(kv.Key, kv.Value)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' A change here means the variable became, or stopped being, a constant, or its group's
    ''' TimeAxis differs.
    ''' </summary>
    Private Sub findChangesToTimeBases()
        For Each kv As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In _modifiedCalcTree
            If _originalCalcTree.ContainsKey(kv.Key) Then
                If Not timeDimensionIsTheSame(kv.Value, _originalCalcTree.Item(kv.Key)) Then
                    _timeBaseModifiedVariables.Add(kv.Key, kv.Value)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' If both variables are constants they match. If exactly one is a constant they differ.
    ''' Otherwise their groups' TimeAxis values decide, so two non-constants in different groups
    ''' with the same axis count as unchanged.
    ''' </summary>
    Private Function timeDimensionIsTheSame(ByVal originalVar As ISourceModelVariable,
                                            ByVal newVar As ISourceModelVariable) As Boolean
        If originalVar.IsConstant Then
            Return newVar.IsConstant
        ElseIf newVar.IsConstant Then
            Return False
        End If
        'Get original & new Group
        Dim originalG As MMGroup = originalVar.Group
        Dim newG As MMGroup = newVar.Group
        Return (originalG.TimeAxis = newG.TimeAxis)
    End Function

    ''' <summary>
    ''' Two-way check by element name: every name of each dimension must occur in the other. The
    ''' result ignores the order of elements.
    ''' </summary>
    Private Function dimensionElementsAreTheSame(firstDim As MMDimension, secondDim As MMDimension) As Boolean
        For Each element1 As MMElement In firstDim.Elements
            If Not secondDim.Elements.Contains(element1.Name) Then
                Return False
            End If
        Next
        For Each element2 As MMElement In secondDim.Elements
            If Not firstDim.Elements.Contains(element2.Name) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Inputs with different MainAxis values differ at once. Otherwise values are compared on the
    ''' first input's main axis.
    ''' </summary>
    Private Function inputsAreTheSame(ByVal firstInput As ISourceModelVariable,
                                      ByVal secondInput As ISourceModelVariable) As Boolean

        If Not firstInput.MainAxis = secondInput.MainAxis Then
            Return False
        End If
        Return inputsAreTheSame(firstInput, secondInput, firstInput.MainAxis)
    End Function
    ''' <summary>
    ''' Values are compared as strings for each element combination of the first input only. Any
    ''' exception while reading the second input's value means the inputs differ. Exceptions while
    ''' reading the first input are not caught and reach the caller.
    ''' </summary>
    Private Function inputsAreTheSame(ByVal firstInput As ISourceModelVariable,
                                      ByVal secondInput As ISourceModelVariable, ByVal axis As TimeAxis) As Boolean
        Dim f1 As String
        Dim f2 As String

        If firstInput.HasDimensions Then
            For Each el As MMElements In firstInput.ElementCombinations(Nothing)
                f1 = firstInput.ConstantValue(axis, el)  ' There is no method ConstantValue (yet) that has no timeaxis
                Try
                    f2 = secondInput.ConstantValue(axis, el)
                    If Not f1 = f2 Then Return False
                Catch ex As Exception
                    Return False
                End Try
            Next el
            Return True
        Else
            ' A dimensionless input has a single value, read with no element combination.
            f1 = firstInput.ConstantValue(axis, Nothing)
            Try
                f2 = secondInput.ConstantValue(axis, Nothing)
                Return f1 = f2
            Catch ex As Exception
                Return False
            End Try
        End If

    End Function

    ''' <summary>
    ''' Two inputs are compared by their constant values and two calculations by their SourceFormula
    ''' text. An input paired with a calculation always differs.
    ''' </summary>
    Private Function calcsAreTheSame(ByVal firstXVar As ISourceModelVariable, ByVal secondXVar As ISourceModelVariable) As Boolean
        If firstXVar.IsInput Then
            If secondXVar.IsInput Then
                Return inputsAreTheSame(firstXVar, secondXVar)
            Else
                Return False
            End If
        Else
            If secondXVar.IsInput Then
                Return False
            Else
                Return (firstXVar.SourceFormula = secondXVar.SourceFormula)
            End If
        End If
    End Function

    ''' <summary>
    ''' Two dimensionless variables always match, and a dimensioned variable never matches a
    ''' dimensionless one. Only when both have dimensions are their combinations compared.
    ''' </summary>
    Private Shared Function subscriptsAreTheSame(ByVal firstVar As ISourceModelVariable, ByVal secondVar As ISourceModelVariable) As Boolean

        If firstVar.HasDimensions Then
            If secondVar.HasDimensions Then
                Return subscriptsAreSameDimensionedVariables(firstVar, secondVar)
            End If
            Return False
        Else
            If secondVar.HasDimensions Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' The combination lists must be the same length. Then every combination of the first must
    ''' equal, by ToString, some combination of the second. For example, [x,y] against [y,x]
    ''' matches, while [x,y] against [x,z] fails at y. The search is linear, so the cost grows with
    ''' the product of the two counts.
    ''' </summary>
    Private Shared Function subscriptsAreSameDimensionedVariables(ByVal firstVar As ISourceModelVariable, ByVal secondVar As ISourceModelVariable) As Boolean
        Dim firstCombinations As List(Of MMElements) = firstVar.ElementCombinations(Nothing)
        Dim secondCombinations As List(Of MMElements) = secondVar.ElementCombinations(Nothing)
        Dim index As Integer
        Dim found As Boolean

        If Not firstCombinations.Count = secondCombinations.Count Then
            Return False
        Else
            For Each e1 As MMElements In firstCombinations
                found = False
                index = 0
                ' Do…Loop Until runs the body before testing. Indexing is still in range because
                ' equal counts mean an empty second list also leaves the For Each with nothing to
                ' iterate.
                Do
                    If e1.ToString = secondCombinations(index).ToString Then
                        found = True
                    End If
                    index += 1
                Loop Until found OrElse index >= secondCombinations.Count
                If Not found Then Return False
            Next
            Return True
        End If

    End Function

    ''' <summary>
    ''' Throws InvalidOperationException until Compare has completed. Any non-empty change set gives
    ''' True. The unmodified sets are not consulted.
    ''' </summary>
    Friend ReadOnly Property FoundChanges As Boolean
        Get
            If Not _comparisonDone Then Throw New InvalidOperationException
            If _deletedVariables.Count <> 0 Then Return True
            If _addedVariables.Count <> 0 Then Return True
            If _equationModifiedVariables.Count <> 0 Then Return True
            If _unitsModifiedVariables.Count <> 0 Then Return True
            If _timeBaseModifiedVariables.Count <> 0 Then Return True
            If _groupModifiedVariables.Count <> 0 Then Return True
            If _resultsChangedToCalcs.Count <> 0 Then Return True

            If _addedDimensions.Count <> 0 Then Return True
            If _deletedDimensions.Count <> 0 Then Return True
            If _modifiedDimensions.Count <> 0 Then Return True
            If _dimensionModifiedVariables.Count <> 0 Then Return True
            Return False
        End Get
    End Property

    Friend ReadOnly Property UnmodifiedDimensions As MMDimensions
        Get
            Return _unmodifiedDimensions
        End Get
    End Property

    Friend ReadOnly Property ModifiedDimensions As MMDimensions
        Get
            Return _modifiedDimensions
        End Get
    End Property

    Friend ReadOnly Property DeletedDimensions As MMDimensions
        Get
            Return _deletedDimensions
        End Get
    End Property

    Friend ReadOnly Property AddedDimensions As MMDimensions
        Get
            Return _addedDimensions
        End Get
    End Property


    ''' <summary>
    ''' These properties return the live collections, not copies, so a caller's changes alter this
    ''' object's results.
    ''' </summary>
    Friend ReadOnly Property UnmodifiedVariables As SourceModelVariables
        Get
            Return _unmodifiedVariables
        End Get
    End Property

    Friend ReadOnly Property VariablesWithModifiedGroup As Dictionary(Of VariableNameAndType, VarInNewGroup)
        Get
            Return _groupModifiedVariables
        End Get
    End Property

    Friend ReadOnly Property VariablesWithModifiedDimensions As SourceModelVariables
        Get
            Return _dimensionModifiedVariables
        End Get
    End Property

    Friend ReadOnly Property VariablesWithModifiedTimeBase As SourceModelVariables
        Get
            Return _timeBaseModifiedVariables
        End Get
    End Property

    Friend ReadOnly Property VariablesWithModifiedUnits As SourceModelVariables
        Get
            Return _unitsModifiedVariables
        End Get
    End Property

    Friend ReadOnly Property VariablesWithModifiedFormula As SourceModelVariables
        Get
            Return _equationModifiedVariables
        End Get
    End Property

    Friend ReadOnly Property DeletedVariables As SourceModelVariables
        Get
            Return _deletedVariables
        End Get
    End Property

    Friend ReadOnly Property AddedVariables As SourceModelVariables
        Get
            Return _addedVariables
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty dictionary when no changes were found, and throws through FoundChanges if
    ''' Compare has not run. Each entry is a count. ModifiedGroups counts every group of the
    ''' modified model, and TimePeriod counts the original model's periods.
    ''' </summary>
    Public Function GetReportProperties() As Dictionary(Of String, Object)
        GetReportProperties = New Dictionary(Of String, Object)

        If FoundChanges Then


            GetReportProperties.Add("AddedDimensions", _addedDimensions.Count)
            ' AddedGroups and DeletedGroups are recomputed here on each call, unlike the stored
            ' sets.
            GetReportProperties.Add("AddedGroups", AddedGroups.Count)
            GetReportProperties.Add("AddedVariables", _addedVariables.Count)
            GetReportProperties.Add("DeletedDimensions", _deletedDimensions.Count)
            GetReportProperties.Add("DeletedGroups", DeletedGroups.Count)
            GetReportProperties.Add("DeletedVariables", _deletedVariables.Count)
            GetReportProperties.Add("ModifiedDimensions", ModifiedDimensions.Count)
            GetReportProperties.Add("ModifiedGroups", ModifiedGroups.Count)
            GetReportProperties.Add("TimePeriod", TimePeriod.Count)
            GetReportProperties.Add("UnmodifiedDimensions", _unmodifiedDimensions.Count)
            GetReportProperties.Add("UnmodifiedVariables", _unmodifiedVariables.Count)
            GetReportProperties.Add("VariablesWithModifiedDimensions", _dimensionModifiedVariables.Count)
            GetReportProperties.Add("VariablesWithModifiedFormula", _equationModifiedVariables.Count)
            GetReportProperties.Add("VariablesWithModifiedGroup", _groupModifiedVariables.Count)
            GetReportProperties.Add("VariablesWithModifiedTimeBase", _timeBaseModifiedVariables.Count)
            GetReportProperties.Add("VariablesWithModifiedUnits", _unitsModifiedVariables.Count)

        End If
    End Function

End Class
