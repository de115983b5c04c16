' Groups form a tree: each MMGroup has an optional Parent and a lazily created Children collection
' that holds both child groups and variables, which the code separates by type with OfType. The
' general-group constructor links a new group into its parent's Children and inherits the parent's
' time axis and sheet-repeat dimensions. Identity comes from the fully qualified name, the
' dot-joined chain of names from the top-level group down, and Equals, GetHashCode and
' MMGroups.Item all use it. Special roles (Time, Inputs, checks, alerts and others) are recognised
' from a group's name, its parent and its construction flags. Recursive queries walk down child
' groups looking for variables, inputs or table layouts. MMGroups is a flat list with linear
' lookups by name or role, and VarInNewGroup pairs a variable and its group across an old and a
' new model.
Imports ModelMaker.Undo
Imports System.Text.RegularExpressions
'''<summary> A ModelGroup represents a Tab or Section of rows on a sheet,
'''           but can also represent a simple grouping.
'''</summary>
Public Class MMGroup

#Region "Constructor Methods"

    ''' <summary>
    ''' Base constructor that the others chain to. _Name is assigned before DisplayName because the
    ''' DisplayName setter compares the value with Name; otherwise a display name equal to the name
    ''' would be stored instead of cleared.
    ''' </summary>
    Sub New(ByVal Name As String,
            ByVal DisplayName As String,
            ByVal IsTimeGroup As Boolean,
            ByVal IsInputsGroup As Boolean,
            ByVal IsDefaultGroup As Boolean,
            ByVal SheetDimensionRepeats As MMDimensions,
            ByVal CollapsedByDefault As Boolean)
        _Name = Name
        Me.DisplayName = DisplayName
        _isTimeGroup = IsTimeGroup
        _isDefaultGroup = IsDefaultGroup
        _isInputsGroup = IsInputsGroup
        Me.IsCollapsedByDefault = CollapsedByDefault
        ' With no repeats supplied, the field keeps its initial empty MMDimensions, so
        ' SheetRepeatsForElemsOf is not left as Nothing by construction.
        If SheetDimensionRepeats IsNot Nothing Then
            _SheetRepeatsForElemsOf = SheetDimensionRepeats
        End If
    End Sub

    ''' <summary>A "general" group (not time, input or inputs)</summary>
    Sub New(ByVal Name As String,
            ByVal DisplayName As String,
            ByVal Parent As MMGroup,
            ByVal headerColour As System.Drawing.Color,
            ByVal SheetDimensionRepeats As MMDimensions,
            ByVal CollapsedByDefault As Boolean)
        Me.New(Name, DisplayName, False, False, False, SheetDimensionRepeats, CollapsedByDefault)
        ' The parent is set before the Contains check, so this group's fully qualified name
        ' already includes the parent's. Since Equals compares fully qualified names, an existing
        ' sibling with the same Name would make this group count as already present.
        _parent = Parent
        If _parent IsNot Nothing Then
            ' The axis is copied from the parent only at construction; later changes to the
            ' parent's TimeAxis do not reach this group.
            Me.TimeAxis = _parent.TimeAxis
            If _parent.Children.Contains(Me) = False Then
                _parent.Children.Add(Me)
            End If
            ' A parent with repeat dimensions overrides the SheetDimensionRepeats argument, and
            ' the child then refers to the parent's MMDimensions object. Without parent repeats,
            ' the argument or the empty default is kept.
            If Parent.SheetRepeatsForElems Then
                _SheetRepeatsForElemsOf = Parent.SheetRepeatsForElemsOf
            End If
        End If
        Me.TabOrHeadingColour = headerColour
    End Sub

    Sub New(ByVal Name As String, ByVal DisplayName As String, ByVal axis As TimeAxis,
            ByVal headerColour As System.Drawing.Color,
            ByVal isTimeGroup As Boolean,
            ByVal isInputsGroup As Boolean,
            ByVal isDefaultGroup As Boolean,
            ByVal SheetDimensionRepeats As MMDimensions,
            ByVal CollapsedByDefault As Boolean)
        ' This overload sets no parent, so the group it builds is top-level and is the only
        ' constructor that can raise the time, inputs or default flags together with an axis.
        Me.New(Name, DisplayName, isTimeGroup, isInputsGroup, isDefaultGroup, SheetDimensionRepeats, CollapsedByDefault)
        Me.TimeAxis = axis
        Me.TabOrHeadingColour = headerColour
    End Sub
    Sub New(ByVal Name As String,
            ByVal DisplayName As String,
            ByVal dimensionsAcross As MMDimensions,
            ByVal tabOrHeaderColour As System.Drawing.Color,
            ByVal SheetDimensionRepeats As MMDimensions,
            ByVal CollapsedByDefault As Boolean)
        Me.New(Name, DisplayName, False, False, False, SheetDimensionRepeats, CollapsedByDefault)
        ' A non-empty set of dimensions here makes GroupXAxisType report Table for this group, and
        ' it is also what descendants fall back on when this group is top-level.
        Me.DimensionsAcross = dimensionsAcross
        Me.TabOrHeadingColour = tabOrHeaderColour
    End Sub

#End Region 'Constructor methods

#Region "Properties"

    Private _collapsedByDefault As Boolean = False
    Public Property IsCollapsedByDefault As Boolean
        Get
            Return _collapsedByDefault
        End Get
        Set(ByVal Value As Boolean)
            _collapsedByDefault = Value
        End Set
    End Property

    Private _displayName As String = ""
    ''' <summary>'Optional, may be Nothing or empty string if none. If it is populated it
    '''          will be displayed as the heading of the Tab or Section, instead of the Name.</summary>
    Public Property DisplayName() As String
        Get
            'for the "*" group, never allow a DisplayName
            If _isDefaultGroup Then
                Return ""
            End If
            ' An empty stored value falls back to Name, so the getter returns text for every group
            ' except the default one.
            If String.IsNullOrEmpty(_displayName) Then
                Return Name
            Else
                Return _displayName
            End If
        End Get
        Set(ByVal Value As String)
            ' A value equal to Name is stored as "", which keeps only true overrides. For example,
            ' with Name "Revenue", setting "Revenue" stores "" and the getter still returns
            ' "Revenue".
            If String.IsNullOrEmpty(Value) OrElse Value = Name Then
                _displayName = ""
            Else
                _displayName = Value
            End If
        End Set
    End Property
    
    ''' <summary>May be referred to by model variables and formuale</summary>
    Private _Name As String
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>Needed for serialisation.</summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Two distinct objects with the same name under parents that have the same names are
        ' equal.
        Dim X As MMGroup = TryCast(obj, MMGroup)
        If X Is Nothing Then Return False
        Return Me.FullyQualifiedName = X.FullyQualifiedName
    End Function
    ''' <summary>
    ''' True when this group has a direct variable child or, with includeChildGroups, when any
    ''' descendant group does. The search is depth-first and stops at the first match.
    ''' </summary>
    Friend Function ContainsCalculations(ByVal includeChildGroups As Boolean) As Boolean
        If Me.ContainsFormulas Then Return True
        If includeChildGroups Then
            If Me.HasChildGroups Then
                For Each Child In Me._children.OfType(Of MMGroup)
                    If Child.ContainsCalculations(True) Then Return True
                Next
            End If
        End If
        Return False
    End Function
    ''' <summary>Needed for serialisation.</summary>
    Public Overrides Function GetHashCode() As Integer
        ' Matches Equals. Because the hash depends on the whole parent chain, changing Parent or
        ' an ancestor while the group is held in a hash-based collection changes its hash.
        Return Me.FullyQualifiedName.GetHashCode
    End Function

    Private _timeAxis As TimeAxis
    ''' <summary>The main axis for all time series variables in this group, or Nothing to leave them free.</summary>
    Public Property TimeAxis() As TimeAxis
        Get
            Return _timeAxis
        End Get
        Set(ByVal Value As TimeAxis)
            _timeAxis = Value

        End Set
    End Property

    Private _TabOrHeadingColour As System.Drawing.Color
    Public Property TabOrHeadingColour() As System.Drawing.Color
        Get
            Return _TabOrHeadingColour
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _TabOrHeadingColour = Value
        End Set
    End Property

    Public ReadOnly Property NestingDepth As Integer
        Get
            ' Top-level groups are depth 0. For example, Inputs > Rates > Tax gives Tax a depth of
            ' 2.
            If Parent Is Nothing Then
                Return 0
            End If
            Return Parent.NestingDepth + 1
        End Get
    End Property

    Public ReadOnly Property IsCompressionVariablesGroup As Boolean
        Get
            Return Name = "Model timelines"
        End Get
    End Property
    Public ReadOnly Property IsActualsGroup As Boolean
        Get
            Return Name = "Actuals" AndAlso Parent IsNot Nothing AndAlso Parent.IsInputsGroup
        End Get
    End Property

    Public ReadOnly Property IsHeadersGroup As Boolean
        Get
            Return Name = "Headers" AndAlso Parent IsNot Nothing AndAlso Parent.IsTimeGroup
        End Get
    End Property

    Public ReadOnly Property IsChecksGroup As Boolean
        Get
            If Name <> MMGroups.RealityCheckGroupName Then
                Return False
            End If
            ' A checks group must be top-level or sit directly under the group whose fully
            ' qualified name is "Model Checks and Alerts", which can only be a top-level group
            ' with that name.
            Return Parent Is Nothing OrElse Parent.IsChecksAndAlertsGroup
        End Get
    End Property

    Public ReadOnly Property IsAlertsGroup As Boolean
        Get
            If Name <> MMGroups.RealityAlertGroupName Then
                Return False
            End If
            Return Parent Is Nothing OrElse Parent.IsChecksAndAlertsGroup
        End Get
    End Property

    Public ReadOnly Property IsChecksAndAlertsGroup As Boolean
        Get
            Return FullyQualifiedName = MMGroups.RealityChecksAndAlertGroupName
        End Get
    End Property

    Public ReadOnly Property IsFactorsGroup As Boolean
        Get
            ' This is the only role test that ignores case. For example, a top-level group named
            ' "TIME" matches, but one named "time" under a parent does not.
            Return Name.ToUpper = MMGroups.TimeGroupName.ToUpper AndAlso Parent Is Nothing
        End Get
    End Property

    Public ReadOnly Property IsOptimisationGroup As Boolean
        Get
            Return Name = "Optimisation" AndAlso Parent Is Nothing
        End Get
    End Property

    Public ReadOnly Property ContainsFormulas As Boolean
        Get
            ' Counts only direct children. Any ISourceModelVariable qualifies, and nested groups
            ' are not looked into.
            Return Children.OfType(Of ISourceModelVariable).Any
        End Get
    End Property


