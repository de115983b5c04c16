''' <summary>
''' Holds the state shared by translator subclasses (split elements, Excel function name arrays,
''' data points keyed by element and several flags), while subclasses supply translation and
''' dimension handling through the abstract members. Used variables live in two lists, a shared one
''' and a local one, and the last non-null local list is also remembered so it survives being
''' cleared. UsedFunctions prefers the local list when it has items, while IsInput looks only at the
''' shared list.
''' </summary>
Public MustInherit Class SourceTranslator

    Protected _elements() As String
    Protected _elementsPos As Integer
    Protected _xlFunction() As String
    Protected _xlFunctionOpening() As String 'contains the names of the opening functions (replace array).  Excel functions like ifers have many close brackets

    Protected _usedFunctions As SourceModelVariables
    Protected _usedFunctionsLocal As SourceModelVariables
    Protected _oldUsedFunctionsLocal As SourceModelVariables 'pickup the first!nonNothing list as we do not want it to disappear after several peeks
    Protected _timebase As Boolean
    Protected _dataPoints As Dictionary(Of MMElements, Array)
    Protected _isData As Boolean
    Protected _name As String
    Protected _isConstant As Boolean
    Private _IsTerminalValue As Boolean
    Protected _isCorkscrew As Boolean
    ''' <summary>
    ''' True only when the last element is exactly "%"; a null or empty element array gives False
    ''' instead of calling Last on it.
    ''' </summary>
    Friend ReadOnly Property EndsWithPercent As Boolean
        Get
            Dim res As Boolean
            If _elements Is Nothing OrElse _elements.Length = 0 Then
                res = False
            Else
                res = _elements.Last = "%"
            End If
            Return res
        End Get
    End Property
    Public Sub New(name As String, isData As Boolean)
        MyBase.New()
        _isData = isData
        _name = name
    End Sub
    Public ReadOnly Property IsCorkscrew() As Boolean
        Get
            Return _isCorkscrew
        End Get
    End Property
    Public ReadOnly Property IsData() As Boolean
        Get
            Return _isData
        End Get
    End Property
    Friend ReadOnly Property IsCalculatedConstant() As Boolean
        Get
            Return _isConstant
        End Get
    End Property
    Friend ReadOnly Property Elements() As String()
        Get
            Return _elements
        End Get
    End Property
    Friend Function XlFunction() As String()
        Return _xlFunction
    End Function
    Friend Function XlFunctionOpening() As String()
        Return _xlFunctionOpening
    End Function
    'property is true if variables were added to this translation
    Friend ReadOnly Property HasLocalClones() As Boolean
        Get
            ' True for a local list even when it is empty, a list that UsedFunctions would pass
            ' over.
            Return _usedFunctionsLocal IsNot Nothing
        End Get
    End Property




    ''' <summary>
    ''' Returns the local list only when it exists and holds at least one item, otherwise the shared
    ''' list.
    ''' </summary>
    Friend Property UsedFunctions() As SourceModelVariables
        Get
            If _usedFunctionsLocal Is Nothing OrElse Not _usedFunctionsLocal.Any Then
                Return _usedFunctions
            End If
            Return _usedFunctionsLocal
        End Get
        Set(value As SourceModelVariables)
            _usedFunctions = value
            ' Example: after UsedFunctionsLocal = A and then UsedFunctions = B, this getter
            ' returns B, HasLocalClones is False, yet UsedFunctionsLocal still returns A, because
            ' only the current local list is cleared.
            _usedFunctionsLocal = Nothing 'fixed failure with sinkNothingToXL
        End Set
    End Property


    Friend Property UsedFunctionsNotLocal() As SourceModelVariables
        Get
            Return _usedFunctions
        End Get
        Set(value As SourceModelVariables)
            _usedFunctions = value
        End Set
    End Property
    ''' <summary>
    ''' Falls back to the remembered list once the current local list is cleared; setting Nothing
    ''' clears the current list but keeps the remembered one.
    ''' </summary>
    Friend Property UsedFunctionsLocal() As SourceModelVariables 'sorts of and needed to distinguish inputs from modified inputs
        Get
            If _usedFunctionsLocal Is Nothing Then
                Return _oldUsedFunctionsLocal
            End If
            Return _usedFunctionsLocal
        End Get
        Set(value As SourceModelVariables)
            _usedFunctionsLocal = value
            If value IsNot Nothing Then _oldUsedFunctionsLocal = value
        End Set
    End Property
    Friend ReadOnly Property XLData() As Dictionary(Of MMElements, Array)
        Get
            Return _dataPoints
        End Get
    End Property

    Public Overridable ReadOnly Property IsInput As Boolean
        Get
            If IsDelayFunction Then Return False
            If HasPivotDataFunction Then Return False
            ' Decided from the shared list only: with an empty shared list and a local list of
            ' two, this returns True although UsedFunctions returns the local list. Delay and
            ' pivot-data sources are checked first and never count as inputs.
            If _usedFunctions Is Nothing OrElse _usedFunctions.Count = 0 Then Return True
            Return False
        End Get
    End Property
    Public MustOverride Property PeriodNumberName() As String
    Public MustOverride ReadOnly Property IsInputExpression() As Boolean
    Public MustOverride Property CollapsedDimensions() As MMDimensions
    Public MustOverride Property ExpandedDimensions() As MMDimensions
    Public MustOverride ReadOnly Property AllDimensionsCollapsed() As Boolean

    Public MustOverride Property Dimensions() As MMDimensions
    Public MustOverride ReadOnly Property SourceIssues() As List(Of String)
    Public MustOverride Function Translate() As Boolean
    Public MustOverride Function Translate(ByVal PointToClosingBalance As Boolean, ByVal FlagNameToApply As String) As Boolean

    Public MustOverride Function HasElementNames() As Boolean

    Public MustOverride ReadOnly Property IsTimeBase() As Boolean
    Public MustOverride ReadOnly Property IsDelayFunction() As Boolean
    Public MustOverride ReadOnly Property HasPivotDataFunction() As Boolean
    Public MustOverride ReadOnly Property HasEmbeddedConstant() As Boolean
    Public MustOverride ReadOnly Property IsInternal() As Boolean
    ''' <summary>
    ''' A plain stored flag with a public setter; nothing in this class derives it.
    ''' </summary>
    Public Property IsTerminalValue() As Boolean
        Get
            Return _IsTerminalValue
        End Get
        Set(value As Boolean)
            _IsTerminalValue = value
        End Set
    End Property

    Public MustOverride Property NonConstantTerminalChildren As List(Of String)
End Class
