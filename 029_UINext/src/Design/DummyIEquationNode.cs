/*
 * Implements IEquationNode with its state held in settable auto-properties and a few fixed
 * defaults, so a view or designer can bind to a node with no model logic behind it. Flags such as
 * HasPrecedents, HasDependents and HasComment are computed from the stored lists and text. Most
 * behaviour members and many properties throw NotImplementedException. Several members exist
 * twice, once public and once as an explicit IEquationNode or INode implementation, and the two
 * reach different code or storage. None of the declared events is raised anywhere in the class.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using FenbeRo;

namespace UINext.Design
{
	/// <summary>
	/// What a caller gets can depend on the reference it holds: VariablesUsedInEquation, Brush,
	/// TextBrush, ContextMenuList and HasMultipleInputValues each have a class member and a
	/// separate interface member, so callers should choose the reference type on purpose.
	/// </summary>
	public class DummyIEquationNode: IEquationNode
    {
	    /// <summary>
	    /// Plain stored flags with no change notification; PropertyChanged is declared below but
	    /// nothing here invokes it, so a binding that reads these values does not see later
	    /// assignments.
	    /// </summary>
	    public bool IsBeingCut { get; set; }
        public bool UndoLogging { get; set; }

        /// <summary>
        /// Always false, while StandardName and IsStandardNode further down throw when read, so
        /// code that reads StandardName only when this is true skips those throwing getters.
        /// </summary>
        public bool HasStandardName {get
        {
	        return false;
        } }
        /// <summary>
        /// Throws; unit state can only be arranged by setting Units, HasUnits, UnitsValid and
        /// UnitsErrorMessage directly.
        /// </summary>
        public void SetUnitsToExpected() 
        {
	        throw new NotImplementedException();
        }

        /// <summary>
        /// CmdSplit.CanExecute returns false when this is true; left at the default false, an
        /// instance passes that check because it is an IEquationNode.
        /// </summary>
        public bool IsBuiltInTimeNode { get; set; }
        public object WhatToEditInPlace { get; set; }
        public IList<ExternalLinks.IExternalDataLink> ExternalLinks { get; set; }
        /// <summary>
        /// Null by default. In CmdSplit, a node with no precedents and a null Parent is reported to
        /// telemetry and left unchanged; with a Parent set, the same path calls AddPrecedents here,
        /// which throws, and Execute's finally block still pops the undo composite.
        /// </summary>
        public IProject Parent { get; set; }
        /// <summary>
        /// These object-typed brushes are stored separately from the explicit INode.Brush and
        /// INode.TextBrush below, so a value set through an INode reference is not visible here,
        /// and the other way round.
        /// </summary>
        public object Brush { get; set; }
        public object TextBrush { get; set; }
        /// <summary>
        /// Bounds and the four X, Y, Height and Width values are stored independently; setting X to
        /// 10 leaves Bounds.X unchanged, and YPosition throws rather than deriving from Y.
        /// </summary>
        public System.Drawing.RectangleF Bounds { get; set; }
        public float X { get; set; }
        public float Y { get; set; }
        public float Height { get; set; }
        public float Width { get; set; }
        public bool IsBeingEdited { get; set; }
        public bool Visible { get; set; }
        public bool IsEditable { get; set; }
        /// <summary>
        /// The default text gives a designer something to draw; EquationToParse starts null and is
        /// not derived from it.
        /// </summary>
        public string EquationDisplayed { get; set; } = "E=MC2";
        public string EquationToParse { get; set; }
        /// <summary>
        /// This stored flag answers only calls made on the class; the two
        /// IEquationNode.HasMultipleInputValues methods further down throw.
        /// </summary>
        public bool HasMultipleInputValues { get; set; }

        /// <summary>
        /// The null-conditional Count means a null Precedents list gives null &gt; 0, which is
        /// false, just like an empty list; one entry gives true. CmdSplit.Execute uses this to
        /// choose between its precedent split and its placeholder split.
        /// </summary>
        public bool HasPrecedents
        {
            get
            {
                return Precedents?.Count > 0;
            }
        }

        /// <summary>
        /// Each instance gets its own empty list; adding items here is the only way to make
        /// HasPrecedents true, since AddPrecedents throws.
        /// </summary>
        public List<IEquationNode> Precedents { get; set; } = new List<IEquationNode>();

        /// <summary>
        /// A fresh empty list on every read, so items added to the returned list are discarded; the
        /// same holds for the next property.
        /// </summary>
        public List<IEquationNode> VariablesThatMustBeInEquation => new List<IEquationNode>();

        public List<IEquationNode> VariablesThatCanBeInEquation => new List<IEquationNode>();

        /// <summary>
        /// Same null and empty handling as HasPrecedents, applied to Dependents.
        /// </summary>
        public bool HasDependents
        {
            get
            {
                return Dependents?.Count > 0;
            }
        }

        public List<IEquationNode> Dependents { get; set; } = new List<IEquationNode>();

        /// <summary>
        /// Default label for design views; CmdSplit's placeholder path reads this name and then
        /// calls AddPrecedents, which throws before any rename happens.
        /// </summary>
        public string Name { get; set; } = "Dummy Equation Node";

        public IUnit Units { get; set; }
        public bool EquationValid { get; set; }
        public bool EquationConsistentWithDiagram { get; set; }

        /// <summary>
        /// This public list is what callers holding the class see; reading VariablesUsedInEquation
        /// through IEquationNode reaches the explicit member below, which throws.
        /// </summary>
        public List<string> VariablesUsedInEquation { get; set; } = new List<string>();


        /// <summary>
        /// Both difference lists are new and empty on each read; they are not computed from
        /// VariablesUsedInEquation or Precedents, so filling those has no effect here.
        /// </summary>
        public List<string> InPrecedentsButNotInEquation => new List<string>();

        public List<string> InEquationButNotInPrecedents => new List<string>();

        public MMDimensions Dimensions { get; set; }
        public bool HasDimensions { get; set; }
        public bool IsSumOfAbove { get; set; }
        public bool IsReportHeader { get; set; }
        public bool IsReportSubHeader { get; set; }
        public bool IsConstant { get; set; }
        /// <summary>
        /// Max and Min both start at 0, and nothing keeps Min at or below Max; setting Max to 1 and
        /// Min to 5 is accepted.
        /// </summary>
        public double Max { get; set;  }
        public double Min { get; set; }
        public bool IsReportLineItem { get; set; }
        public bool IsBalanceButNotCorkscrew { get; set; }
        public bool IsFlag { get; set; }
        public bool IsIndex { get; set; }
        public bool IsHeader { get; set; }
        public bool Selected { get; set; }

        /// <summary>
        /// Fixed results: no report line, and the same UniqueID text for every instance, so two
        /// instances cannot be told apart by it; ResetUniqueID throws.
        /// </summary>
        public IReportLine ReportLine => null;

        public string UniqueID => "UniqueID";

        /// <summary>
        /// Null even after Group is set, because it does not look at Group.
        /// </summary>
        public IGroupNode UltimateParentGroup => null;

        public bool IsInput { get; set; }
        public IEquationNode OpeningBalance { get; set; }
        public bool IsOpeningBalance { get; set; }
        public bool IsBalance { get; set; }
        public bool IsSelected { get; set; }
        /// <summary>
        /// False even when ExternalLinks holds entries, because it ignores that list.
        /// </summary>
        public bool HasExternalLinks => false;
        
        /// <summary>
        /// A new empty list on each read; ApplyFlag throws, so no flag can be recorded.
        /// </summary>
        public List<IEquationNode> FlagsApplied => new List<IEquationNode>();

        public bool IsDate { get; set; }
        public IGroupNode Group { get; set; }
        public bool SwitchSignForReport { get; set; }
        public string VarNameInEquationFormat { get; set; }
        public bool SumOfAboveIncludesPrevious { get; set; }
        public string Comment { get; set; }
        /// <summary>
        /// Whitespace-only text counts as no comment: null, "" and "  " give false, and "x" gives
        /// true.
        /// </summary>
        public bool HasComment => !string.IsNullOrWhiteSpace(Comment);
        public TimeAxis TimeAxis { get; set; }
        public bool NeedsPrimaryEquivalent { get; set; }
        public bool IsTopLevelNode { get; set; }
        public object Font { get; set; }
        public bool AllowIncomingLinks { get; set; }
        public bool AllowOutgoingLinks { get; set; }
        public bool Deletable { get; set; }
        public string ToolTip { get; set; }
        public bool HasSwitchSignLine { get; set; }
        /// <summary>
        /// Always a new empty list, independent of HasSwitchSignLine and ReportLine.
        /// </summary>
        public IList<IReportLine> ReportLines => new List<IReportLine>();
        public bool HasUnits { get; set; }
        public string OpeningBalanceFlagAppliedName { get; set; }
        public bool UnitsValid { get; set; }
        public string UnitsErrorMessage { get; set; }
        public bool NonPrimaryInput { get; set; }
        public string NumberFormatOverride { get; set; }
        public bool HasOpeningBalanceFlag { get; set; }
        public bool IsDiscount { get; set; }
        public bool IsPlaceholder  { get; set; }
        public bool IgnoreUnitIssues { get; set; }
        /// <summary>
        /// This getter is expression-bodied, so it throws on every read, unlike the nearby
        /// list-valued properties that return empty lists.
        /// </summary>
        public List<string> MostRecentExpectedUnitErrors => throw new NotImplementedException();

        /// <summary>
        /// An explicit IEquationNode implementation with a different type from the public
        /// List&lt;string&gt; above; only callers holding an IEquationNode reach this throwing
        /// getter.
        /// </summary>
        ListOfVariableNamesAndTypes IEquationNode.VariablesUsedInEquation 
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        /// <summary>
        /// The explicit INode brushes are typed as System.Drawing.Brush, and each has its own
        /// backing field behind the auto-property.
        /// </summary>
        System.Drawing.Brush INode.Brush { get; set; }
        System.Drawing.Brush INode.TextBrush { get; set; }

        /// <summary>
        /// Every accessor of the properties from here to Is2DArray throws NotImplementedException,
        /// except ExcelNameNames and ExcelNameName, which store values; a binding to any of the
        /// others fails when it reads.
        /// </summary>
        public string PivotTableLink
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool IsCheck
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        /// <summary>
        /// Throws even though Precedents is stored, so the ultimate precedents of this node cannot
        /// be walked.
        /// </summary>
        public IEnumerable<IEquationNode> UltimatePrecedents(bool inputsOnly)
        {
            throw new NotImplementedException();
        }

        public string EquationLocal
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public string EquationOBXInternal
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        /// <summary>
        /// Issues and HasLiveIssue both throw, so issue display cannot be driven from this class.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<IIssue> Issues
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool HasLiveIssue
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public StandardNameEnum StandardName
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool IsStandardNode
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public string WarnMessage
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public INodeMeaning StandardDescription
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool HasStandardDescription
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public IEquationNode OptimisationNodePair
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool IsOptimisationNode
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        /// <summary>
        /// Actuals, HasActuals and RemoveActuals all throw, so this node cannot be given actuals.
        /// </summary>
        public IEquationNode Actuals
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool HasActuals
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        /// <summary>
        /// Throws, unlike the stored Y above; YPositionInUltimateParent further down throws too.
        /// </summary>
        public int YPosition
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public string NameOfGroup
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        /// <summary>
        /// These two are the only stored values in this run of throwing properties.
        /// </summary>
        public ExcelNameDictionary ExcelNameNames { get; set; }
        public string ExcelNameName { get; set; }

        public IEnumerable<IEquationNode> VerticalCounterflows
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public IEnumerable<IEquationNode> HorizontalCounterflows
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public int YPositionInUltimateParent
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public int CountIncludingSubGroups
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public string UDFCode
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public AssociatedOptimisationNodes AssociatedOptimisationNodes
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool IsUnused
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public string CustomNamedRange
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool IsAlert
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool PutCalculationOnReport
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public IReport CalculateOnThisReport
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        /// <summary>
        /// ExcelSource throws on both get and set, while ExcelNameNames and ExcelNameName above
        /// keep their values.
        /// </summary>
        public IExcelSource ExcelSource { get
        {
	        throw new NotImplementedException();
        }
        set
        {
	        throw new NotImplementedException();
        }
        }

        public IEquationNode RowTotalDependent
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool IsRowTotal
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        /// <summary>
        /// Throws on read and on write, so no list of allowed values can be supplied.
        /// </summary>
        public List<string> ValidValues
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
	        set
	        {
		        throw new NotImplementedException();
	        }
        }

        public IEquationNode ScenarioSelectorDependent
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool HasLeadingMinusSign
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool IsActualInput
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        public bool Is2DArray
        {
	        get
	        {
		        throw new NotImplementedException();
	        }
        }

        /// <summary>
        /// Declared for the interfaces; no member here raises them, so attached handlers are stored
        /// but never called.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        public event IEquationNode.EquationChangedEventHandler EquationChanged;
        public event IEquationNode.UnitsChangedEventHandler UnitsChanged;
        public event IEquationNode.NameChangedEventHandler NameChanged;
        public event IEquationNode.ShowChartRequestedEventHandler ShowChartRequested;
        public event IEquationNode.NumberFormatChangedEventHandler NumberFormatChanged;
        public event IEquationNode.CounterflowUpdateEventHandler CounterflowUpdate;

        /// <summary>
        /// Throws, so dependents can only be supplied by filling Dependents directly.
        /// </summary>
        public IEnumerable<IEquationNode> AddDependents(int numberToAdd, bool asBalances)
        {
            throw new NotImplementedException();
        }

        public void AddMultipleInputValues(MMElements elemComb, object[] value)
        {
            throw new NotImplementedException();
        }

        public void AddMultipleInputValue(MMElements elemComb, object value)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Throws; CmdSplit's placeholder path calls this for one precedent once Parent is
        /// non-null, so that split fails on this class.
        /// </summary>
        public IEnumerable<IEquationNode> AddPrecedents(int NumberOfPrecedents, bool AsBalances)
        {
            throw new NotImplementedException();
        }

        public void AlignCaptionLeft()
        {
            throw new NotImplementedException();
        }

        public bool ApplyFlag(IEquationNode FlagToApply, IEquationNode PeriodNumber)
        {
            throw new NotImplementedException();
        }

        public void CentreMeDisplayPrecedentsDependents(object ViewToCentreIn)
        {
            throw new NotImplementedException();
        }

        public void ClearShadowNodes()
        {
            throw new NotImplementedException();
        }

        public void ClearTempShadows()
        {
            throw new NotImplementedException();
        }

        public IList<IComponentLibraryItem> ContextMenuList()
        {
            throw new NotImplementedException();
        }

        public IUnit ExpectedUnits(IUnit timeUnit)
        {
	        throw new NotImplementedException();
        }

        public List<IEquationNode> FindOverlapsOriginals(IEnumerable<IEquationNode> ofType)
        {
            throw new NotImplementedException();
        }

        public IEnumerable<IMMLink> GetAllIncomingLinks()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// GetAllLinks and its incoming and outgoing variants all throw, so no link collection can
        /// be read from this node.
        /// </summary>
        public IEnumerable<IMMLink> GetAllLinks()
        {
            throw new NotImplementedException();
        }

        public IEnumerable<IMMLink> GetAllOutgoingLinks()
        {
            throw new NotImplementedException();
        }

        public IList<INode> GetAncestors()
        {
            throw new NotImplementedException();
        }

        public IList<INode> GetDescendants()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// IndexerName changes the indexer's metadata name from Item to IsCopyOf; from C# it is
        /// still used as node[original], and it throws.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("IsCopyOf")]
        public bool this[IEquationNode original]
        {
            get { throw new NotImplementedException(); }
        }

        public void HACK_ForceDistinctReportLines()
        {
            throw new NotImplementedException();
        }

        public bool IsAncestorOf(INode node)
        {
            throw new NotImplementedException();
        }

        public bool IsDescendantOf(INode node)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// All three MoveToGroup overloads and SetGroup throw, while the Group setter just stores a
        /// value.
        /// </summary>
        public void MoveToGroup(IGroupNode destinationGroup)
        {
            throw new NotImplementedException();
        }

        public object[] GetMultipleInputValues(MMElements elemComb)
        {
            throw new NotImplementedException();
        }

        public void NotifyNameUpdateFromReport(string newName)
        {
            throw new NotImplementedException();
        }

        public void RaiseShowChartRequest()
        {
            throw new NotImplementedException();
        }

        public void RemoveFlag(IEquationNode FlagToRemove)
        {
            throw new NotImplementedException();
        }

        public void RemoveReportLine(IReportLine reportLineToRemove)
        {
            throw new NotImplementedException();
        }

        public void ResetFlagPointerAfterMerge(string tDuplicateFlagName)
        {
            throw new NotImplementedException();
        }

        public void ResetUniqueID()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Both ResizeToFitCaption overloads throw; Width and Height change only through their
        /// setters.
        /// </summary>
        public void ResizeToFitCaption(string newText)
        {
            throw new NotImplementedException();
        }
		
        public void ResizeToFitCaption()
        {
            throw new NotImplementedException();
        }

        public void RestoreOldHeight()
        {
            throw new NotImplementedException();
        }

        public void SetAsPlaceholder()
        {
            throw new NotImplementedException();
        }

        public void SetGroup(IGroupNode groupNode)
        {
            throw new NotImplementedException();
        }

        public void SetMultipleInputValue(MMElements elemComb, object[] value)
        {
            throw new NotImplementedException();
        }

        public void ShowMeUnfoldContainers()
        {
            throw new NotImplementedException();
        }

        public void SqueezeToMinHeight()
        {
            throw new NotImplementedException();
        }

		public void UpdateIcons()
		{
            throw new NotImplementedException();
		}

        /// <summary>
        /// The explicit twin of the public ContextMenuList above: a call through an IEquationNode
        /// reference lands here and a call on the class lands on the public one, and both throw.
        /// </summary>
        IList<IComponentLibraryItem> IEquationNode.ContextMenuList()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// These interface methods share their name with the stored bool property
        /// HasMultipleInputValues; both the parameterless and the element-specific forms throw,
        /// whatever that property holds.
        /// </summary>
        bool IEquationNode.HasMultipleInputValues()
        {
            throw new NotImplementedException();
        }

        bool IEquationNode.HasMultipleInputValues(MMElements elemComb)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Both UpdateColour overloads throw, whatever markUnusedAsNormal is.
        /// </summary>
        public void UpdateColour()
        {
            throw new NotImplementedException();
        }

        public void RemoveIncomingLink(IMMLink mmLink)
        {
            throw new NotImplementedException();
        }

        public void RemoveOutgoingLink(IMMLink tLink)
        {
            throw new NotImplementedException();
        }

        public string ScrubLinksToNonExistentReports()
        {
            throw new NotImplementedException();
        }

        public void MakeConsistentWithDiagram()
        {
            throw new NotImplementedException();
        }

        public bool StandardDescriptionsMatch(IEquationNode OtherNode)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Throws whatever v is, so this node cannot be copied through INode.
        /// </summary>
        public INode Clone(bool v)
        {
            throw new NotImplementedException();
        }

        public void RemoveMultipleInputValues(MMElements elems, bool ignoreIfMissing)
        {
	        throw new NotImplementedException();
        }

        public void SetInputTimeAxis(TimeAxis sourceSheetTimeAxis)
        {
	        throw new NotImplementedException();
        }

        public string StandardOpeningName()
        {
	        throw new NotImplementedException();
        }

        public string StandardActualsName()
        {
	        throw new NotImplementedException();
        }

        public void OnTimeUpdated()
        {
	        throw new NotImplementedException();
        }

        public void MoveToGroup(IGroupNode destinationGroup, int index)
        {
			throw new NotImplementedException();
        }

        public void MoveToGroup(IGroupNode destinationGroup, INode nodeAbove)
        {
            throw new NotImplementedException();
        }

        public void RemoveAllIncomingLinks()
        {
	        throw new NotImplementedException();
        }

        public void RemoveActuals()
        {
            throw new NotImplementedException();
        }

        public void ClearAllLinks()
        {
            throw new NotImplementedException();
        }

        public void OnPrecedentUnitChanged()
        {
            throw new NotImplementedException();
        }

        public void OnAddedOrRemovedFromReport()
        {
	        throw new NotImplementedException();
        }

        public void OnNumberFormatForUnitUpdated()
        {
	        throw new NotImplementedException();
        }

        public void UpdateColour(bool markUnusedAsNormal)
        {
	        throw new NotImplementedException();
        }

        /// <summary>
        /// Like OnTimeUpdated and the other On-prefixed methods above, this throws, and
        /// CounterflowUpdate is never raised.
        /// </summary>
        public void OnCounterFlowUpdate()
        {
	        throw new NotImplementedException();
        }
    }
}