#End Region
#Region "Parenthood"

    Public ReadOnly Property PositionInParent As Integer
        Get
            ' Top-level groups report 0, the same value as a first child.
            If Me.Parent Is Nothing Then Return 0

            Return Me.Parent.Children.IndexOf(Me)
        End Get
    End Property

    Public ReadOnly Property HasChildGroups As Boolean
        Get
            ' Reads the field rather than Children so that the check does not create an empty
            ' collection.
            If _children Is Nothing Then Return False

            Return _children.OfType(Of MMGroup).Any
        End Get
    End Property

    Private _children As GroupChildren
    Public ReadOnly Property Children As GroupChildren
        Get
            ' Created on first access, so callers of Children always get a collection.
            If _children Is Nothing Then
                _children = New GroupChildren
            End If
            Return _children
        End Get
    End Property


    ''' <summary>Parent of this group, if any, otherwise Nothing.</summary>
    Private _parent As MMGroup
    Public Property Parent() As MMGroup
        Get
            Return _parent
        End Get
        Set(ByVal Value As MMGroup)
            _parent = Value
        End Set
    End Property

    ''' <summary>Get fully qualified name with periods, each part as a valid named range.</summary>
    Public ReadOnly Property FullyQualfiedNameAsValidNamedRange() As String
        Get
            Dim result As String
            If _parent Is Nothing Then
                result = asValidNamedRange(Name)
            Else
                ' Each name segment is converted on its own before the dots are added, so the dots
                ' stay as separators between the converted parts.
                result = _parent.FullyQualfiedNameAsValidNamedRange & "." & asValidNamedRange(Name)
            End If
            Return result
        End Get
    End Property


    Private Shared Function asValidNamedRange(ByVal pString As String) As String
        Return InputNameInserter.ValidNamedRange(pString)
    End Function


    ''' <summary>Where children exist, full name of Group.Child</summary>
    Public ReadOnly Property FullyQualifiedName() As String
        Get
            If _parent Is Nothing Then
                Return Name
            Else
                ' Rebuilt on every call by walking up the parents. For example, Rates under Inputs
                ' gives "Inputs.Rates".
                Return _parent.FullyQualifiedName & "." & Name
            End If
        End Get
    End Property

    Private ReadOnly _isDefaultGroup As Boolean
    Public ReadOnly Property IsGeneralGroup() As Boolean
        Get
            ' Exposes the default-group flag that DisplayName also checks.
            Return _isDefaultGroup
        End Get
    End Property
    ''' <summary>To access the Time and Inputs groups.</summary>
    Public ReadOnly Property UltimateParent() As MMGroup
        Get
            If Parent Is Nothing Then
                ' A top-level group is its own ultimate parent.
                Return Me
            End If
            Return Parent.UltimateParent
        End Get
    End Property

    Private ReadOnly _isInputsGroup As Boolean
    Public ReadOnly Property IsInputsGroup() As Boolean
        Get
            Return _isInputsGroup
        End Get
    End Property

    Private ReadOnly _isTimeGroup As Boolean
    Public ReadOnly Property IsTimeGroup As Boolean
        Get
            Return _isTimeGroup
        End Get
    End Property

    Public ReadOnly Property IsModelFixedConstantsGroup As Boolean
        Get
            If Parent Is Nothing Then Return False
            ' Only a direct child of the inputs group named exactly "Model Constants" qualifies.
            ' IsInModelFixedConstantsGroup extends this to the group's descendants.
            Return Parent.IsInputsGroup AndAlso Name = "Model Constants"
        End Get
    End Property
    Public ReadOnly Property IsHistoricsGroup As Boolean
        Get
            If Parent Is Nothing Then Return False
            Return Parent.IsOptimisationGroup AndAlso Name = "Historics"
        End Get
    End Property

    ''' <summary>
    ''' Starts empty rather than Nothing. SheetRepeatsForElems therefore depends on whether it has
    ''' any entries.
    ''' </summary>
    Private _SheetRepeatsForElemsOf As New MMDimensions
    Public ReadOnly Property SheetRepeatsForElemsOf As MMDimensions
        Get
            Return _SheetRepeatsForElemsOf
        End Get
    End Property
    Public ReadOnly Property SheetRepeatsForElems As Boolean
        Get
            Return Me.SheetRepeatsForElemsOf IsNot Nothing AndAlso Me.SheetRepeatsForElemsOf.Any
        End Get
    End Property


    Private _mmDimensionsAcross As MMDimensions
    ''' <summary>The dimensions making up this table.</summary>
    ''' <remarks>If this group is not a table, some document generator codse may expect a blank MMDimensions.</remarks>
    Public Property DimensionsAcross As MMDimensions
        Get
            'If this group has no dimensions of its own, use those of the ultimate parent, unless that is the Inputs group
            If _mmDimensionsAcross Is Nothing Then
                ' A top-level group with no dimensions of its own gets a new empty MMDimensions on
                ' each read, so changes made to the returned object are not kept.
                If Parent Is Nothing Then
                    Return New MMDimensions
                Else
                    ' A nested group without its own dimensions uses its top-level ancestor's. For
                    ' example, a child of a top-level group with dimensions D reports D, while any
                    ' descendant of the inputs group reports empty.
                    Dim p As MMGroup = UltimateParent
                    If p.IsInputsGroup Then
                        Return New MMDimensions
                    Else
                        Return p.DimensionsAcross
                    End If
                End If
            End If
            Return _mmDimensionsAcross
        End Get
        Set(ByVal Value As MMDimensions)
            _mmDimensionsAcross = Value
        End Set
    End Property

    Public ReadOnly Property GroupXAxisType As SheetXAxisType
        Get
            ' Under a top-level group that has dimensions, every descendant without its own
            ' dimensions also reports Table, because of the fallback in DimensionsAcross.
            If Me.DimensionsAcross.Any Then
                'This is not currently used, because Model Checks are always traditional, and Graphs
                'are selectable and we tell the server. But if we start putting them on sheets this
                'will need to be revisited.
                Return SheetXAxisType.Table
            Else
                Return SheetXAxisType.Time
            End If
        End Get
    End Property

