/*
 * Represents one variable in a model diagram. It stores the variable's formula in an internal
 * culture-neutral form, along with its units, dimensions, array input values, report lines and
 * external links, and it derives its precedents and dependents from the node's incoming and
 * outgoing links. A formula change runs inside one composite undo step, and OnPropertyChanged
 * routes it to OnEquationDisplayedChanged, which refreshes the tooltip, the unit check,
 * inputs-group placement and colour. Units are checked by parsing the formula with an
 * EquationUnitChecker against the precedents' units; a unit change is pushed to every dependent
 * and to a single linked stock. Static helpers translate formulas between cultures by walking the
 * parse tree and rewriting list and decimal separators. Several setters and UpdateColour skip
 * their side effects while UIGlobals.PauseUpdates is set.
 */
#define CODE_ANALYSIS
#undef NO_ARRAYS
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Parser;
using NetOffice.OfficeApi.Enums;
using Microsoft.VisualBasic;
using FenbeRo;
using System.Diagnostics.CodeAnalysis;
using System.ComponentModel;
using UINext;
using UINext.Collections;
using UINext.Helpers;
using GalaSoft.MvvmLight.Messaging;
using Suggester;
using ExternalLinks;
using SpreadsheetGear;
using Newtonsoft.Json;
using ModelMaker.Undo;

namespace ModelMaker
{
	/// <summary>
	/// Marked binary-serializable, and also serialized through Json.NET attributes on its members.
	/// Members marked JsonIgnore are derived or runtime state that is worked out again rather than
	/// stored.
	/// </summary>
	[Serializable()]
	class VariableNode : Node, IEquationNode, ISmartNode
	{
		[JsonIgnore]
		string ISmartNode.Formula => EquationOBXInternal;

		string ISmartNode.Group => NameOfGroup;
		/// <summary>
		/// A node counts as terminal only when it is flagged constant and still has at least one
		/// precedent; a constant with no precedents is not terminal.
		/// </summary>
		bool ISmartNode.IsTerminalValue => IsConstant && HasPrecedents;
		/// <summary>
		/// Delegates to get_IsCopyOf, so a null argument throws here as well.
		/// </summary>
		bool IEquationNode.this[IEquationNode original] => get_IsCopyOf(original);

		/// <summary>
		/// Built fresh on each read from Precedents. A precedent that does not implement ISmartNode
		/// becomes a null entry rather than being skipped, so the list length always equals the
		/// precedent count.
		/// </summary>
		List<ISmartNode> ISmartNode.Children
		{
			get
			{
				var children = new List<ISmartNode>();
				if (Precedents != null)
				{
					foreach (var precedent in Precedents)
					{
						children.Add(precedent as ISmartNode);
					}
				}

				return children;
			}
		}

		/// <summary>
		/// Holds the UniqueID of the prototype when this node was built by a copy constructor. It
		/// stays empty for nodes created from scratch, and get_IsCopyOf returns false for those.
		/// </summary>
		private string idOfNodeCopiedFrom = "";
		private string comment = "";
		/// <summary>
		/// Keyed by element combination; each value array holds the input values for that
		/// combination. Null means the node has no array inputs, and HasMultipleInputValues also
		/// treats an empty dictionary as having none.
		/// </summary>
		private Dictionary<MMElements, object[]> _multipleInputValuesAsDictionary = null;
		/// <summary>
		/// Cache keys for VariablesUsedInEquation: the formula text and time axis that were used
		/// for the last parse.
		/// </summary>
		private string _eqnLastTime;
		private TimeAxis _axisLastTime = TimeAxis.Primary;
		/// <summary>
		/// The stored formula in the culture-neutral form; EquationLocal converts to and from this
		/// text.
		/// </summary>
		private string _equationOBXInternal = "";
		private IUnit _units = null;
		private string _myID;
		private bool _isConstant;
		/// <summary>
		/// Filled only by the EquationConsistentWithDiagram getter and read back through the
		/// matching public properties.
		/// </summary>
		private List<string> __inPrecedentsButNotInEquation;
		private List<string> __inEquationButNotInPrecedents;
		private bool _isBeingEdited;
		protected ListOfVariableNamesAndTypes _variablesUsedInEquation;
		private DeepObservableCollection<IExternalDataLink> _externalLinks;
		private UndoableCollection<IReportLine> _myReportLines = new UndoableCollection<IReportLine>();
		/// <summary>
		/// Backing store wrapped by the _dimensions property, which moves the CollectionChanged
		/// subscription whenever the instance is replaced.
		/// </summary>
		private MMDimensions __dimensions;
		private string _numberFormatOverride;
		private double _max = double.NaN;
		private double _min = double.NaN;
		private bool _nonPrimaryInput = false;
		private bool? _forceBalanceNotCorkscrew = null;
		private bool _isEditable = true;
		/// <summary>
		/// Used only as the ref target that lets XSet raise a HasDimensions change; HasDimensions
		/// itself reads __dimensions directly.
		/// </summary>
		private bool _hasDimensionsDONOTUSE;
		private ParseErrors _mostRecentExpectedUnitErrors;
		private string _unitsErrorMessage;

		public event IEquationNode.UnitsChangedEventHandler UnitsChanged;
		public event IEquationNode.NameChangedEventHandler NameChanged;
		public event IEquationNode.ShowChartRequestedEventHandler ShowChartRequested;
		public event IEquationNode.NumberFormatChangedEventHandler NumberFormatChanged;
		public event IEquationNode.EquationChangedEventHandler EquationChanged;
		public event IEquationNode.CounterflowUpdateEventHandler CounterflowUpdate;