#End Region 'Parenthood

    Public ReadOnly Property IsInModelFixedConstantsGroup As Boolean
        Get
            If IsModelFixedConstantsGroup Then Return True
            If Parent Is Nothing Then
                Return False
            End If
            Return Parent.IsInModelFixedConstantsGroup
        End Get
    End Property
    Public ReadOnly Property IsInHistoricsGroup As Boolean
        Get
            If IsHistoricsGroup Then Return True
            If Parent Is Nothing Then
                Return False
            End If
            Return Parent.IsInHistoricsGroup
        End Get
    End Property

#Region "Methods"

    ''' <summary>
    ''' Convenience overload that counts both series and constants.
    ''' </summary>
    Friend Function HasVariableAsChild(ByVal recurse As Boolean,
                                       ByVal dontCountAlreadyInserted As Boolean,
                                       ByVal ignoreIfCalculatedOnReport As Boolean,
                                       Optional ByVal alreadyInsertedElems As MMElements = Nothing) As Boolean
        Return HasVariableAsChild(recurse, True, True, dontCountAlreadyInserted, ignoreIfCalculatedOnReport, alreadyInsertedElems)
    End Function

    Friend Function HasVariableAsChild(ByVal recurse As Boolean,
                                       ByVal countSeries As Boolean,
                                       ByVal countConstants As Boolean,
                                       ByVal dontCountAlreadyInserted As Boolean,
                                       ByVal ignoreIfCalculatedOnReport As Boolean,
                                       Optional ByVal alreadyInsertedElems As MMElements = Nothing) As Boolean
        If Children Is Nothing Then
            Return False
        End If
        ' Descendant groups are checked first, with the same filters, and any hit there returns
        ' True before this group's own variables are looked at.
        If recurse AndAlso HasChildGroups Then
            For Each Child In Children.OfType(Of MMGroup)
                If Child.HasVariableAsChild(True, countSeries, countConstants, dontCountAlreadyInserted, ignoreIfCalculatedOnReport, alreadyInsertedElems) Then Return True
            Next
        End If
        Dim vars As IEnumerable(Of ISourceModelVariable)

        If dontCountAlreadyInserted Then
            ' Keeps only variables for which GetWhereInExcel, given alreadyInsertedElems, returns
            ' Nothing, so variables already placed are not counted.
            vars = Me.Children.OfType(Of ISourceModelVariable).Where(Function(x) x.GetWhereInExcel(alreadyInsertedElems, False) Is Nothing)
        Else
            vars = Me.Children.OfType(Of ISourceModelVariable)
        End If

        If ignoreIfCalculatedOnReport Then
            vars = vars.Where(Function(x) Not x.PutCalculationOnReport)

        End If
        ' Series are the variables that are not constants. For example, if only series remain
        ' after filtering, a call with countSeries False and countConstants True returns False.
        Dim hasSeries = vars.Where(Function(x) Not x.IsConstant).Any
        Dim hasConstants = vars.Where(Function(x) x.IsConstant).Any

        If countSeries AndAlso hasSeries Then
            Return True
        End If
        If countConstants AndAlso hasConstants Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Looks for input or placeholder variables, checking descendant groups first when recurse is
    ''' set.
    ''' </summary>
    Friend Function HasInputOrPlaceholderAsChild(ByVal recurse As Boolean, ByVal countConstants As Boolean, ByVal countSeries As Boolean, ByVal axis As TimeAxis) As Boolean
        If Children Is Nothing Then
            Return False
        End If
        If recurse AndAlso HasChildGroups Then
            For Each Child In Children.OfType(Of MMGroup)
                If Child.HasInputOrPlaceholderAsChild(True, countConstants, countSeries, axis) Then Return True
            Next
        End If

        For Each v In Children.OfType(Of ISourceModelVariable)
            If v.IsInput OrElse v.IsPlaceholder Then
                ' Constants count regardless of axis, while series count only when their MainAxis
                ' equals the given axis.
                If countConstants AndAlso v.IsConstant Then Return True
                If countSeries AndAlso Not v.IsConstant AndAlso v.MainAxis = axis Then Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>Returns true if any child group (or, when recursing, any descendant group)
    ''' is laid out as a table instead of against time.</summary>
    Friend Function HasTableSection(ByVal recurse As Boolean) As Boolean
        If HasChildGroups Then
            For Each child As MMGroup In Me.Children.OfType(Of MMGroup)
                ' Uses each child's GroupXAxisType, which includes the DimensionsAcross fallback
                ' to the top-level ancestor. This group's own layout is never tested, only that of
                ' its child groups.
                If child.GroupXAxisType = SheetXAxisType.Table Then
                    Return True
                End If
                If recurse AndAlso child.HasTableSection(True) Then
                    Return True
                End If
            Next
            Return False
        End If
        Return False
    End Function