		/// <summary>
		/// Replacing the collection unhooks the handler from the old instance and hooks it to the
		/// new one. Edits inside whichever collection is current therefore keep HasDimensions
		/// notifications and the project's Dirty flag up to date. Both accessors are synchronized
		/// on the instance.
		/// </summary>
		private MMDimensions _dimensions
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return __dimensions;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				if (__dimensions != null)
				{
					__dimensions.CollectionChanged -= _dimensions_CollectionChanged;
				}
				__dimensions = value;
				if (__dimensions != null)
				{
					__dimensions.CollectionChanged += _dimensions_CollectionChanged;
				}
			}
		}

		/// <summary>
		/// Shared by the name and default constructors: it gives a fresh GUID identity, makes the
		/// node editable, creates an empty watched external-link list and an empty name dictionary.
		/// The copy constructors do not call it; __makeFromProtoType sets these itself.
		/// </summary>
		void initMe()
		{
			_myID = Guid.NewGuid().ToString();
			IsEditable = true;
			InitExternalLinks();
			ExcelNameNames = new ExcelNameDictionary();
		}

		public VariableNode(string name) : base()
		{
			initMe();
			base.Name = name;
		}

		public VariableNode() : base()
		{
			initMe();
		}

		/// <summary>
		/// Copies the prototype with its own new identity. If the prototype has an optimisation
		/// pair, that pair is copied too and points back to this copy.
		/// </summary>
		public VariableNode(VariableNode prototype) : base(prototype)
		{
			try
			{
				__makeFromProtoType(prototype);
			}
			catch (Exception pErr)
			{
				throw pErr;
			}
		}
		/// <summary>
		/// Used when copying an optimisation pair. The already-built partner is passed as optPair,
		/// so this copy takes it as its pair instead of copying the prototype's pair again. That
		/// stops the two nodes from copying each other without end.
		/// </summary>
		internal VariableNode(VariableNode prototype, VariableNode optPair) : base(prototype)
		{
			try
			{
				__makeFromProtoType(prototype, optPair);
			}
			catch (Exception)
			{
				throw;
			}
		}

		/// <summary>
		/// Copies value-like state from the prototype, but the copy gets its own GUID and records
		/// the prototype's ID for get_IsCopyOf. Units, dimensions, external links, element keys and
		/// value arrays are duplicated. Report lines get a new collection that holds the same line
		/// objects, as the inline comment notes. ExcelNameNames is cloned only when the prototype
		/// has one.
		/// </summary>
		void __makeFromProtoType(VariableNode prototype, VariableNode optPair = null)
		{
			this._equationOBXInternal = prototype._equationOBXInternal;
			if (prototype.Units != null)
			{
				this._units = (Unit)(prototype.Units.Clone());
			}
			this._myID = Guid.NewGuid().ToString();
			this.idOfNodeCopiedFrom = prototype._myID;
			// The prototype's Dimensions getter creates an empty collection when none exists, so
			// Clone always has an instance to work on.
			this.Dimensions = prototype.Dimensions.Clone();
			this._myReportLines = new UndoableCollection<IReportLine>(prototype._myReportLines); // copies references, but not the original objects
			this._isConstant = prototype._isConstant;
			IsEditable = prototype.IsEditable;
			this._isBeingEdited = false;
			this._max = prototype._max;
			this._min = prototype._min;
			InitExternalLinks();
			// Each link is rebuilt with ExternalLink's copy constructor, so the cast requires
			// every prototype link to be an ExternalLink.
			foreach (IExternalDataLink link in prototype._externalLinks)
			{
				_externalLinks.Add(new ExternalLink((ExternalLink)link));
			}
			// Keeps null as null, so a prototype without array inputs gives a copy without them,
			// not one with an empty dictionary.
			this._multipleInputValuesAsDictionary = copyDictionary(prototype._multipleInputValuesAsDictionary);
			this.NonPrimaryInput = prototype.NonPrimaryInput;
			this._unitsErrorMessage = prototype._unitsErrorMessage;
			_numberFormatOverride = prototype._numberFormatOverride;
			comment = prototype.comment;
			_standardDescription = prototype.StandardDescription;
			if (optPair != null)
			{
				this.OptimisationNodePair = optPair;
			}
			else if (prototype.OptimisationNodePair!=null)
			{
				this.OptimisationNodePair = new VariableNode(prototype.OptimisationNodePair as VariableNode, this);
			}

			ExcelNameName = prototype.ExcelNameName;
			if (prototype.ExcelNameNames!=null)
			{
				ExcelNameNames = prototype.ExcelNameNames.Clone();
			}
			if (!string.IsNullOrEmpty(prototype.UDFCode))
			{
				UDFCode = prototype.UDFCode;
			}
		}

		/// <summary>
		/// Each key is rebuilt with MMElements' copy constructor and each value array is cloned, so
		/// resizing or replacing entries on one node does not affect the other. Array.Clone is
		/// shallow, so the objects inside the arrays are still shared.
		/// </summary>
		private Dictionary<MMElements, object[]> copyDictionary(Dictionary<MMElements, object[]> multipleInputValuesAsDictionary)
		{
			if (multipleInputValuesAsDictionary == null)
			{
				return null;
			}
			var result = new Dictionary<MMElements, object[]>();
			foreach (KeyValuePair<MMElements, object[]> kvPair in multipleInputValuesAsDictionary)
			{
				result.Add(new MMElements(kvPair.Key), (object[])kvPair.Value.Clone());
			}

			return result;
		}
		/// <summary>
		/// Always replaces the collection and subscribes the two dirty-marking handlers on the new
		/// instance. A source list is copied into a new watched collection rather than wrapped. The
		/// ExternalLinks setter routes through here, so assigned lists get the same handlers.
		/// </summary>
		void InitExternalLinks(IList<IExternalDataLink> sourceList = null)
		{
			if (sourceList != null)
			{
				_externalLinks = new DeepObservableCollection<IExternalDataLink>(sourceList);
			}
			else
			{
				_externalLinks = new DeepObservableCollection<IExternalDataLink>();
			}
			_externalLinks.ItemPropertyChanged += ExternalLinksItemChanged;
			_externalLinks.CollectionChanged += ExternalLinksCollectionChanged;
		}

		/// <summary>
		/// Identity is the GUID in UniqueID, so two nodes with identical content are still
		/// different nodes, and ResetUniqueID changes equality. A null ID compares as an empty
		/// string.
		/// </summary>
		public override bool Equals(object obj)
		{
			if (obj is VariableNode)
			{
				return (this._myID ?? "") == (((VariableNode)(obj)).UniqueID ?? "");
			}
			return false;
		}
		public override string ToString()
		{
			return "VariableNode '" + base.Name + "'";
		}

        /// <summary>
        /// Only affects TimeAxis for nodes in the inputs or unallocated groups, which is why every
        /// set raises TimeAxis. When the JSON lacks the property, Json.NET populates false.
        /// </summary>
        [DefaultValue(false)]
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Populate)]
        public bool NonPrimaryInput
		{
			get { return _nonPrimaryInput; }
			set
			{
				_nonPrimaryInput = value;
				this.RaisePropertyChanged("TimeAxis");
			}
		}

        /// <summary>
        /// Inputs and unallocated variables choose their axis from NonPrimaryInput; every other
        /// node inherits the axis of its outermost group. With no outermost group, a telemetry
        /// issue is logged and Primary is assumed.
        /// </summary>
        [JsonIgnore]
        public TimeAxis TimeAxis
        {
            get
            {
                IGroupNode ultPar = this.UltimateParentGroup;
                if (ultPar == null)
                {
                    Telemetry.SubmitIssue("No ultimate parent group for " + Name, this);
                    return TimeAxis.Primary;
                }
                if (ultPar.IsInputsGroup || ultPar.IsUnallocatedGroup)
                {
                    if (NonPrimaryInput)
                    {
                        return TimeAxis.Secondary;
                    }
                    else
                    {
                        return TimeAxis.Primary;
                    }
                }
                return ultPar.TimeAxis;
            }
        }

        /// <summary>
        /// Cached parse of EquationToParse. It is recomputed only when the formula text or TimeAxis
        /// differs from the last parse, or when nothing is cached yet. For example, turning on
        /// NonPrimaryInput for an input changes TimeAxis and forces a reparse even though the
        /// formula is the same.
        /// </summary>
        [JsonIgnore]
        public ListOfVariableNamesAndTypes VariablesUsedInEquation
		{
			get
			{
				var eqnToParse = this.EquationToParse;
				if ((eqnToParse  ?? "") != (_eqnLastTime ?? "") || this.TimeAxis != this._axisLastTime || this._variablesUsedInEquation == null)
				{
					this._eqnLastTime = eqnToParse;
					this._axisLastTime = this.TimeAxis;
					this._variablesUsedInEquation = variablesInEquation(eqnToParse);
				}
				return this._variablesUsedInEquation;
			}
		}

		/// <summary>
		/// Parses using the immediate group's axis, or Primary when the node has no group; this can
		/// differ from the node's own TimeAxis.
		/// </summary>
		private ListOfVariableNamesAndTypes variablesInEquation(string eqn)
		{
			TimeAxis axisToUse;
			if (Group == null)
			{
				axisToUse = TimeAxis.Primary;
			}
			else
			{
				axisToUse = Group.TimeAxis;
			}

			return EquationHelper.VariablesInEquation(eqn, axisToUse);
		}

		/// <summary>
		/// Parses the raw stored formula on the Primary axis, without the BEG or SECONDARYAXIS
		/// rewriting that EquationToParse applies; IsPlaceholder uses this.
		/// </summary>
		private bool anyVariablesInEquation()
		{
			if (string.IsNullOrEmpty(EquationOBXInternal))
			{
				return false;
			}
			else
			{
				return EquationHelper.VariablesInEquation(this._equationOBXInternal, TimeAxis.Primary).Any();
			}
		}


		/// <summary>
		/// Stricter than IsReportLine: the node must carry report lines, and its parent project
		/// must also still have at least one report.
		/// </summary>
		[JsonIgnore]
		public bool IsReportLineItem
		{
			get
			{
				if (this._myReportLines.Any())
				{
					if ((this.Parent == null || this.Parent.Reports == null || this.Parent.Reports.Count == 0))
					{
						return false;
					}
					return true;
				}
				else
				{
					return false;
				}
			}
		}

		/// <summary>
		/// A node is a check either because its units say so or because it sits anywhere below a
		/// checks group; isInChecksAndAlerts walks that group chain.
		/// </summary>
		[JsonIgnore]
		public bool IsCheck
		{
			get
			{
				if (this.Units != null && this.Units.IsCheck)
				{
					return true;
				}
				var g = Group;
				if (g!=null && isInChecksAndAlerts(g, isCheckGroup))
				{
					return true;
				}
				return false;
			}
		}

		[JsonIgnore]
		public bool IsAlert
		{
			get
			{
				if (this.Units != null && this.Units.IsAlert)
				{
					return true;
				}
				var g = Group;
				if (g != null && isInChecksAndAlerts(g, isAlertGroup))
				{
					return true;
				}
				return false;
			}
		}

		private bool isAlertGroup(IGroupNode p)
		{
            return p.IsAlertsGroup;
		}

		private bool isCheckGroup(IGroupNode p)
		{
			return p.IsChecksGroup;
		}

		/// <summary>
		/// Walks up through parent groups and stops at the top-level node, which is never tested
		/// itself. For example, starting at Sub in Checks &gt; Sub &gt; node: Sub is not a checks
		/// group, so the method recurses to Checks, which returns true.
		/// </summary>
		private bool isInChecksAndAlerts(IGroupNode group, Func<IGroupNode, bool> isRightGroup)
		{
			if (group.IsTopLevelNode)
			{
				return false;
			}
			if (isRightGroup(group))
			{
				return true;
			}

			return isInChecksAndAlerts(group.Group, isRightGroup);
		}

		/// <summary>
		/// Compares only against the ID of the immediate prototype recorded at copy time, so a copy
		/// of a copy does not count as a copy of the first node. A null original throws even when
		/// this node was never copied.
		/// </summary>
		public bool get_IsCopyOf(IEquationNode original)
		{
			if (original == null)
			{
				throw new ArgumentNullException();
			}
			if (string.IsNullOrEmpty(idOfNodeCopiedFrom))
			{
				return false;
			}
			else
			{
				return (this.idOfNodeCopiedFrom ?? "") == (original.UniqueID ?? "");
			}
		}

		/// <summary>
		/// Max and Min both start as NaN and are carried over by the copy constructors; the setters
		/// store any value as given.
		/// </summary>
		public double Max
		{
			get { return _max; }
			set { _max = value; }
		}

		public double Min
		{
			get { return _min; }
			set { _min = value; }
		}

		/// <summary>
		/// There are two types of balances, corkscrew style balances (that have opening balance and transaction variables)
		/// and balances that are just defined as the sum of something below or above like cumulative depreciation.
		/// If false it means it has been forced to be a corkscrew.
		/// </summary>
		public bool IsBalanceButNotCorkscrew
		{
			// A value stored through the setter wins. Otherwise the node is a non-corkscrew
			// balance only when it has at least one precedent and every precedent is a StockNode.
			// For example, two stock precedents give true, a stock plus an ordinary variable gives
			// false, and no precedents gives false.
			get
			{
				this.RaisePropertyChanged("IsBalanceButNotCorkscrew");
				if (_forceBalanceNotCorkscrew.HasValue)
				{
					return _forceBalanceNotCorkscrew.GetValueOrDefault();
				}
				var precs = Precedents;
				if (precs == null || precs.Count == 0)
				{
					return false;
				}
				foreach (var p in precs)
				{
					if (!(p is StockNode))
					{
						return false;
					}
				}
				return true;
			}
			set { _forceBalanceNotCorkscrew = value; }
		}

		/// <summary>
		/// A report line that sums the items above it is never editable, whatever the stored flag
		/// says.
		/// </summary>
		public virtual bool IsEditable
		{
			get
			{
				if (reportSubTotal())
				{
					return false;
				}
				return _isEditable;
			}
			set
			{
				Set("_isEditable", ref this._isEditable, value);
			}
		}

		[JsonIgnore]
		public bool IsBeingEdited
		{
			get { return _isBeingEdited; }
			set
			{
				Set("IsBeingEdited", ref _isBeingEdited, value); 
			}
		}

		/// <summary>
		/// Outside paused updates, the setter marks the project dirty, and turning the flag on
		/// discards any array input values and clears the formula. The undo action restores only
		/// the field and does not repeat these side effects.
		/// </summary>
		public bool IsConstant
		{
			get { return _isConstant; }
			set
			{
				Set("IsConstant", ref _isConstant, value, UndoRedoIsConstant); 
				if(!UIGlobals.PauseUpdates)
				{
					if (Parent != null)
					{
						Parent.Dirty = true;
					}
					if (value == true)
					{
						if (HasMultipleInputValues())
						{
							_multipleInputValuesAsDictionary = null;
							EquationOBXInternal = "";
						}
					}
				}
			}
		}

		private void UndoRedoIsConstant(bool state)
		{
			_isConstant = state;
		}

		/// <summary>
		/// GUID string assigned at construction and used by Equals, get_IsCopyOf and
		/// restoreFlagsAppliedLinks.
		/// </summary>
		public string UniqueID
		{
			get
			{
				return _myID;
			}
		}

		[JsonIgnore]
		public bool HasDimensions
		{
			get { return (__dimensions != null && __dimensions.Any()); }
		}

		/// <summary>
		/// The getter creates an empty collection on demand, so callers never see null.
		/// HasDimensions reads the backing field instead, so it stays false until dimensions are
		/// actually added.
		/// </summary>
		public MMDimensions Dimensions
		{
			get
			{
				if (_dimensions == null)
				{
					_dimensions = new MMDimensions();
				}
				return _dimensions;
			}
			set
			{
				// XSet works on a local copy because a property cannot be passed by ref. The
				// result goes back through _dimensions so the collection-change handler follows
				// the new instance, and then HasDimensions is recalculated and both names are
				// raised.
				var currentDimensions = _dimensions;
				this.XSet("Dimensions", ref currentDimensions, value);
				_dimensions = currentDimensions;
				this.XSet("HasDimensions", ref _hasDimensionsDONOTUSE, (_dimensions != null && _dimensions.Count > 0));
				this.RaisePropertyChanged("Dimensions");
				this.RaisePropertyChanged("HasDimensions");
			}
		}
		/// <summary>
		/// Fires for additions and removals inside the current dimensions collection. It keeps
		/// HasDimensions notifications in step and marks the project dirty.
		/// </summary>
		private void _dimensions_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
		{
			this.XSet("HasDimensions", ref _hasDimensionsDONOTUSE, (_dimensions != null && _dimensions.Count > 0));
			this.RaisePropertyChanged("Dimensions");
			this.RaisePropertyChanged("HasDimensions");
			if (Parent != null)
			{
				Parent.Dirty = true;
			}
		}

		[JsonIgnore]
		protected List<string> _inPrecedentsButNotInEquation
		{
			get { return __inPrecedentsButNotInEquation; }
			set { __inPrecedentsButNotInEquation = value; }
		}

		[JsonIgnore]
		protected List<string> _inEquationButNotInPrecedents
		{
			get { return __inEquationButNotInPrecedents; }
			set { __inEquationButNotInPrecedents = value; }
		}

		[JsonIgnore]
		public virtual List<string> InPrecedentsButNotInEquation
		{
			get
			{
				return __inPrecedentsButNotInEquation;
			}
		}

		[JsonIgnore]
		public List<string> InEquationButNotInPrecedents
		{
			get
			{
				return __inEquationButNotInPrecedents;
			}
		}

		protected override void OnNameChanged()
		{
			base.OnNameChanged();
			this.RaisePropertyChanged("IsInput");
		}

		/// <summary>
		/// Header, placeholder and input status all depend on the group chain, so bindings are told
		/// to read them again after a move.
		/// </summary>
		internal override void OnGroupChanged()
		{
			base.OnGroupChanged();
			this.RaisePropertyChanged("IsHeader");
			this.RaisePropertyChanged("IsPlaceholder");
			this.RaisePropertyChanged("IsInput");
		}

		/// <summary>
		/// True when any non-null report line sums the items above it; IsSumOfAbove and
		/// SumOfAboveIncludesPrevious both return this.
		/// </summary>
		private bool reportSubTotal()
		{
			if (_myReportLines == null)
			{
				return false;
			}
			return _myReportLines.Where(x => x != null && x.IsSumOfAbove).Any();
		}

		/// <summary>
		/// Compares the parsed formula with the diagram links, passing the precedent list as both
		/// the required and the allowed variables. It also refreshes the variable cache and fills
		/// the two mismatch lists, clearing them on success. InEquationButNotInPrecedents and
		/// InPrecedentsButNotInEquation are therefore only current after this getter has run. Group
		/// must be non-null.
		/// </summary>
		[JsonIgnore]
		public virtual bool EquationConsistentWithDiagram
		{
			get
			{
				var preceds = Precedents;
				var consistencyTest = new DiagramEquationConsistency(this, preceds, preceds, EquationToParse);
				this._variablesUsedInEquation = EquationHelper.VariablesInEquation(EquationToParse, Group.TimeAxis);
				if (consistencyTest.Consistent)
				{
					__inEquationButNotInPrecedents = new List<string>();
					__inPrecedentsButNotInEquation = new List<string>();
					return true;
				}
				__inEquationButNotInPrecedents = consistencyTest.InEquationButNotInPrecedents;
				__inPrecedentsButNotInEquation = consistencyTest.InPrecedentsButNotInEquation;
				return false;
			}
		}
		
		public void MakeConsistentWithDiagram()
		{
			DiagramValidator.EquationConsistentWithDiagram(this);
		}

		public IEnumerable<IEquationNode> AddPrecedents(int NumberToAdd, bool AsBalances)
		{
			return addPrecsDeps(NumberToAdd, true, AsBalances);
		}

		/// <summary>
		/// With linkToExistingIfPossible, names already used by equation nodes in the project are
		/// dropped from the list, so only the remaining names create new nodes; Parent must be set
		/// for this.
		/// </summary>
		public List<VariableNode> AddPrecedents(List<string> nameList, bool AsBalances, bool linkToExistingIfPossible)
		{
			if (linkToExistingIfPossible)
			{
				var projectNames = Parent.GetEquationNodeNames;
				nameList = nameList.Where(x => !projectNames.Contains(x)).ToList();
			}
			return addPrecsDeps(nameList, true, AsBalances);
		}

		public IEnumerable<IEquationNode> AddDependents(int numberToAdd, bool AsBalances)
		{
			return addPrecsDeps(numberToAdd, false, AsBalances);
		}

		public List<VariableNode> AddDependents(List<string> NamesToAdd, bool AsBalances)
		{
			return addPrecsDeps(NamesToAdd, false, AsBalances);
		}

		/// <summary>
		/// Creates NumberToAdd nodes named from "New Variable", with a numeric suffix when that
		/// name is taken, and inserts them one after another starting at getStartingPoint. A count
		/// below one throws before anything is created.
		/// </summary>
		List<IEquationNode> addPrecsDeps(int NumberToAdd, bool addPrecedents, bool addBalances)
		{
            if (NumberToAdd < 1)
            {
                throw new ArgumentOutOfRangeException();
            }
            var result = new List<IEquationNode>();
            int numberCreated = 0;
            int insertIndex = (getStartingPoint(Group, addPrecedents));
			do
			{
				var newNode = addSinglePrecDep(findUnusedName("New Variable", Parent.Nodes), addPrecedents, insertIndex, Group, addBalances);
				insertIndex++;
				numberCreated += 1;
				result.Add(newNode);
			} while (numberCreated < NumberToAdd);
			return result;
		}

		/// <summary>
		/// Precedents start one slot above this node, never below index 0, and dependents start
		/// right after it. At index 3, precedents start at 2 and dependents at 4; at index 0,
		/// precedents start at 0. If the node is not in the group, IndexOf gives -1, which yields 0
		/// for both.
		/// </summary>
		private int getStartingPoint(IGroupNode group, bool addPrecedents)
		{
			int whereIn = group.Children.IndexOf(this);
			if (addPrecedents)
			{
				return Math.Max(0, whereIn - 1);
			}
			else
			{
				return whereIn + 1;
			}
		}

		/// <summary>
		/// Unlike the count overload, precedents are inserted at this node's own index, which
		/// pushes it down. A missing or broken group triggers telemetry and a user alert, then
		/// falls back to the project's unallocated group, or returns nothing if there is no
		/// project. A null or empty name list returns an empty list.
		/// </summary>
		List<VariableNode> addPrecsDeps(List<string> NamesToAdd, bool addPrecedents, bool AsBalances)

		{
			List<VariableNode> result = new List<VariableNode>();
			if (NamesToAdd == null || NamesToAdd.Count == 0)
			{
				return new List<VariableNode>();
			}

			int insertIndex;
			IGroupNode addInGroup = Group;
			if (Group == null || Group.Children == null)
			{
				Telemetry.SubmitIssue("Can't find where " +
					Name + " is in the model.");
				Messaging.ShowAlert("There was a problem finding which section " + Name +
					" is in. Your model may have been damaged. Please run validation to correct this.");
				if (Parent == null)
				{
					return new List<VariableNode>();
				}
				else
				{
					addInGroup = Parent.UnallocatedGroup;
				}

			}
			int whereIn = addInGroup.Children.IndexOf(this);
			if (whereIn == -1)
			{
				whereIn = 0; // Often the case with inputs
			}
			if (addPrecedents)
			{
				insertIndex = Math.Max(0, whereIn);
			}
			else
			{
				insertIndex = whereIn + 1;
			}
			for (int i = 0, loopTo = (NamesToAdd.Count - 1); i <= loopTo; i++)
			{
				var newNode = addSinglePrecDep(NamesToAdd[i], addPrecedents, insertIndex, addInGroup, AsBalances);
				insertIndex++;
				result.Add(newNode);
			}
			return result;
		}

		/// <summary>
		/// A balance is built as a stock plus a constant opening-balance variable with formula "0",
		/// linked from the opening variable to the stock; both are appended to the group's end and
		/// insertIndex is not used. A plain variable is inserted at insertIndex, or appended if the
		/// index is past the end. The new node is then named and linked as a precedent (new to
		/// this) or a dependent (this to new). With a null group, nodes are created and linked but
		/// not placed in any group.
		/// </summary>
		private VariableNode addSinglePrecDep(string name, bool precedent, int insertIndex, IGroupNode pGroup, 
			bool asBalance)
		{
			VariableNode newNode;
			if (asBalance)
			{
				var newBalance = (StockNode)NodeFactory.Instance.StockNode(Parent);
				var newOB = NodeFactory.Instance.VariableNode(Parent);
				newOB.IsConstant = true;
				newOB.IsOpeningBalance = true;
				newOB.EquationOBXInternal = "0";
				newOB.Name = newBalance.StandardOpeningName();
				newBalance.InitialOpeningVariable = newOB;
				NodeFactory.Instance.MMLink(newOB, newBalance);
				if (pGroup != null)
				{
					pGroup.Children.Add(newOB);
					pGroup.Children.Add(newBalance);
				}
				newNode = newBalance;
			}
			else
			{
				newNode = (VariableNode)NodeFactory.Instance.VariableNode(Parent);
				if (pGroup != null)
				{
					if (insertIndex >= pGroup.Children.Count)
					{
						pGroup.Children.Add(newNode);
					}
					else
					{
						pGroup.Children.Insert(insertIndex, newNode);
					}
				}
			}
			newNode.Name = name;
			if (precedent)
			{
				NodeFactory.Instance.MMLink(newNode, this);
			}
			else
			{
				NodeFactory.Instance.MMLink(this, newNode);
			}
			return newNode;
		}

		[JsonIgnore]
		public bool IsReportLine
		{
			get
			{
				return this._myReportLines.Any();
			}
		}

		/// <summary>
		/// Translates a formula between two localization settings by parsing it in the source
		/// culture and writing it out again token by token. Empty input gives an empty string, and
		/// settings that compare equal return the text unchanged.
		/// </summary>
		public static string ChangeEquationsCulture(


			string fromText, LocalizationSettings fromCulture, LocalizationSettings toCulture)
		{
			if (string.IsNullOrEmpty(fromText))
			{
				return "";
			}
			else if (fromCulture == toCulture)
			{
				return fromText;
			}
			// A leading '+' is dropped before parsing.
			if (fromText.StartsWith("+"))
			{
				fromText = fromText.Substring(1);
			}
			string result = convertParseTree(ParserCached.ParserTreeFor(fromText, fromCulture.Culture),
				fromCulture, toCulture);
			// When parsing yields no text, a braced array literal is returned as it is. Anything
			// else is retried wrapped in double quotes as a string literal. Input that already
			// starts with a quote is not retried, so the recursion goes at most one level deep.
			if (string.IsNullOrEmpty(result) && !string.IsNullOrEmpty(fromText) && !fromText.StartsWith("\""))
			{
				if (fromText.StartsWith("{") && fromText.EndsWith("}"))
				{
					result = fromText;
				}
				else
				{
					result = ChangeEquationsCulture(@"""" + fromText + @"""", fromCulture, toCulture);
				}
			}

			return result;
		}

		private static string convertParseTree(ParseTree parsedTree, LocalizationSettings fromCulture, 
				LocalizationSettings toCulture)
		{
			return convertParseNode(parsedTree, fromCulture, toCulture);
		}

		/// <summary>
		/// Depth-first: an inner node joins its children's converted text in order, and only leaves
		/// produce text, so the output is the token text put back together in sequence.
		/// </summary>
		private static string convertParseNode(ParseNode pNode, LocalizationSettings fromCulture, 
				LocalizationSettings toCulture)
		{
			if (pNode.Nodes.Any())
			{
				StringBuilder result = new StringBuilder();
				for (int i = 0; i < pNode.Nodes.Count; i++)
				{
					result.Append(convertParseNode(pNode.Nodes[i], fromCulture, toCulture));
				}

				return result.ToString();
			}
			else
			{
				return convertLeafNode(pNode, fromCulture, toCulture);
			}
		}

		/// <summary>
		/// For function names, list separators and other tokens, any skipped token text is emitted
		/// before the token. List separators become the target culture's separator, and real
		/// literals have their decimal separator swapped. For example, going from invariant to a
		/// culture with ',' decimals and ';' lists turns "SUM(1.5,2.5)" into "SUM(1,5;2,5)".
		/// </summary>
		private static string convertLeafNode(ParseNode pNode, LocalizationSettings fromCulture, LocalizationSettings toCulture)

        {
			string skippedText = "";
			var skippedTokens = pNode.Token.Skipped;
			if (skippedTokens!=null && skippedTokens.Any())
			{
				skippedText = VariableNode.skippedTokens(skippedTokens);
			}

			switch (pNode.Token.Type)
			{
				case TokenType.FN:
					return skippedText + convertFnName(pNode.Token.Text, fromCulture.ExcelLanguageCode, 
						toCulture.ExcelLanguageCode);
				case TokenType.LISTSEPARATOR:
					return skippedText + toCulture.Culture.TextInfo.ListSeparator;
				case TokenType.REALLITERAL:
					return replaceDecimalSeparator(pNode.Token.Text, 
						fromCulture.Culture.NumberFormat.NumberDecimalSeparator, 
						toCulture.Culture.NumberFormat.NumberDecimalSeparator);
				default:
					return skippedText + pNode.Token.Text;
			}
		}

		/// <summary>
		/// A plain string replacement, so every occurrence of the source separator in the literal
		/// is changed.
		/// </summary>
		private static string replaceDecimalSeparator(string text, string numberDecimalSeparatorFrom,
			string numberDecimalSeparatorTo)
		{
			return text.Replace(numberDecimalSeparatorFrom, numberDecimalSeparatorTo);
		}

		private static string skippedTokens(List<Token> skipped)
		{
			StringBuilder result = new StringBuilder();
			for (int i = 0; i<skipped.Count; i++)
			{
				result.Append(skipped[i].Text);
			}

			return result.ToString();
		}

		private static string convertFnName(string text, MsoLanguageID fromLanguage, MsoLanguageID toLanguage)
		{
			return text;
		}

		/// <summary>
		/// Returns the culture's two-letter code, with the invariant culture's "iv" mapped to "en".
		/// </summary>
		private static string languageOf(System.Globalization.CultureInfo pCulture)
		{
			string languageCode = pCulture.TwoLetterISOLanguageName;
			if (languageCode == "iv")  // Invariant culture, not used properly in Mono
			{
				return "en";
			}
			else
			{
				return languageCode;
			}
		}

        /// <summary>
        /// An alias used only when reading JSON: the getter always yields the default "", so the
        /// property is left out on writing, while files that contain it still feed
        /// EquationOBXInternal.
        /// </summary>
        [Obsolete("Only for JSON")]
        [Newtonsoft.Json.JsonProperty(DefaultValueHandling = DefaultValueHandling.Ignore)]
        [DefaultValue("")]
        public string EquationDisplayed
		{
			private get
			{
				return "";
			}
			set
			{
				EquationOBXInternal = value;
			}
		}

		[JsonIgnore]
		private string _equationLocal;

		/// <summary>
		/// The getter converts the stored formula from default settings into the current language
		/// and culture and caches the result until EquationOBXInternal changes. The setter does the
		/// reverse conversion.
		/// </summary>
		[JsonIgnore]
		public virtual string EquationLocal
		{
			get
			{
				if (string.IsNullOrEmpty(_equationLocal) && !string.IsNullOrEmpty(_equationOBXInternal))
				{
					_equationLocal = ChangeEquationsCulture(
					_equationOBXInternal, new LocalizationSettings(), 
					new LocalizationSettings(AppContainer.LanguageSetting, System.Globalization.CultureInfo.CurrentCulture));
				}
				// A leading "0-" is shown as "-"; for example, "0-[Cost]" displays as "-[Cost]".
				// The trimmed text replaces the cache.
				if (!string.IsNullOrEmpty(_equationLocal) && _equationLocal.StartsWith("0-"))
				{
					_equationLocal = _equationLocal.Substring(1);
				}
				return _equationLocal;
			}
			set
			{
				EquationOBXInternal = ChangeEquationsCulture(value, 
					new LocalizationSettings(AppContainer.LanguageSetting, System.Globalization.CultureInfo.CurrentCulture), new LocalizationSettings());
				// Assigned after the internal setter, because that setter empties the cache; the
				// typed text then becomes the cached local form.
				_equationLocal = value;
			}
		}

		/// <summary>
		/// An identical value returns early, so it creates no undo entry and sends no messages. Any
		/// other change runs inside one composite undo step, and the finally block keeps the push
		/// and pop balanced even if a step throws. XSet stores the value with its undo action;
		/// OnPropertyChanged handles this property name by running OnEquationDisplayedChanged.
		/// </summary>
		public virtual string EquationOBXInternal
		{
			get
			{
				return _equationOBXInternal;
			}
			set
			{
				string origEqn = _equationOBXInternal;
				if (value == origEqn)
				{
					return;
				}
                UndoManager.Instance.PushComposite();
                try
                {
                    this.XSet("EquationOBXInternal", ref _equationOBXInternal, value, UndoRedoEquationDisplayed);
                    if (Selected && this.Parent != null)
                    {
                        this.Parent.OnSelectedEquationFormulaUpdated();
                    }
                    // Clears the local-culture cache so that EquationLocal converts the new text
                    // on its next read.
                    _equationLocal = "";
                    // If the new formula no longer mentions the actuals variable by its bracketed
                    // name, the link to actuals is dropped.
                    if (!UIGlobals.PauseUpdates && HasActuals)
                    {
                        if (!formulaContainsNameOfActuals(value, _actuals))
                        {
                            Actuals = null;
                        }
                    }
                    if (!UIGlobals.PauseUpdates)
                    {
                        Messenger.Default.Send(
                            new UINext.Messages.EquationFormulaChangedMessage(
                                this, _equationOBXInternal ?? "", origEqn ?? "", this));

                        DiagramValidator.MakeEquationConsistentWithDiagram(this);

                        // The field is cleared directly, so IsConstant's setter, its undo entry
                        // and its side effects are bypassed.
                        if (this._isConstant && this.Precedents.Any())
                        {
                            this._isConstant = false;
                        }
                    }
                }
                finally
                {
                    UndoManager.Instance.PopComposite();
                }
			}
		}

		[JsonIgnore]
		string _nameOfGroup;
		/// <summary>
		/// Filled on first read from the group's fully qualified name and kept from then on; it
		/// stays empty while the node has no group. A value stored by the setter is returned as
		/// long as it is non-empty.
		/// </summary>
		public string NameOfGroup
		{
			get
			{
				if (string.IsNullOrEmpty(_nameOfGroup))
				{
					if (Group != null)
					{
						_nameOfGroup = Group.FullyQualifiedName;
					}
				}
				return _nameOfGroup;
			}
			set
			{
				_nameOfGroup = value;
			}
		}

		/// <summary>
		/// A plain substring test on the bracketed actuals name; null actuals or an empty formula
		/// give false.
		/// </summary>
		private static bool formulaContainsNameOfActuals(string value, IEquationNode actuals)
		{
			if (actuals==null || string.IsNullOrEmpty(value))
			{
				return false;
			}
			return value.Contains(actuals.VarNameInEquationFormat);
		}

		/// <summary>
		/// Runs after the stored formula changes. It raises EquationChanged, refreshes the tooltip
		/// and the unit error message, and moves a node that now has precedents out of the inputs
		/// group into the unallocated group. When updates are not paused and the formula is not a
		/// braced literal, array inputs are replaced with an empty dictionary, which
		/// HasMultipleInputValues reports as none. Finally it raises IsPlaceholder and updates the
		/// colour.
		/// </summary>
		private void OnEquationDisplayedChanged(string value)
		{
			var changeInfo = EquationChanged;
			if (changeInfo != null)
			{
				changeInfo(_equationOBXInternal, value);
			}
			EquationOBXInternal = value;
			this.resetToolTip();
			resetUnitWarningsAndToolTip();
			if (this.HasPrecedents && UltimateParentGroup!=null && this.UltimateParentGroup.IsInputsGroup)
			{
				if(Group!=null)
				Group.RemoveChild(this);
				this.Parent.UnallocatedGroup.Children.Add(this);
			}
			if (value != null)
			{
				if (!UIGlobals.PauseUpdates)
				{
					if (!(value.StartsWith("{") && value.EndsWith("}")))
					{
						// User must have changed the equation without it automatically setting to arrays. So we need to clear the arrays.
						if (HasMultipleInputValues())
						{
							_multipleInputValuesAsDictionary = new Dictionary<MMElements, object[]>();
						}
					}
				}
			}
			this.RaisePropertyChanged("IsPlaceholder");
            UpdateColour();
        }

		/// <summary>
		/// Undo and redo go through the full setter, so its side effects run again, and the project
		/// is notified even when this node is not selected.
		/// </summary>
		private void UndoRedoEquationDisplayed(string state)
		{
			EquationOBXInternal = state;
            if (this.Parent != null)
            {
                this.Parent.OnSelectedEquationFormulaUpdated();
            }
        }

		/// <summary>
		/// Uses the primary time node's step as the time unit, or "Year" when the project has none,
		/// then stores the consistency message in UnitsErrorMessage. Without a parent, nothing is
		/// checked.
		/// </summary>
		private void resetUnitWarningsAndToolTip()
		{
			if (this.Parent == null)
			{
				return;
			}
			var timeNodeAxis = this.Parent.TimeNode(TimeAxis.Primary);

			Unit timeUnitsTouse = (timeNodeAxis == null) 
				? new Unit("Year") 
				: new Unit(timeNodeAxis.TimeStep.ToString());

			UnitsErrorMessage = unitsConsistent(this, timeUnitsTouse);
		}

		private static string replaceAxisFunctionWithAxisVarName(string pStr)
		{
			return CompressedVariableHandler.replaceAxisFunctionWithAxisVarName(pStr, "SECONDARYAXIS");
		}

		/// <summary>
		/// Rewrites each BEG([Name]) call as the variable reference [Name!!BEG], recursing until no
		/// "BEG([" remains or a call has no closing bracket. For "BEG([Debt])+1": whereBeg is 0,
		/// the matching ')' is at 10, the name taken is "Debt", and the result is "[Debt!!BEG]+1".
		/// </summary>
		private string replaceBegFunWithBegVarName(string pStr)
		{
			string strToChange, namePassed;
			int whereBeg = pStr.IndexOf("BEG([");
			if (whereBeg < 0)
			{
				return pStr;
			}
			int whereClosingBracket = getNetClosingBracket(pStr, whereBeg, ("BEG([").Length);
			if ((whereClosingBracket < 0))
			{
				return pStr;
			}
			// Pull out name without final "]"
			namePassed = Strings.Mid(pStr, whereBeg + 5 + 1, 
				whereClosingBracket - whereBeg - (("BEG([").Length) - 1);
			strToChange = Strings.Left(pStr, whereBeg) + varNameInternalFormat(namePassed + "!!BEG") 
				+ Strings.Mid(pStr, whereClosingBracket + 2);
			return replaceBegFunWithBegVarName(strToChange);
		}

	

		/// <summary>
		/// Counts '(' up and ')' down from one, scanning forward past the opening text. It returns
		/// the index of the ')' that brings the count to zero, or -1 if the string ends first.
		/// </summary>
		private int getNetClosingBracket(string pStr, int whereBeg, int length)
		{
			int netOpeningBrackets = 1;
			int whereClosingBracket = whereBeg + length;
			int lengthPStr = (pStr.Length);
			do
			{
				whereClosingBracket++;
				if (whereClosingBracket >= lengthPStr)
				{
					return -1;
				}
				switch (pStr.Substring(whereClosingBracket, 1))
				{
					case "(":
						netOpeningBrackets++;
						break;
					case ")":
						netOpeningBrackets--;
						break;
				}
			}

			while (whereClosingBracket < lengthPStr + 1 && netOpeningBrackets > 0);
			return whereClosingBracket;
		}
		/// <summary>
		/// The stored formula with BEG and SECONDARYAXIS calls rewritten as plain variable
		/// references, so parsers and precedent matching see them as ordinary variables. An empty
		/// formula gives "".
		/// </summary>
		public virtual string EquationToParse
		{
			get
			{
				string strToParse = _equationOBXInternal;

				if (string.IsNullOrEmpty(_equationOBXInternal))
				{
					return "";
				}

				if (strToParse.Contains("BEG(["))
				{
					strToParse = replaceBegFunWithBegVarName(strToParse);
				}
				if (strToParse.Contains("SECONDARYAXIS(["))
				{
					strToParse = replaceAxisFunctionWithAxisVarName(strToParse);
				}

				return strToParse;
			}
		}

		/// <summary>
		/// Builds "=formula", with the units in brackets when units are set. A date-unit node
		/// without precedents instead shows an integer formula as a short date through
		/// DateTime.FromOADate, or the raw text if it is not an integer. A standard description
		/// adds a "Meaning:" line.
		/// </summary>
		[SuppressMessage("Design", "CA1031:Do not catch general exception types",
			Justification = "<Pending>")]
		protected virtual void resetToolTip()
		{
			string newTT;
			if (_units == null)
			{
				newTT = "=" + _equationOBXInternal;
			}
			else if (_units.IsDate && !this.HasPrecedents)
			{
				int parsedInt;
				if (int.TryParse(_equationOBXInternal, out parsedInt))
				{
					newTT = System.DateTime.FromOADate(parsedInt).ToShortDateString();
				}
				else
				{
					newTT = _equationOBXInternal;
				}
			}
			else
			{
				newTT = "=" + _equationOBXInternal + " (" + _units.ExternalRepresentation + ")";
			}
			if (StandardDescription != null)
			{
				newTT = newTT + "\r\nMeaning: " + StandardDescription.FullName;
			}
			base.ToolTip = newTT;
		}


        public IUnit ExpectedUnits(IUnit timeUnit)
        {
            if (IsSumOfAbove)
            {
                return expectedUnitsForSumOfAbove();
            }
            else
            {
                return expectedUnitsInternal(timeUnit);
            }
        }

        /// <summary>
        /// Every precedent that has units must be equivalent to the first one; that first
        /// precedent's units become the result. On the first mismatch an explanatory error is
        /// stored and null is returned. Precedents without units are skipped; if none has units,
        /// new Unit(true) is returned, and no precedents at all gives null. Stored errors are
        /// cleared only when the loop finishes without a mismatch.
        /// </summary>
        private IUnit expectedUnitsForSumOfAbove()
		{
			if (this.Precedents == null || !this.Precedents.Any())
			{
				return null;
			}
			IEquationNode previousNode = null;
			foreach (var p in this.Precedents)
			{
				if (p.Units != null)
				{
					if (previousNode == null)
					{
						previousNode = p;
					}
					else
					if (!previousNode.Units.Equivalent(p.Units))
					{
						_mostRecentExpectedUnitErrors = new ParseErrors
						{
							new ParseError(this.Name + " adds " + previousNode.Name + " which has units of '"
							 + previousNode.Units.ToString() + "' and " + p.Name + 
							 " which has different units: '" + p.Units.ToString() + 
							 "'. If you add things, they must have the same units.")
						};
						return null;
					}
				}
			}

			_mostRecentExpectedUnitErrors = null;
			if (previousNode != null)
			{
				return previousNode.Units;
			}
			else
			{
				return new Unit(true);
			}
		}

		/// <summary>
		/// Evaluates the formula with an EquationUnitChecker built from the precedents and the time
		/// unit; an empty formula is checked as "0". No precedents gives null before any parsing. A
		/// parse exception is logged and gives null, leaving earlier errors in place; otherwise the
		/// checker's errors replace the stored ones.
		/// </summary>
		private IUnit expectedUnitsInternal(IUnit timeUnit)
		{
			EquationUnitChecker parsedTree;
			var unitChecker = new EquationUnitChecker(this.Precedents, this, timeUnit);
			string eqn;
			if (string.IsNullOrEmpty(EquationOBXInternal))
			{
				eqn = "0";
			}
			else
			{
				eqn = EquationOBXInternal;
			}
			if (this.Precedents.Count == 0)
			{
				return null;
			}
			try
			{
				parsedTree = (EquationUnitChecker)ParserCached.ParserTreeFor(eqn, unitChecker);
			}
			catch (Exception)
			{
				Telemetry.SubmitIssue("Could not get expected units for " + eqn);
				return null;
			}
			var result = (Unit)parsedTree.Eval();
			_mostRecentExpectedUnitErrors = parsedTree.Errors;
			return result;
		}

		/// <summary>
		/// Messages from the last expected-units calculation, or null when there were none;
		/// unitsConsistent reports the first one.
		/// </summary>
		public List<string> MostRecentExpectedUnitErrors
		{
			get
			{
				if (_mostRecentExpectedUnitErrors == null || _mostRecentExpectedUnitErrors.Count == 0)
				{
					return null;
				}
				var resultStringList = new List<string>();
				foreach (var e in _mostRecentExpectedUnitErrors)
				{
					resultStringList.Add(e.Message);
				}
				return resultStringList;
			}
		}

		public virtual IUnit Units
		{
			get
			{
				return _units;
			}
			// While updates are paused, only the field is set: no event, undo, check or
			// notification. Otherwise the same reference returns early, and UnitsChanged fires
			// only when the node has a parent. The value is then stored with an undo action that
			// restores the previous units, this node's unit message is recomputed, a single linked
			// stock is kept in step, and each dependent rechecks its units. Non-null values must
			// be Unit instances because of the cast.
			set
			{
				if (UIGlobals.PauseUpdates)
                {
					_units = value;
					return;
                }

				if (value == _units)
				{
					return;
				}
				var oldUnits = _units;
				if (this.Parent != null)
                {
                    var changeInfo = UnitsChanged;
                    if (changeInfo != null)
                    {
                        changeInfo(this._units, value);
                    }
                }
                this.XSet("Units", ref _units, (IUnit)(Unit)value, _ => UndoRedoUnits(oldUnits));
				resetUnitWarningsAndToolTip();
				checkIfBalanceUnitsNeedToChange(value);
				notifyDependents();
			}
		}

		private void notifyDependents()
		{
			if (Dependents != null)
			{
				foreach (var dep in Dependents)
				{
					dep.OnPrecedentUnitChanged();
				}
			}
		}

		private void UndoRedoUnits(IUnit state)
		{
			_units = (Unit)state;
		}

		/// <summary>
		/// Applies only to opening balances with exactly one stock among their dependents. That
		/// stock takes the new units when it has none, becomes unitless when the new units are
		/// null, or changes when the display text differs. With two or more stock dependents, none
		/// of them is changed.
		/// </summary>
		private void checkIfBalanceUnitsNeedToChange(IUnit newUnits)
		{
			if (this.IsOpeningBalance)
				// Then we need to change the closing balance units
			{
				// We need to check that this opening balance is only used for a single stock (if there are more
				// it could be a row total of flow variables with different units)
				var myDep = Dependents;
				if (myDep != null)
				{
					var stocksOnly = myDep.OfType<IStockNode>();
					if (stocksOnly.Count() == 1)
					{
						var stock = stocksOnly.First();
						if (stock.Units == null)
						{
							if (newUnits != null)
							{
								stock.Units = newUnits;
							}
						}
						else
						{
							if (newUnits == null)
							{
								stock.Units = null;
							}
							else
							{
								if ((stock.Units.ExternalRepresentation ?? "") !=
									(newUnits.ExternalRepresentation ?? ""))
								{
									stock.Units = newUnits;
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// A case-sensitive prefix test on the stored formula.
		/// </summary>
		private bool startsWithPivotFunction
		{
			get
			{
				return !string.IsNullOrEmpty(_equationOBXInternal) && (_equationOBXInternal.StartsWith("GETPIVOTDATA("));
			}
		}

		[JsonIgnore]
		public virtual bool IsInput
		{
			get
			{
				// Rules in order: having precedents rules an item out. A GETPIVOTDATA formula or array values make it an input. A pivot table link
				// rules it out. Otherwise it is an input only if it sits in the inputs group.
				if (HasPrecedents)
				{
					return false;
				}
				if (startsWithPivotFunction || this.HasMultipleInputValues())
				{
					return true;
				}
				if (!string.IsNullOrEmpty(this.PivotTableLink))
				{
					return false;
				}
				var u = UltimateParentGroup;
				return (u != null && u.IsInputsGroup);
			}
		}

		/// <summary>
		/// Rebuilt on every read from incoming links whose origin is an equation node. Unlike
		/// Dependents, origins are not de-duplicated and need not belong to a group.
		/// </summary>
		[JsonIgnore]
		public virtual List<IEquationNode> Precedents
		{
			get
			{
				var resultPrecedents = new List<IEquationNode>();
				foreach (IMMLink incomingLink in GetAllIncomingLinks())
				{
					if (incomingLink != null && incomingLink.Origin != null && incomingLink.Origin is IEquationNode)
					{
						resultPrecedents.Add((IEquationNode)incomingLink.Origin);
					}
				}
				return resultPrecedents;
			}
		}

		/// <summary>
		/// Distinct destinations of outgoing links that are equation nodes and currently in a
		/// group; nodes that are not in any group are left out.
		/// </summary>
		[JsonIgnore]
		public List<IEquationNode> Dependents
		{
			get
			{
				var resultDependents = new List<IEquationNode>();
				if (GetAllOutgoingLinks() != null)
				{
					foreach (IMMLink outgoingLink in GetAllOutgoingLinks())
					{
						if (outgoingLink != null && outgoingLink.Destination != null)
						{
							IEquationNode tDestinationNode;
							tDestinationNode = outgoingLink.Destination as IEquationNode;
							if (tDestinationNode != null && tDestinationNode.Group != null && !resultDependents.Contains(tDestinationNode))
							{
								resultDependents.Add(tDestinationNode);
							}
						}
					}
				}
				return resultDependents;
			}
		}

		/// <summary>
		/// An empty formula and an array-input node both count as valid without parsing; otherwise
		/// the rewritten formula from EquationToParse must parse without errors.
		/// </summary>
		[JsonIgnore]
		public bool EquationValid
		{
			get
			{
				if (string.IsNullOrEmpty(_equationOBXInternal))
				{
					return true;
				}

				if (this.HasMultipleInputValues())
				{
					return true; // A bit weird I know....
				}
				var eqn = EquationToParse;
				return (ParserCached.ParserTreeFor(eqn).Errors).Count == 0;
			}
		}

		/// <summary>
		/// A blank name is ignored without error. A name used by another equation node in the
		/// project, or a name starting with '=', throws before anything changes. Inside one
		/// composite undo step, report lines without a preferred name follow the new name (skipped
		/// when alerts are suppressed), NameChanged fires, dependents' formulas are rewritten, and
		/// associated optimisation nodes are renamed. The actuals node is given a fresh unused name
		/// based on the new one.
		/// </summary>
		public override string Name
		{
			get
			{
				return base.Name;
			}
			set
			{
				if (string.IsNullOrWhiteSpace(value))
				{
					return;
				}
				if (UndoManager.Instance == null)
				{
					throw new InvalidOperationException("Could not find the undo manager");
				}

				string origName = this.Name;
				if (this.Parent!=null && Parent.HasEqnNodeOfName(value, false, this))
				{
					throw new ArgumentException("Name already exists: " + value);
				}
				if (value.StartsWith("="))
				{
					throw new ArgumentException("Name should not start with = " + value);
				}
				// The stored name is ReportBase.GetUnnegatedName of the input, while associated
				// optimisation nodes receive the raw value.
				string newName = ReportBase.GetUnnegatedName(value);
                UndoManager.Instance.PushComposite();

				if (!UIGlobals.SuppressAlerts)
				{
					if (ReportLines != null)
					{
						foreach (var rl in ReportLines.ToList())
						{
							if (!rl.HasPreferredName)
							{
								rl.PreferredName = newName;
							}
						}
					}
				}
				base.Name = newName;

				var changeInfo = NameChanged;
				if (changeInfo != null)
				{
					changeInfo(origName, newName);
				}
				changeNameInEquationsThatUseMe(origName, newName);
				var assOpt = AssociatedOptimisationNodes;
				if (assOpt != null)
				{
					assOpt.UpdateNames(value);
				}
				if (_actuals!=null)
				{
					_actuals.Name = VariableNode.findUnusedName(this.StandardActualsName(), Parent.Nodes);
				}

				UndoManager.Instance.PopComposite();
			}
		}

		/// <summary>
		/// An UndoableCollection is kept as the same instance; any other list is copied into a new
		/// collection, so later edits to that list do not reach this node.
		/// </summary>
		public IList<IReportLine> ReportLines
		{
			get { return _myReportLines; }
			set
			{
				if (value is UndoableCollection<IReportLine>)
				{
					_myReportLines = value as UndoableCollection<IReportLine>;
				}
				else
				{
					_myReportLines = new UndoableCollection<IReportLine>(value);
				}
			}
		}

		/// <summary>
		/// Both lists default to the full precedent list and are virtual so that subclasses can
		/// return different ones.
		/// </summary>
		[JsonIgnore]
		public virtual List<IEquationNode> VariablesThatMustBeInEquation
		{
			get
			{
				return Precedents;
			}
		}

		[JsonIgnore]
		public virtual List<IEquationNode> VariablesThatCanBeInEquation
		{
			get
			{
				return Precedents;
			}
		}

		[JsonIgnore]
		public bool HasPrecedents
		{
			get
			{
				var pPre = Precedents;
				if (pPre==null || pPre.Count == 0)
				{
					return false;
				}

				return true;
			}
		}

		[JsonIgnore]
		public bool HasDependents
		{
			get
			{
				var pDep = Dependents;
				if (pDep==null || pDep.Count == 0)
				{
					return false;
				}

				return true;
			}
		}

		/// <summary>
		/// Set on the opening variable that addSinglePrecDep creates;
		/// checkIfBalanceUnitsNeedToChange acts only when this is true.
		/// </summary>
		public bool IsOpeningBalance { get; set; }

		[JsonIgnore]
		public bool HasExternalLinks
		{
			get
			{
				if (_externalLinks == null || _externalLinks.Count == 0)
				{
					return false;
				}

				return true;
			}
		}

		/// <summary>
		/// Assigning a list copies it into a new watched collection, so the dirty-marking handlers
		/// always apply.
		/// </summary>
		public IList<IExternalDataLink> ExternalLinks
		{
			get
			{
				return _externalLinks;
			}
			set
			{
				InitExternalLinks(value);
			}
		}

		[JsonIgnore]
		public bool IsDate
		{
			get
			{
				if (this._units == null)
				{
					return false;
				}
				return this._units.IsDate;
			}
		}

		/// <summary>
		/// Returns testName itself when no VariableNode name starts with it. Otherwise it tries
		/// testName_1, testName_2 and so on until a name is unused among those nodes. With "New
		/// Variable" and "New Variable_1" present, the result is "New Variable_2". A node named
		/// "New Variable X" alone also forces a suffix, giving "New Variable_1".
		/// </summary>
		public static string findUnusedName(string testName, IEnumerable<INode> nodes)
		{
			string tName;
			IEnumerable<INode> startingWith = allNodesStartingWith(testName, nodes);
			if (!(startingWith.Any()))
			{
				return testName;
			}
			int i = 0;
			do
			{
				i += 1;
				tName = testName + "_" + i;
			}
			while (startingWith.Where(x => ((VariableNode)x).Name == tName).Any());
			return tName;
		}

		private static IEnumerable<INode> allNodesStartingWith(string startText, IEnumerable<INode> nodesToSearch)
		{
			return nodesToSearch.Where(x => (x is VariableNode) && ((VariableNode)x).Name.StartsWith(startText));
		}

		/// <summary>
		/// Resolves each ID to the project's equation node with that UniqueID. IDs that no longer
		/// match produce null entries, so positions still line up with the input list.
		/// </summary>
		private List<IEquationNode> restoreFlagsAppliedLinks(List<string> listOfIDs)
		{
			var results = new List<IEquationNode>();
			var p = Parent;
			foreach (var tID in listOfIDs)
			{
				results.Add(p.EquationNodes().Where(x => (x.UniqueID ?? "") == (tID ?? "")).FirstOrDefault());
			}

			return results;
		}

		public override void RestoreLinks()
		{
		}

		/// <summary>
		/// Gives the node a new identity, which changes Equals and breaks the copy relation
		/// recorded by nodes copied from this one.
		/// </summary>
		public void ResetUniqueID()
		{
			_myID = Guid.NewGuid().ToString();
		}

		/// <summary>
		/// Both removal methods remove the link only from this node's own collection; the node at
		/// the other end keeps its reference.
		/// </summary>
		public void RemoveOutgoingLink(IMMLink pLink)
		{
			base.OutgoingLinks.Remove((MMLink)pLink);
		}

		public void RemoveIncomingLink(IMMLink pLink)
		{
			base.IncomingLinks.Remove((MMLink)pLink);
		}

		IEnumerable<IMMLink> IEquationNode.GetAllIncomingLinks()
		{
			return base.GetAllIncomingLinks();
		}

		IEnumerable<IMMLink> IEquationNode.GetAllOutgoingLinks()
		{
			return base.GetAllOutgoingLinks();
		}

		/// <summary>
		/// Trims every trailing ']' and leading '[', so "[[Cost]]" becomes "Cost".
		/// </summary>
		public static string VarNameNoBrackets(string pName)
		{
			return pName.TrimEnd(']').TrimStart('[');
		}

		public static string varNameInternalFormat(string pName)
		{
			return "[" + pName + "]";
		}

		/// <summary>
		/// For each dependent, a case-insensitive check on the bare old name decides whether to run
		/// a case-sensitive replacement of the bracketed form. Renaming Cost to Costs turns
		/// "[Cost]*2" into "[Costs]*2". Each rewrite goes through the dependent's setter, so undo
		/// and diagram reconciliation run for it.
		/// </summary>
		protected void changeNameInEquationsThatUseMe(string oldVarName, string newVarName)
		{
			string tempStr = "";
			string tVarNameOrig = varNameInternalFormat(oldVarName);
			string tVarNameNew = varNameInternalFormat(newVarName);
			foreach (IEquationNode tNode in this.Dependents)
			{
				tempStr = tNode.EquationOBXInternal;
				if (!string.IsNullOrEmpty(tempStr) && tempStr.ToUpper().Contains(oldVarName.ToUpper()))
				{
					tempStr = tempStr.Replace(tVarNameOrig, tVarNameNew);
					tNode.EquationOBXInternal = tempStr;
				}
			}
		}

		private void ExternalLinksItemChanged(object sender, PropertyChangedEventArgs args)
		{
			this.Parent.Dirty = true;
		}

		private void ExternalLinksCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs args)
		{
			if (this.Parent == null)
			{
				return;
			}
			this.Parent.Dirty = true;
		}

		public override void UpdateColour()
		{
			UpdateColour(false);
		}

		/// <summary>
		/// Chooses one brush by precedence. Paused updates do nothing, optimisation groups are
		/// always normal, then subtotal, then placeholder. A node in use (it has dependents, is on
		/// a report, sits in a header group, is a built-in time node, or is a check or alert) gets
		/// the input brush if it is an input, and normal text and brush otherwise. Any other node
		/// is marked IsUnused and greyed out, unless markUnusedAsNormal asks for the in-use styling
		/// instead.
		/// </summary>
		public override void UpdateColour(bool markUnusedAsNormal)
		{
			if (UIGlobals.PauseUpdates)
			{
				return;
			}
			IsUnused = false;
			var g = UltimateParentGroup;
			if (g != null && g.IsOptimisationGroup)
			{
				Brush = Node.NormalBrush;
				return;
			}

			if (this.IsSumOfAbove)
			{
				Brush = Node.SumOfAboveBrush;
				return;
			}
			if (IsPlaceholder)
			{
				Brush = Node.PlaceholderBrush;
				return;
			}
			if ((HasDependents ||
				IsReportLineItem ||
				isInHeader()) ||
				this.IsBuiltInTimeNode ||
				this.IsCheck
				|| this.IsAlert)
			{
				if (this.IsInput)
				{
					Brush = Node.InputBrush;
					return;
				}
				TextBrush = StandardTextBrush;
				Brush = Node.NormalBrush;
				return;
			}

			IsUnused = true;
			if (markUnusedAsNormal)
			{
				if (this.IsInput)
				{
					Brush = Node.InputBrush;
					return;
				}
				TextBrush = StandardTextBrush;
				Brush = Node.NormalBrush;
			}
			else
			{
				Brush = Node.LightGreyBrush;
			}
		}

		[JsonIgnore]
		public bool IsUnused { get; private set; }

		Boolean isInHeader()
		{
			if (Group == null)
			{
				return false;
			}

			return this.Group.IsHeaderGroup;
		}


		public bool HasUnits
		{
			get
			{
				if (_units == null)
				{
					return false;
				}
				else
				{
					return !(string.IsNullOrEmpty(_units.ExternalRepresentation));
				}
			}
		}

		/// <summary>
		/// Returns "" when the units match or are not checked, and a message otherwise. With
		/// ignoreNullSpecifiedUnits, a node with no units is skipped. Inputs, placeholders and
		/// nodes without precedents are not checked. When no expected units can be found, the first
		/// stored error (such as adding unlike units) is returned, or "". For display texts "kg"
		/// expected and "kg/Year" stated, the result is "Units should be kg, but they are kg/Year".
		/// </summary>
		internal static string unitsConsistent(IEquationNode eqnNode, IUnit timeUnit,
				bool ignoreNullSpecifiedUnits = false)
		{
			var myUnits = eqnNode.Units;
			if (myUnits == null && ignoreNullSpecifiedUnits)
			{
				return "";
			}
			if (eqnNode.IsInput || eqnNode.IsPlaceholder)
			{
				// Inputs units defined by user only
				return "";
			}
			if (!eqnNode.HasPrecedents)
			{
				// Inputs units defined by user only
				return "";
			}
			var expectedIUnits = eqnNode.ExpectedUnits(timeUnit);
			if (expectedIUnits == null)
			{

				// Might be infinite recursion error in the equation...
				var mostRecentExpectedUnitsErrors = eqnNode.MostRecentExpectedUnitErrors;
				if (mostRecentExpectedUnitsErrors != null && mostRecentExpectedUnitsErrors.Count > 0)
				{
					return mostRecentExpectedUnitsErrors.First();
				}
				return "";
			}

			if (expectedIUnits.Equivalent(myUnits))
			{
				return "";
			}

			const string unitsShouldBeMsg = "Units should be ";
			string expectedStrUnits = expectedIUnits.ExternalRepresentation;
			string baseErrorMessage;
			if (string.IsNullOrEmpty(expectedStrUnits))
			{
				baseErrorMessage = "There should not be any units,";
			}
			else
			{
				baseErrorMessage = unitsShouldBeMsg + expectedIUnits.ExternalRepresentation + ",";
			}
			if (myUnits == null)
			{
				return baseErrorMessage + " but there are no units specified";
			}
			if (string.IsNullOrEmpty(myUnits.ExternalRepresentation))
			{
				return baseErrorMessage + " but the item is unitless.";
			}
			if (string.IsNullOrEmpty(expectedStrUnits))
			{
				return UnitMismatchMessage.DimensionlessResultButStated(myUnits);
			}
			return baseErrorMessage + " but they are " + myUnits.ExternalRepresentation;
		}

		public bool UnitsValid
		{
			get
			{
				if (IgnoreUnitIssues)
				{
					return true;
				}
				return string.IsNullOrEmpty(UnitsErrorMessage);
			}
		}

		/// <summary>
		/// IgnoreUnitIssues hides the stored message without clearing it, so turning the flag off
		/// shows the message again.
		/// </summary>
		public string UnitsErrorMessage
		{
			get
			{
				if (IgnoreUnitIssues)
				{
					return "";
				}
				return _unitsErrorMessage;
			}
			set
			{
				if (value != _unitsErrorMessage)
				{
					this.XSet("UnitsErrorMessage", ref _unitsErrorMessage, value, UndoRedoUnitsErrorMessage);
					this.RaisePropertyChanged("UnitsValid");
				}
			}
		}

		private void UndoRedoUnitsErrorMessage(string state)
		{
			_unitsErrorMessage = state;
		}

		private bool _ignoreUnitIssues;

		public bool IgnoreUnitIssues
		{
			get { return _ignoreUnitIssues; }
			set
			{
				this.XSet("IgnoreUnitIssues", ref _ignoreUnitIssues, value, UndoRedoIgnoreUnitIssues);
				this.RaisePropertyChanged("UnitsErrorMessage");
				this.RaisePropertyChanged("UnitsValid");
			}
		}

		private void UndoRedoIgnoreUnitIssues(bool state)
		{
			_ignoreUnitIssues = state;
		}

		/// <summary>
		/// A node is a placeholder only when nothing gives it content: it is not a subtotal, header
		/// or pivot link, and its formula has no variables, PREVIOUSVALUE or ELEMENTNAME, and it is
		/// not a built-in time node. Such a node is a placeholder unless it sits under the inputs
		/// group, and it is one when it has no outermost group. For example, "5" in a calculation
		/// group is a placeholder, but the same "5" in the inputs group is not.
		/// </summary>
		public bool IsPlaceholder
		{
			get
			{
				if (IsSumOfAbove)
				{
					return false;
				}
				if (IsHeader)
				{
					return false;
				}
				if (!string.IsNullOrEmpty(this.PivotTableLink))
				{
					return false;
				}
				if (anyVariablesInEquation() ||
					this.IsBuiltInTimeNode ||
					includesPreviousValue() ||
					includesElementNames())
				{
					return false;
				}

				var uG = UltimateParentGroup;
				if (uG == null)
				{
					return true;
				}
				return !(uG.IsInputsGroup || this.IsBuiltInTimeNode);
			}
		}

		private bool includesElementNames()
		{
			if (string.IsNullOrEmpty(this.EquationOBXInternal))
			{
				return false;
			}
			var tree = ParserCached.ParserTreeFor(EquationOBXInternal);
			return includesElementNames(tree);
		}

		/// <summary>
		/// A depth-first search of the parse tree for a function token whose text is exactly
		/// ELEMENTNAME, compared case-sensitively.
		/// </summary>
		private bool includesElementNames(ParseNode parseNode)
		{
			foreach (ParseNode child in parseNode.Nodes)
			{
				if (includesElementNames(child))
				{
					return true;
				}
			}

			if (parseNode.Token.Type == TokenType.FN)
			{
				return (parseNode.Token.Text == "ELEMENTNAME");
			}
			return false;
		}

		private bool includesPreviousValue()
		{
			if (string.IsNullOrEmpty(this.EquationOBXInternal))
			{
				return false;
			}
			var tree = ParserCached.ParserTreeFor(EquationOBXInternal);
			return includesPreviousValue(tree);
		}

		/// <summary>
		/// The same depth-first search, looking for a function token whose text is exactly
		/// PREVIOUSVALUE.
		/// </summary>
		private bool includesPreviousValue(ParseNode parseNode)
		{
			foreach (ParseNode child in parseNode.Nodes)
			{
				if (includesPreviousValue(child))
				{
					return true;
				}
			}

			if (parseNode.Token.Type == TokenType.FN)
			{
				return (parseNode.Token.Text == "PREVIOUSVALUE");
			}
			return false;
		}

		public IEnumerable<IEquationNode> UltimatePrecedents(bool inputsOnly)
		{
			return InputNodeHelper.UltimateInputs(this, inputsOnly).ToList();  // ToList ensures calculation is evaluated immediately.
		}

		public StandardNameEnum StandardName { get; set; }

		public bool IsStandardNode { get { return (StandardName != StandardNameEnum.None); } }

		public string WarnMessage { get; set; }

		private INodeMeaning _standardDescription;
		public INodeMeaning StandardDescription
		{
			get { return _standardDescription; }
			set
			{
				Set("StandardDescription", ref _standardDescription, value);
			}
		}

		public bool HasStandardDescription
		{
			get
			{
				return (StandardDescription != null);
			}
		}
		public bool HasStandardName
		{
			get
			{
				return StandardName != StandardNameEnum.None;
			}
		}

		private IEquationNode _optimisationNodePair;

		public IEquationNode OptimisationNodePair
		{
			get { return _optimisationNodePair; }
			set
			{
				this.XSet("OptimisationNodePair", ref _optimisationNodePair, value, UndoOptimisationPair);
			}
		}

		private void UndoOptimisationPair(IEquationNode oldPair)
		{
			_optimisationNodePair = oldPair;
		}

		public bool IsOptimisationNode
		{
			get
			{
				return OptimisationNodePair != null;
			}
		}

		/// <summary>
		/// The node that holds actual values for this one. The EquationOBXInternal setter drops it
		/// once the formula stops mentioning it, and the Name setter renames it.
		/// </summary>
		private IEquationNode _actuals;

		public IEquationNode Actuals
		{
			get
			{
				return _actuals;
			}
			set
			{
				this.XSet("Actuals", ref _actuals, value);
				this.RaisePropertyChanged("HasActuals");
			}
		}

		/// <summary>
		/// Expects the actuals reference to be the first argument of a call that wraps the whole
		/// formula. It keeps the text after the actuals name and one separator, drops the final
		/// character, and uses that as the new formula only if it parses cleanly. For example,
		/// "F([Cost Actuals],[Cost]*2)" becomes "[Cost]*2".
		/// </summary>
		public virtual void RemoveActuals()
		{
			string eqn = this.EquationOBXInternal;
			if (!this.HasActuals || string.IsNullOrEmpty(eqn))
			{
				Messaging.ShowAlert("This item doesn't seem to have any actuals");
				return;
			}
			var actName = Actuals.VarNameInEquationFormat;
			int whereActuals = eqn.IndexOf(actName);
			if (whereActuals == -1)
			{
				Messaging.ShowAlert("Could not find the actuals in the formula. You will need to edit the formula manually.");
				return;
			}
			string before = eqn.Substring(whereActuals + actName.Length + 1);
			before = before.Remove(before.Length - 1, 1);
			ParseErrors errors = ParserCached.ParserTreeFor(before).Errors;
			if (errors != null && errors.Any())
			{
				Messaging.ShowAlert("Sorry, Openbox could not remove the actuals automatically, because the formula is too complex.");
			}
			else
			{
				this.EquationOBXInternal = before;
				this.Actuals = null;
			}
		}

		[JsonIgnore]
		public bool HasActuals
		{
			get
			{
				return Actuals != null;
			}
		}

		/// <summary>
		/// Lists precedents placed below this node in the same outermost group, unless the formula
		/// reads their previous or opening value or the precedent is a report subtotal. A subtotal
		/// node itself reports none.
		/// </summary>
		[JsonIgnore]
		public IEnumerable<IEquationNode> VerticalCounterflows
		{
			get
			{
				if (!this.IsSumOfAbove && this.HasPrecedents)
				{
					return Precedents.Where(x => !inCorrectOrderVertically(x, this));
				}
				else
				{
					return new List<IEquationNode>();
				}
			}
		}

		/// <summary>
		/// Lists precedents whose outermost group comes later in the parent order than this node's;
		/// UltimateParentGroup must be set here.
		/// </summary>
		[JsonIgnore]
		public IEnumerable<IEquationNode> HorizontalCounterflows
		{
			get
			{
				if (!this.IsSumOfAbove && this.HasPrecedents)
				{
					int whereUltParent = this.UltimateParentGroup.IndexInParent;
					return Precedents.Where(x => !inCorrectOrderHorizontally(x, whereUltParent));
				}
				else
				{
					return new List<IEquationNode>();
				}
			}
		}
		private bool inCorrectOrderHorizontally(IEquationNode x, int indexOfThisNode)
		{
			var uP = x.UltimateParentGroup;
			if (uP == null)
			{
				return true;
			}
			return (uP.IndexInParent <= indexOfThisNode);
		}

		public string UDFCode { get; set; }

		public AssociatedOptimisationNodes AssociatedOptimisationNodes { get; set; }

		public string CustomNamedRange { get; set; }

		[JsonIgnore]
		public IExcelSource ExcelSource { get; set; }

		/// <summary>
		/// True when some precedent names this node as its RowTotalDependent. For VariableNode
		/// precedents, that means this formula is exactly SUM(ALLVALUES([precedent])).
		/// </summary>
		public bool IsRowTotal
		{
			get
			{
				if (Precedents==null)
				{
					return false;
				}
				foreach (IEquationNode p in Precedents)
				{
					if (p.RowTotalDependent == this)
					{
						return true;
					}
				}
				return false;
			}
		}

		public bool IsActualInput
		{
			get
			{
				return HasDependents && Dependents.Count == 1 && Dependents[0].HasActuals;
			}
		}

		public IEquationNode RowTotalDependent
		{
			get
			{
				if (HasDependents)
				{
					foreach (var dep in Dependents)
					{
						if (isRowTotalOfMe(dep, this))
						{
							return dep;
						}
					}
					return null;
				}
				else
				{
					return null;
				}
			}
		}

		/// <summary>
		/// Returns the first dependent whose formula passes isLOOKUPOfMe; the node named "Active
		/// Scenario" never has one.
		/// </summary>
		public IEquationNode ScenarioSelectorDependent
		{
			get
			{
				if (this.Name == "Active Scenario")
				{
					return null;
				}
				if (HasDependents)
				{
					foreach (var dep in Dependents)
					{
						if (isLOOKUPOfMe(dep, this))
						{
							return dep;
						}
					}
					return null;
				}
				else
				{
					return null;
				}
			}
		}

		/// <summary>
		/// Dependents with more than two precedents are rejected. The argument node is the third
		/// child of the LOOKUP function node's parent; it must have exactly five children, and the
		/// leaf of the fifth must be the string literal "Scenarios" once its quotes are trimmed.
		/// </summary>
		private static bool isLOOKUPOfMe(IEquationNode dep, VariableNode originalNode)
		{
			if (dep.Precedents.Count > 2)
			{
				return false;
			}
			var tree = ParserCached.ParserTreeFor(dep.EquationOBXInternal);
			if (tree == null)
			{
				return false;
			}
			var lookup = ParseTree.findChildNodeWithFunctionOfName(tree, "LOOKUP");
			if (lookup == null)
			{
				return false;
			}
			var lookupArgs = lookup.Parent.Nodes[2];
			if (lookupArgs.Nodes.Count == 5)
				// indicates last node is the row offset, column offset and error message
			{
				var rangeNode = ParseTree.FindLeaf(lookupArgs.Nodes[4]);
				if (rangeNode == null)
				{
					return false;
				}
				else
				{
					return (rangeNode.Token.Type == TokenType.STRINGLITERAL && 
						rangeNode.Token.Text.Trim('"') == "Scenarios");
				}
			}
			else
			{
				return false;
			}
		}

		/// <summary>
		/// An exact text match, so for Sales only "SUM(ALLVALUES([Sales]))" qualifies and any added
		/// spacing fails.
		/// </summary>
		private bool isRowTotalOfMe(IEquationNode dep, VariableNode variableNode)
		{
			return dep.EquationOBXInternal == "SUM(ALLVALUES(" + varNameInternalFormat(variableNode.Name) + "))";
		}

		/// <summary>
		/// Returns true when top may feed bottom without a counterflow: top is a report subtotal,
		/// either node lacks a group, they sit in different outermost groups, or top is at or above
		/// bottom. A top below bottom is still allowed when bottom's formula reads top's previous
		/// value or its BEG opening value.
		/// </summary>
		private static bool inCorrectOrderVertically(INode top, INode bottom)
		{
			var topVariableNode = top as VariableNode;
			if (topVariableNode != null)
			{
				// If the top node is a sum of above, it doesn't really matter which order.
				if (topVariableNode.IsReportLineItem && topVariableNode.IsSumOfAbove)
				{
					return true;
				}
			}
			if (top.Group == null || bottom.Group == null)
			{
				return true;
			}

			if (top.UltimateParentGroup != bottom.UltimateParentGroup)
			{
				return true;
			}
			if (top.YPositionInUltimateParent <= bottom.YPositionInUltimateParent)
			{
				return true;
			}
			var varNodeBottom = bottom as VariableNode;
			if (varNodeBottom == null || string.IsNullOrEmpty(varNodeBottom.EquationOBXInternal))
			{
				return false;
			}
			if (varNodeBottom.EquationOBXInternal.Contains("PREVIOUSVALUE(" + varNameInternalFormat(top.Name)))
			{
				return true;
			}
			if (varNodeBottom.EquationToParse.Contains(varNameInternalFormat(top.Name + "!!BEG")))
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// When both nodes have standard names, the names alone decide. Otherwise both need
		/// standard descriptions, and the descriptions must be equal.
		/// </summary>
		public bool StandardDescriptionsMatch(IEquationNode OtherNode)
		{
			if (HasStandardName && OtherNode.HasStandardName)
			{
				return (StandardName == OtherNode.StandardName);
			}
			if (!(HasStandardDescription && OtherNode.HasStandardDescription))
			{
				return false;
			}
			return (StandardDescription.Equals(OtherNode.StandardDescription));
		}
		
		public IList<IComponentLibraryItem> ContextMenuList()
		{
			if (Models.Project.SuggestionIndexFile==null)
            {
				return new List<IComponentLibraryItem>();
            }
			return new ComponentSuggesterModel(Models.Project.SuggestionIndexFile).SuggestedComponents(Name);
		}

		/// <summary>
		/// Drops null entries and duplicates (by Equals), keeping the order of first occurrences,
		/// then refills the same collection instance.
		/// </summary>
		public void HACK_ForceDistinctReportLines()
		{
			if (_myReportLines == null || !this._myReportLines.Any())
			{
				return;
			}

			var itemsToKeep = this._myReportLines.Where(x => x != null).Distinct().ToList();
			this._myReportLines.Clear();
			this._myReportLines.AddRange(itemsToKeep);
		}

		public string ScrubLinksToNonExistentReports()
		{
			if (_myReportLines == null)
			{
				return "";
			}

			var warnMessage = new StringBuilder();
			// Goes from the end towards the start, so removing the item at i does not shift lines
			// that have not been visited yet.
			for (int i = this._myReportLines.Count-1; i >=0; i--)  // go backwards as we will be deleting as we go
			{
				var thisReportLine = this._myReportLines[i];
				if (thisReportLine == null)
				{
					this._myReportLines.RemoveAt(i);
					Telemetry.SubmitIssue("Had to remove a blank line from a report as it had become corrupted. The line was called: " + Name);
				}
				else if (thisReportLine.ParentReport == null)
				{
					this._myReportLines.RemoveAt(i);
					Telemetry.SubmitIssue("Had to remove the line " + thisReportLine.Name + " because it had become corrupted.");
				}
				else if (!Parent.Reports.Contains(thisReportLine.ParentReport))
				{
					this._myReportLines.RemoveAt(i);
					Telemetry.SubmitIssue("Had to remove the line " + thisReportLine.Name + " because it was on a report called :" + 
						thisReportLine.ParentReport.Title + " that no longer existed.");
				}
			}
			return warnMessage.ToString();
		}

		public void OnTimeUpdated()
        {
			this.RaisePropertyChanged("TimeAxis");
        }

        /// <summary>
        /// Takes a snapshot of the links, replaces this node's collection with an empty one, then
        /// removes each link from its origin's outgoing collection so that neither end keeps it.
        /// </summary>
        public void RemoveAllIncomingLinks()
        {
            var origIn = IncomingLinks.ToList();
            IncomingLinks = new System.Collections.ObjectModel.Collection<MMLink>();
			foreach (MMLink l in origIn)
            {
				var linkOrigin = l.Origin;
				if (linkOrigin != null)
                {
					linkOrigin.OutgoingLinks.Remove(l);
                }
            }
        }

        /// <summary>
        /// Called by a precedent after its units change; rechecks this node against the units of
        /// the primary time node. Parent must be set.
        /// </summary>
        public void OnPrecedentUnitChanged()
		{
			IUnit timeUnit = Unit.TimeUnits(Parent.TimeNode(TimeAxis.Primary));
			UnitsErrorMessage = unitsConsistent(this, timeUnit);
		}

		public void OnAddedOrRemovedFromReport()
		{
			UpdateColour();
		}

		public void OnNumberFormatForUnitUpdated()
		{
			var changeInfo = NumberFormatChanged;
			if (changeInfo != null)
			{
				changeInfo();
			}
		}

		public void OnCounterFlowUpdate()
		{
			var evtHandler = CounterflowUpdate;
			if (evtHandler != null)
			{
				evtHandler();
			}
		}

		public string NumberFormatOverride
		{
			get { return _numberFormatOverride; }
			set
			{
				this.XSet("NumberFormatOverride", ref _numberFormatOverride, value, UndoRedoNumberFormatOverride);
			}
		}

		private void UndoRedoNumberFormatOverride(string state)
		{
			_numberFormatOverride = state;
		}

		public List<string> ValidValues { get; set; }

        #region CalculateOnThisReport
		/// <summary>
		/// Decides whether this line can be computed on its report from the lines above it. It
		/// fails when the option is off, sign switching applies, there are no report lines, or the
		/// node is an input or placeholder; a subtotal always passes. Only the first report line is
		/// examined. Every precedent must appear above it on that report, without sign switching
		/// and without BEG([p]) in this formula. The schematic node's formula must use no !!BEG
		/// variable. On success, the getter records the report in CalculateOnThisReport.
		/// </summary>
		public virtual bool PutCalculationOnReport
		{
			get
			{
				if (!ModelMakerOptions.AllowSimpleCalcsReports)
				{
					return false;
				}
				if (HasSwitchSignLine)
				{
					// Arguable, but to keep things simple....
					return false;
				}
				if (this.ReportLines == null || !this.ReportLines.Any())
				{
					return false;
				}
				if (this.IsInput || this.IsPlaceholder)
				{
					return false;
				}
				if (this.IsSumOfAbove)  // Should have been caught by the above, but just in case....
				{
					return true;
				}
				foreach (var rl in this.ReportLines)
				{
					var tReport = rl.ParentReport;
					{
						if (tReport == null)
						{
							return false;
						}
						var reportItemNames = tReport.ReportLines.Select(x => x.UnNegatedName).ToList();
						int indexThisItem = reportItemNames.IndexOf(rl.UnNegatedName);

						foreach (IEquationNode p in this.Precedents)
						{
							var pRLines = p.ReportLines;
							if (pRLines==null || !pRLines.Any())  // if precedent isn't in a report, this one can't be
							{
								return false;
							}
							if (p.HasSwitchSignLine)
							{
								// Can't handle switch sign yet though in the future we could think about it
								return false;
							}
							if (this.EquationOBXInternal.Contains("BEG(" + varNameInternalFormat(p.Name) + ")"))
							{
								return false; // Not sure how to handle opening balances yet
							}
							var pReportLinesOnThis = pRLines.Where(x => x.ParentReport == tReport);
							if (pReportLinesOnThis.Any())
							{
								bool found = false;
								foreach (var pLine in pReportLinesOnThis)
								{
									int indexPItem = reportItemNames.IndexOf(pLine.UnNegatedName);
									if (indexPItem != -1 && indexPItem < indexThisItem)
									{
										found = true;
									}
								}
								if (found)
								{
									continue; // This precedent is OK to calculate on
								}
								else
								{
									return false;
								}
							}
							else
							{
								return false;  // This precedent isn't on this report
							}
						}
						if (rl.AssociatedSchematicNode !=null)
                        {
							foreach (var s in rl.AssociatedSchematicNode.VariablesUsedInEquation)
                            {
								if (s.VariableName.EndsWith("!!BEG"))
								{
									return false;
								}
							}
						}
						CalculateOnThisReport = tReport;
						return true;
					}
				}
				return false;
			}
		}

        public IReport CalculateOnThisReport { get; set; }



        #endregion CalculateOnThisReport

        /// <summary>
        /// Passes a null time unit to ExpectedUnits and assigns only a non-null result, through the
        /// full Units setter.
        /// </summary>
        public void SetUnitsToExpected()
		{
			var expected = this.ExpectedUnits(null);
			if (expected != null)
			{
				this.Units = expected;
			}
		}

		public string PivotTableLink { get; set; }
		public string ExcelNameName { get; set; }
		public ExcelNameDictionary ExcelNameNames { get; set; }

		public void RaiseShowChartRequest()
		{
			var handler = ShowChartRequested;
			if (handler != null)
			{
				handler();
			}
		}

		public virtual bool HasOpeningBalanceFlag
		{
			get
			{
				return false;
			}
		}

		public override string OpeningBalanceFlagAppliedName
		{
			get
			{
				return "";
			}
		}

		public virtual void SetAsPlaceholder()
		{
			EquationOBXInternal = "";
			// Removes incoming links from both ends, after clearing the formula.
			foreach (IMMLink link in base.GetAllIncomingLinks().ToList())
			{
				IncomingLinks.Remove((MMLink)link);
				var linkOrigin = ((MMLink)link).Origin;
				if (linkOrigin != null)
				{
					linkOrigin.OutgoingLinks.Remove((MMLink)link);
				}
			}
		}

		private string groupNameForTooltip()
		{
			if (Group == null)
			{
				return "";
			}
			return "\n Is on " + Group.FullyQualifiedName;
		}

		/// <summary>
		/// Subtotals get fixed text. Other nodes rebuild base.ToolTip on every read through
		/// resetToolTip, prefixed by the group line, which starts with a newline.
		/// </summary>
		[JsonIgnore]
		public override string ToolTip
		{
			get
			{
				if (IsSumOfAbove)
				{
					return groupNameForTooltip() + "(Sub total or total of the items above it)";
				}
				resetToolTip();
				return groupNameForTooltip() + base.ToolTip;
			}
		}

		/// <summary>
		/// The getter ignores the stored value, so only built-in time nodes are non-deletable; the
		/// setter only updates the base.
		/// </summary>
		public override bool Deletable
		{
			get
			{
				return !IsBuiltInTimeNode;
			}
			set
			{
				base.Deletable = value;
			}
		}

		/// <summary>
		/// Constant inputs never need one. Otherwise the result is true for membership of the
		/// time-and-flags group (except PeriodNumber) when time sheets are duplicated, or of a
		/// compression group when they are not. It is also true for being on a report or for having
		/// any dependent on the Primary axis.
		/// </summary>
		[JsonIgnore]
		public bool NeedsPrimaryEquivalent
		{
			get
			{
				if (IsInput && IsConstant)
				{
					return false;
				}
				IGroupNode ultPar = UltimateParentGroup;
				if (ModelMakerOptions.DuplicateTimeSheets)
				{
					if (ultPar != null && ultPar.IsTimeAndFlagsGroup && StandardName != StandardNameEnum.PeriodNumber)
					{
						return true;
					}
				}
				else if (ultPar != null && ultPar.IsCompressionGroup)
				{
					return true;
				}
				if (IsReportLineItem)
				{
					return true;
				}
				if (HasDependents)
				{
					foreach (var dep in Dependents)
					{
						if (dep.TimeAxis == TimeAxis.Primary)
						{
							return true;
						}
					}
				}
				return false;
			}
		}

		[JsonIgnore]
		public bool HasComment
		{
			get
			{
				return !string.IsNullOrWhiteSpace(Comment);
			}
		}

		public string Comment
		{
			get { return comment; }
			set
			{
				this.XSet("Comment", ref comment, value, UndoRedoComment);
			}
		}

		private void UndoRedoComment(string state)
		{
			comment = state;
		}

		[JsonIgnore]
		public bool IsSumOfAbove
		{
			get
			{
				return reportSubTotal();
			}
		}

		[JsonIgnore]
		public bool SubTotalNotSumOfAbove
		{
			get
			{
				if (ReportLines != null)
				{
					return ReportLines.Where(x => x != null && x.SubTotalNotSumOfAbove).Any();
				}
				return false;
			}
		}

		[JsonIgnore]
		public bool SumOfAboveIncludesPrevious
		{
			get
			{
				return reportSubTotal();
			}
		}

		/// <summary>
		/// Raising these two names goes through OnPropertyChanged, which refreshes IsPlaceholder
		/// and the colour.
		/// </summary>
		internal void NotifySumOfAboveChanged()
		{
			this.RaisePropertyChanged("IsSumOfAbove");
			this.RaisePropertyChanged("SumOfAboveIncludesPrevious");
		}

		public bool HasSwitchSignLine
		{
			get
			{
				return SwitchSignForReport && !IsInput;
			}
		}

		public bool SwitchSignForReport
		{
			get
			{
				if (_myReportLines == null || !_myReportLines.Any())
				{
					return false;
				}
				foreach (var rl in _myReportLines)
				{
					if (rl != null && rl.SwitchSignForReport)
					{
						return true;
					}
				}
				return false;
			}
		}

		public string StandardActualsName()
		{
			return StandardActualsName(Name);
		}

		/// <summary>
		/// The variable name, a space, then the configured actuals suffix.
		/// </summary>
		internal static string StandardActualsName(string varName)
		{
			return varName + " " + ModelMakerOptions.Instance.ActualsSuffix;
		}

		[JsonIgnore]
		public bool IsBuiltInTimeNode
		{
			get
			{
				if (Name == null)
				{
					return false;
				}
				return TimePeriod.IsBuiltInTimeVariable(this);
			}
		}

		/// <summary>
		/// Multiplies the formula by the flag: an empty formula becomes the flag reference alone,
		/// and otherwise the result is flag*(old formula). Parent must be set, and the method
		/// always returns true.
		/// </summary>
		public virtual bool ApplyFlag(IEquationNode FlagToApply, IEquationNode PeriodNumber = null)
		{
			if (string.IsNullOrEmpty(_equationOBXInternal))
			{
				EquationOBXInternal = NodeFactory.Instance.varNameInternalFormat(FlagToApply.Name);
			}
			else
			{
				string newEquation = NodeFactory.Instance.varNameInternalFormat(FlagToApply.Name) + "*(" + _equationOBXInternal + ")";
				EquationOBXInternal = newEquation;
			}
			Parent.OnSelectedEquationFormulaUpdated();
			DiagramValidator.EquationConsistentWithDiagram(this);
			return true;
		}

		[JsonIgnore]
		public string VarNameInEquationFormat
		{
			get
			{
				return varNameInternalFormat(Name);
			}
		}

		[JsonIgnore]
		public virtual bool IsBalance
		{
			get
			{
				return IsBalanceButNotCorkscrew || this is IStockNode;
			}
		}

		/// <summary>
		/// Handled names return without calling the base, so base handling never sees Comment,
		/// EquationOBXInternal, IsSumOfAbove, SumOfAboveIncludesPrevious or HasPrecedents. The
		/// EquationOBXInternal case is the path by which a formula change reaches
		/// OnEquationDisplayedChanged.
		/// </summary>
		protected override void OnPropertyChanged(string propertyName)
		{
			switch (propertyName ?? "")
			{
				case "Comment":
					this.RaisePropertyChanged("HasComment");
					return;
				case "EquationOBXInternal":
					OnEquationDisplayedChanged(_equationOBXInternal);
					return;
				case "IsSumOfAbove":
				case "SumOfAboveIncludesPrevious":
					this.RaisePropertyChanged("IsPlaceholder");
					UpdateColour();
					return;
				case "HasPrecedents":
					this.RaisePropertyChanged("IsInput");
					return;
				default:
					base.OnPropertyChanged(propertyName);
					return;
			}
		}

		/// <summary>
		/// HasPrecedents is raised first, and OnPropertyChanged turns it into an IsInput
		/// notification.
		/// </summary>
		protected override void OnIncomingLinksCollectionChanged()
		{
			this.RaisePropertyChanged("HasPrecedents");
			base.OnIncomingLinksCollectionChanged();
		}

		protected override void OnOutgoingLinksCollectionChanged()
		{
			this.RaisePropertyChanged("HasDependents");
			base.OnOutgoingLinksCollectionChanged();
		}

		public bool HasMultipleInputValues()
		{
			return _multipleInputValuesAsDictionary != null && _multipleInputValuesAsDictionary.Any();
		}

		public bool HasMultipleInputValues(MMElements elemComb)
		{
			return _multipleInputValuesAsDictionary != null && _multipleInputValuesAsDictionary.ContainsKey(elemComb);
		}

		/// <summary>
		/// The getter builds a new list on each read, so editing that list does not change the
		/// node; the setter rebuilds the dictionary from scratch. A duplicate key makes Add throw.
		/// The exception is swallowed while updates are paused, leaving a partly filled dictionary,
		/// and rethrown otherwise.
		/// </summary>
		[SuppressMessage("Usage", "CA2227:Collection properties should be read only",
			Justification = "<JSON HACK to avoid issues with serializing dictionaries>")]
		public List<DimensionedArrayValues> MultipleInputValues
		{
			get
			{
				if (_multipleInputValuesAsDictionary == null)
				{
					return null;
				}
				var result = new List<DimensionedArrayValues>();
				foreach (KeyValuePair<MMElements, object[]> kvPair in _multipleInputValuesAsDictionary)
				{
					result.Add(new DimensionedArrayValues(kvPair.Key, kvPair.Value));
				}
				return result;
			}
			set
			{
				try
				{
					if (value == null)
					{
						_multipleInputValuesAsDictionary = null;
					}
					else
					{
						_multipleInputValuesAsDictionary = new Dictionary<MMElements, object[]>();
						foreach (var arrayValues in value)
						{
							_multipleInputValuesAsDictionary.Add(arrayValues.Elements, arrayValues.Values.ToArray());
						}
					}
				}
				catch (Exception)
				{
					if (!UIGlobals.PauseUpdates)
					{
						throw;
					}
				}
			}
		}

		/// <summary>
		/// Throws when there are no array values. A null key returns the first entry in dictionary
		/// order, and an empty dictionary then throws from First. An unknown key returns a
		/// one-element array holding null.
		/// </summary>
		public object[] GetMultipleInputValues(MMElements elemComb = null)
		{
			if (_multipleInputValuesAsDictionary == null)
			{
				throw new InvalidOperationException();
			}
			if (elemComb == null)
			{
				return _multipleInputValuesAsDictionary.First().Value;
			}
			if (_multipleInputValuesAsDictionary.ContainsKey(elemComb))
			{
				return _multipleInputValuesAsDictionary[elemComb];
			}
			return emptyObjList();
		}

		private static object[] emptyObjList()
		{
			return new object[1];
		}

		/// <summary>
		/// A null key stands for the empty element combination.
		/// </summary>
		public void RemoveMultipleInputValues(MMElements elemComb, bool ignoreIfMissing)
		{
			if (_multipleInputValuesAsDictionary == null)
			{
				if (ignoreIfMissing)
				{
					Telemetry.SubmitIssue("Tried to remove multiple input values but there weren't any. Ignored.");
					return;
				}
				throw new InvalidOperationException(Name + " does not have multiple input values");
			}
			if (elemComb == null)
			{
				elemComb = new MMElements();
			}
			if (_multipleInputValuesAsDictionary.ContainsKey(elemComb))
			{
				_multipleInputValuesAsDictionary.Remove(elemComb);
				return;
			}
			if (!ignoreIfMissing)
			{
				throw new InvalidOperationException(Name + " does not have multiple input values for " + elemComb.ToString());
			}
		}

		public bool Is2DArray { get; private set; }

		/// <summary>
		/// On first use, the dictionary is seeded with the current formula text as a one-value
		/// array, under the empty combination or under every dimension combination; all entries
		/// share that same array. A null key then replaces everything with one undimensioned entry
		/// and rewrites the formula as a braced list, so {1, "a"} gives "{1,a}". A real key
		/// replaces that entry, sets Is2DArray and sets the formula to "{2D array of values}".
		/// </summary>
		public void AddMultipleInputValues(MMElements elemComb, object[] value)
		{
			if (_multipleInputValuesAsDictionary == null)
			{
				// The seed array is assigned to every combination, so all seeded entries point at
				// one shared array.
				var currentValue = new object[1];
				currentValue[0] = _equationOBXInternal;
				_multipleInputValuesAsDictionary = new Dictionary<MMElements, object[]>();
				if (Dimensions == null || !Dimensions.Any())
				{
					_multipleInputValuesAsDictionary.Add(new MMElements(), currentValue);
				}
				else
				{
					foreach (MMElements combination in Dimensions.AllCombinations())
					{
						_multipleInputValuesAsDictionary.Add(combination, currentValue);
					}
				}
			}
			if (elemComb == null)
			{
				_multipleInputValuesAsDictionary = new Dictionary<MMElements, object[]>
				{
					{ new MMElements(), value }
				};
				EquationOBXInternal = convertToArrayEquation(value);
				Is2DArray = false;
				resetToolTip();
				return;
			}
			if (_multipleInputValuesAsDictionary.ContainsKey(elemComb))
			{
				_multipleInputValuesAsDictionary.Remove(elemComb);
			}
			_multipleInputValuesAsDictionary.Add(elemComb, value);
			Is2DArray = true;
			EquationOBXInternal = "{2D array of values}";
		}

		/// <summary>
		/// Joins the values with commas inside braces. Doubles are formatted with the invariant
		/// culture, so the decimal point is '.', and null becomes empty text. For example, {2.5,
		/// null, 3} gives "{2.5,,3}". An empty array makes Last throw.
		/// </summary>
		private static string convertToArrayEquation(object[] value)
		{
			StringBuilder result = new StringBuilder();
			result.Append("{");
			for (int i = 0, loopTo = value.Length - 2; i <= loopTo; i++)
			{
				result.Append(processArrayValue(value[i]));
				result.Append(",");
			}
			result.Append(processArrayValue(value.Last()));
			result.Append("}");
			return result.ToString();
		}

		private static string processArrayValue(object v)
		{
			if (v == null)
			{
				return "";
			}
			if (v is double)
			{
				return ((double)v).ToString(System.Globalization.CultureInfo.InvariantCulture);
			}
			return v.ToString();
		}

		/// <summary>
		/// Uses only the first value of each entry, in dictionary order, so the list has one item
		/// per element combination.
		/// </summary>
		private static string convertToArrayEquation(Dictionary<MMElements, object[]> value)
		{
			StringBuilder result = new StringBuilder();
			result.Append("{");
			for (int i = 0, loopTo = value.Count - 2; i <= loopTo; i++)
			{
				result.Append(valueAsString(value.ElementAt(i)));
				result.Append(",");
			}
			result.Append(valueAsString(value.Last()));
			result.Append("}");
			return result.ToString();
		}

		private static string valueAsString(KeyValuePair<MMElements, object[]> keyValuePair)
		{
			var values = keyValuePair.Value;
			if (values == null || values[0] == null)
			{
				return "";
			}
			return processArrayValue(values[0]);
		}

		/// <summary>
		/// In both branches, the final assignment replaces whatever formula AddMultipleInputValues
		/// set, including the 2D text. A single value is wrapped in a one-element array, and the
		/// formula is rebuilt from the first value of every entry. The new formula is braced, so
		/// OnEquationDisplayedChanged does not clear the arrays just added.
		/// </summary>
		public void AddMultipleInputValue(MMElements elemComb, object value)
		{
			if (Information.IsArray(value))
			{
				var arrayValues = (object[])value;
				AddMultipleInputValues(elemComb, arrayValues);
				EquationOBXInternal = convertToArrayEquation(arrayValues);
				return;
			}
			var singleValue = new object[1];
			singleValue[0] = value;
			AddMultipleInputValues(elemComb, singleValue);
			EquationOBXInternal = convertToArrayEquation(_multipleInputValuesAsDictionary);
		}

		/// <summary>
		/// Compares the unit text in lower case: true for "discount" units, or for "factor" units
		/// on a node whose upper-cased name contains DISCOUNT.
		/// </summary>
		[JsonIgnore]
		public bool IsDiscount
		{
			get
			{
				if (this.Units == null)
				{
					return false;
				}
				string unitText = this.Units.ExternalRepresentation.ToLower();
				return unitText == "discount" || (unitText == "factor" && Name.ToUpper().Contains("DISCOUNT"));
			}
		}

		/// <summary>
		/// True for "factor" units or any unit text containing "index", compared in lower case.
		/// </summary>
		[JsonIgnore]
		public bool IsIndex
		{
			get
			{
				if (this.Units == null)
				{
					return false;
				}
				string unitText = this.Units.ExternalRepresentation.ToLower();
				if (unitText == "index" || unitText == "factor" || unitText.Contains("index"))
				{
					return true;
				}
				return false;
			}
		}

		[JsonIgnore]
		public bool IsFlag
		{
			get
			{
				if (this.Units == null)
				{
					return false;
				}
				return this.Units.IsFlag;
			}
		}

		[JsonIgnore]
		public bool IsHeader
		{
			get
			{
				if (Group == null)
				{
					return false;
				}
				return Group.IsHeaderGroup;
			}
		}
	}
}