#End Region 'Methods

End Class

''' <summary>
''' A flat list that can hold groups from every level. The role properties scan it in order and
''' return the first match, or Nothing if none matches.
''' </summary>
Public NotInheritable Class MMGroups
    Inherits List(Of MMGroup)

#Region "Special Group Names"

    Public Const DefaultGroupName As String = "Unallocated"
    Public Const InputGroupName As String = "Inputs"
    Public Const RealityCheckGroupName As String = "Model Checks"
    Public Const RealityAlertGroupName As String = "Model Alerts"
    Public Const RealityChecksAndAlertGroupName As String = "Model Checks and Alerts"
    Public Const TimeGroupName As String = "Time"

#End Region 'Special Group Names

    Public Function TopLevelGroups() As MMGroups
        ' Builds a new list that holds the same group objects whose Parent is Nothing.
        Return New MMGroups(Me.Where(Function(x) x.Parent Is Nothing))
    End Function

    Public Shadows Function Item(ByVal itemFullName As String) As MMGroup
        ' Matches the fully qualified name exactly and is case-sensitive, for example
        ' "Inputs.Rates". Returns Nothing when no group matches.
        Return Me.Where(Function(x) x.FullyQualifiedName = itemFullName).FirstOrDefault
    End Function

    Public Sub Reset()
        ' Only empties this list; the Parent and Children links between the groups are left as
        ' they were.
        Clear()
    End Sub

    Public ReadOnly Property OptimisationGroup As MMGroup
        Get
            Return Me.Where(Function(x) x.IsOptimisationGroup).FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property HeadersGroup As MMGroup
        Get
            Return Me.Where(Function(x) x.IsHeadersGroup).FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property DefaultGroup As MMGroup
        Get
            'General group or special groups
            Return Me.Where(Function(x) x.IsGeneralGroup).FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property RealityCheckGroup As MMGroup
        Get
            Return Me.Where(Function(x) x.IsChecksGroup).FirstOrDefault
        End Get
    End Property
    Public ReadOnly Property RealityAlertGroup As MMGroup
        Get
            Return Me.Where(Function(x) x.IsAlertsGroup).FirstOrDefault
        End Get
    End Property
    Public ReadOnly Property RealityCheckAndAlertGroup As MMGroup
        Get
            Return Me.Where(Function(x) x.IsChecksAndAlertsGroup).FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property TimeGroup As MMGroup
        Get
            Return Me.Where(Function(x) x.IsTimeGroup).FirstOrDefault
        End Get
    End Property


    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal collection As IEnumerable(Of MMGroup))
        MyBase.New(collection)
    End Sub

    Public ReadOnly Property InputsGroup() As MMGroup
        Get
            Return Me.Where(Function(x) x.IsInputsGroup).FirstOrDefault
        End Get
    End Property

End Class
''' <summary>
''' Holds one variable as it appears in a new and an old model, with the group it belonged to in
''' each. It has plain public fields and no behaviour.
''' </summary>
Public Class VarInNewGroup
    Public VariableNewModel As ISourceModelVariable
    Public VariableOldModel As ISourceModelVariable
    Public OldGroup As MMGroup
    Public NewGroup As MMGroup
End Class
