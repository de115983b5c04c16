/*
 * A report row that stands in for a schematic equation node. Nearly all of its properties, methods
 * and events are passed straight to AssociatedSchematicNode, while the line keeps its own report
 * state: id, parent report, preferred name, sign switch, format name and colour, heading level,
 * selection, sum-of-above flags and Excel cell links. The AssociatedSchematicNode setter is the
 * hub. It keeps the node's ReportLines list in step with this line, moves the PropertyChanged
 * subscription, and records the change as one undo composite. Changes raised by the node are then
 * re-raised from the line, so bindings to the line refresh. Most forwarding members use the node
 * with no null check, so a node must be attached before they are used.
 */
using ExternalLinks;
using GalaSoft.MvvmLight;
using Microsoft.VisualBasic;
using Microsoft.Win32;
using ModelMaker.Code.GUI.InputDictionary;
using ModelMaker.Undo;
using FenbeRo;
using Newtonsoft.Json;
using SpreadsheetGear;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Net.NetworkInformation;
using System.Runtime.CompilerServices;
using System.Xml.Linq;
using UINext.Compatibility;
using UINext.Helpers;
using UndoableStateMemento;
using static ModelMaker.Node;
using static ModelMaker.ReportBase;
using static FenbeRo.IEquationNode;

namespace ModelMaker
{
	/// <summary>
	/// A line has no links, equation or units of its own; it reads and writes those on the attached
	/// node and adds report-only formatting, naming and sign handling on top.
	/// </summary>
	public class ReportLine : Node, IEquationNode, IReportLine
	{
		
		string _id;
		/// <summary>
		/// Default for lines made by the parameterless constructor. The two-argument constructor
		/// sets it to false after attaching the node.
		/// </summary>
		bool _sumOfAboveIncludesPreviousTotal = true;
		IReport _parent;
		IEquationNode _associatedSchematicNode;
		bool _calculatedAsSumOfAbove;
		string _preferredName;
		bool _selected;
		/// <summary>
		/// When true, Name and PreferredName are shown in negated form while the node keeps the
		/// unnegated name.
		/// </summary>
		bool _switchSignForReport;
		/// <summary>
		/// Re-entry guard between the PreferredName and Name setters.
		/// </summary>
		bool updatingName = false;

		/// <summary>
		/// Reads give null when no node is attached, and writes are dropped in that case. The
		/// collections belong to the node, so a change made here is a change to the node.
		/// </summary>
		[JsonIgnore]
		public override ICollection<MMLink> IncomingLinks
		{
			get
			{
				if (AssociatedSchematicNode == null) return null;
				return (AssociatedSchematicNode as Node).IncomingLinks;
			}
			set
			{
				var sch = AssociatedSchematicNode as Node; if (sch != null) sch.IncomingLinks = value;
			}
		}

		[JsonIgnore]
		public override ICollection<MMLink> OutgoingLinks
		{
			get
			{
				if (AssociatedSchematicNode == null) return null;
				return (AssociatedSchematicNode as Node).OutgoingLinks;
			}
			set 
			{
				var sch = AssociatedSchematicNode as Node; if (sch != null) sch.OutgoingLinks = value;
			}
		}

		public void SetUnitsToExpected()
		{
			AssociatedSchematicNode?.SetUnitsToExpected();
		}

		/// <summary>
		/// True when ReportFormatName ends with "TOTAL", ignoring case because of ToUpper. For
		/// example, "SubTotal" becomes "SUBTOTAL" and gives true, while "Totals" gives false. It
		/// gives false when no format name is set.
		/// </summary>
		[JsonIgnore]
		public bool SubTotalNotSumOfAbove 
		{
			get 
			{ 
				return !string.IsNullOrEmpty(_reportFormatName) && _reportFormatName.ToUpper().EndsWith("TOTAL");
			}
		}

		[JsonIgnore]
		public IEquationNode ActualsInput { get; set; }

		/// <summary>
		/// Reading does not throw when no node is attached. It reports a telemetry issue, unless
		/// updates are paused or a JSON export is running, and then returns null.
		/// </summary>
		public virtual IEquationNode AssociatedSchematicNode
		{
			get 
			{
				if (_associatedSchematicNode == null && !UIGlobals.PauseUpdates && !UIGlobals.ExportingToJSon)
				{
					Telemetry.SubmitIssue("Could Not find the schematic node",this);
				}
				return _associatedSchematicNode; 
			}
			// The setter does its work in this order: detach from the old node, store the new
			// value through XSet with an undo callback, then register with the new node. The old
			// node has to be released first, because XSet overwrites the field that holds it.
			set
			{
				// Clearing the link keeps the old node's name in LastNameUsed, so the line still
				// has something to call itself.
				if (value == null && _associatedSchematicNode != null)
				{
					LastNameUsed = _associatedSchematicNode.Name;
				}

				// The push and pop are skipped while updates are paused, so bulk loads do not
				// leave undo steps behind.
				if (!UIGlobals.PauseUpdates) UndoManager.Instance.PushComposite("AssociatedSchematicNode");
				if(_associatedSchematicNode!=null)
				{
					_associatedSchematicNode.ReportLines.Remove(this);
					_associatedSchematicNode.PropertyChanged-=AssociatedSchematicNodePropertyChanged;
				}
				bool changed = this.XSet(nameof(AssociatedSchematicNode), ref _associatedSchematicNode, value, a => UndoRedoAssociatedSchematicNode(a), null);//not calling XSetUNDO since already in a Composite.
				if (value!=null)
				{
					// The Contains check stops the line from appearing twice when it is
					// re-attached to a node that already lists it.
					if (!_associatedSchematicNode.ReportLines.Contains(this))
					{
						_associatedSchematicNode.ReportLines.Add(this);
					}
					_associatedSchematicNode.PropertyChanged += AssociatedSchematicNodePropertyChanged;

				}
				// Nearly every property of the line forwards to the node, so after a swap any of
				// them may have changed, and all are announced together.
				if (changed && !UIGlobals.PauseUpdates) UINext.Helpers.ObservableObjectExtensions.RaiseAllPropertyChanged(this);
				if (!UIGlobals.PauseUpdates) UndoManager.Instance.PopComposite(false);
			}
		}
		/// <summary>
		/// This forwarding block uses the field, not the property. With no node attached these
		/// calls throw a NullReferenceException and send no telemetry.
		/// </summary>
		public bool HasMultipleInputValues(MMElements elemComb)
		{
			return _associatedSchematicNode.HasMultipleInputValues(elemComb);
		}
		public void HACK_ForceDistinctReportLines()
		{
			_associatedSchematicNode.HACK_ForceDistinctReportLines();
		}
		public IUnit ExpectedUnits(IUnit timeUnit)
		{
			return _associatedSchematicNode.ExpectedUnits(timeUnit);
		}
		public IList<IComponentLibraryItem> ContextMenuList()
		{
			return _associatedSchematicNode.ContextMenuList();
		}
		public void AddMultipleInputValues(MMElements elemComb, object[] value)
		{
			_associatedSchematicNode.AddMultipleInputValues(elemComb, value);
		}
		public void AddMultipleInputValue(MMElements elemComb, object value)
		{
			_associatedSchematicNode.AddMultipleInputValue(elemComb, value);
		}
		public void RemoveMultipleInputValues(MMElements elemComb, bool ignoreMissing)
		{
			_associatedSchematicNode.RemoveMultipleInputValues(elemComb, ignoreMissing);
		}
		public override void MoveToGroup(IGroupNode destinationGroup)
		{
			_associatedSchematicNode.MoveToGroup(destinationGroup);
		}
		public void RaiseShowChartRequest()
		{
			_associatedSchematicNode.RaiseShowChartRequest();
		}
		public void RemoveIncomingLink(IMMLink mmLink)
		{
			_associatedSchematicNode.RemoveIncomingLink(mmLink);
		}
		public void RemoveOutgoingLink(IMMLink tLink)
		{
			_associatedSchematicNode.RemoveOutgoingLink(tLink);
		}
		public string ScrubLinksToNonExistentReports()
		{
			return _associatedSchematicNode.ScrubLinksToNonExistentReports();
		}
		/// <summary>
		/// This call goes through the property, so a missing node is reported to telemetry before
		/// the call fails.
		/// </summary>
		public void MakeConsistentWithDiagram()
		{
			AssociatedSchematicNode.MakeConsistentWithDiagram();
		}

		/// <summary>
		/// Reads give an empty string when no node is attached. Writes throw
		/// InvalidOperationException instead, with the preferred name in the message.
		/// </summary>
		[JsonIgnore]
		public string PivotTableLink
		{
			get
			{
				 if(_associatedSchematicNode == null)
				{
					return "";
				}
				else
				{
					return _associatedSchematicNode.PivotTableLink;
				}
			}
			set
			{
				if (_associatedSchematicNode == null)
				{ throw new InvalidOperationException("The report line " + PreferredName + " is not linked to any calculations"); }
				else
				{ _associatedSchematicNode.PivotTableLink = value; }		
			}
		}
		
		[JsonIgnore]
		public bool IsCheck
		{ get { return _associatedSchematicNode.IsCheck; }}

		public IEnumerable<IEquationNode> UltimatePrecedents(bool inputsOnly)
		{
			return AssociatedSchematicNode.UltimatePrecedents(inputsOnly);
		}

		[JsonIgnore]
		public string EquationLocal
		{
			get { return AssociatedSchematicNode.EquationLocal; }
			set { AssociatedSchematicNode.EquationLocal = value; }
		}
		[JsonIgnore]
		public string EquationOBXInternal
		{
			get { return AssociatedSchematicNode.EquationOBXInternal; }
			set { AssociatedSchematicNode.EquationOBXInternal = value; }
		}

		[JsonIgnore]
		public StandardNameEnum StandardName
		{
			get { return AssociatedSchematicNode.StandardName; }
			set { AssociatedSchematicNode.StandardName = value; }
		}

		[JsonIgnore]   
		public bool IsStandardNode
		{
			get { return AssociatedSchematicNode.IsStandardNode; }
		}

		[JsonIgnore]   
		public string WarnMessage
		{
			get { return AssociatedSchematicNode.WarnMessage; }
			set { AssociatedSchematicNode.WarnMessage = value; }
		}

		[JsonIgnore]   
		public virtual bool HasSwitchSignLine 
		{
			get { return _associatedSchematicNode.HasSwitchSignLine; }
		}

		[JsonIgnore]
		public virtual bool HasUnits
		{
			get { return _associatedSchematicNode.HasUnits; }
		}

		[JsonIgnore]
		public string OpeningBalanceFlagAppliedName 
		{
			get { return _associatedSchematicNode.OpeningBalanceFlagAppliedName; }
		}

		[JsonIgnore]   
		public virtual bool UnitsValid
		{
			get { return _associatedSchematicNode.UnitsValid; }
		}

		/// <summary>
		/// Effectively read-only: reads give an empty string with no node, and any write throws.
		/// </summary>
		[JsonIgnore]   
		public string UnitsErrorMessage
		{
			get 
			{ 
				if(_associatedSchematicNode == null){return "";}
				else{return _associatedSchematicNode.UnitsErrorMessage;}	
				}
			set { throw new InvalidOperationException(); }
		}

		[JsonIgnore]   
		public virtual bool NonPrimaryInput 
		{
			get { return _associatedSchematicNode.NonPrimaryInput; }
			set { _associatedSchematicNode.NonPrimaryInput = value; }
		}

		[JsonIgnore]   
		public virtual string NumberFormatOverride
		{
			get { return _associatedSchematicNode.NumberFormatOverride; }
			set { _associatedSchematicNode.NumberFormatOverride = value; }
		}

		[JsonIgnore]   
		public virtual bool HasOpeningBalanceFlag 
		{
			get { return _associatedSchematicNode.HasOpeningBalanceFlag; }
		}

		[JsonIgnore]   
		public virtual bool IsDiscount 
		{
			get { return _associatedSchematicNode.IsDiscount; }
		}

		[JsonIgnore]   
		public virtual bool IsPlaceholder 
		{
			get { return _associatedSchematicNode.IsPlaceholder;}
		}

		[JsonIgnore]   
		public virtual bool IgnoreUnitIssues 
		{
			get { return _associatedSchematicNode.IgnoreUnitIssues; }
			set { _associatedSchematicNode.IgnoreUnitIssues = value; }
		}

		[JsonIgnore]   
		public List<string> MostRecentExpectedUnitErrors 
		{
			get { return _associatedSchematicNode.MostRecentExpectedUnitErrors; }
		}

		public virtual bool HasMultipleInputValues()
		{
			return AssociatedSchematicNode.HasMultipleInputValues();
		}

		[JsonIgnore]   
		public virtual bool IsInput 
		{
			get { return AssociatedSchematicNode.IsInput; }
		}

		[JsonIgnore]   
		public virtual bool IsOpeningBalance 
		{
			get { return AssociatedSchematicNode.IsOpeningBalance; }
			set { AssociatedSchematicNode.IsOpeningBalance = value; }
		}

		[JsonIgnore]   
		public virtual bool IsBalance 
		{
			get { return AssociatedSchematicNode.IsBalance; }
		}

[JsonIgnore]   
		public virtual IList<IExternalDataLink> ExternalLinks 
		{
			get { return _associatedSchematicNode.ExternalLinks; }
			set { _associatedSchematicNode.ExternalLinks = value; }
		}
		
		[JsonIgnore]   
		public virtual bool HasExternalLinks 
		{
			get { return _associatedSchematicNode.HasExternalLinks; }
		}

		[JsonIgnore]   
		public virtual bool IsDate 
		{
			get { return _associatedSchematicNode.IsDate; }
		}
		
		[JsonIgnore]   
		public IGroupNode Group
		{
			get { return _associatedSchematicNode.Group; }
			internal set { _associatedSchematicNode.Group = value; }
		}

		[JsonIgnore]
		public virtual string VarNameInEquationFormat
		{get{return _associatedSchematicNode.VarNameInEquationFormat;}}

		[JsonIgnore]
		public virtual string EquationToParse 
		{get{return _associatedSchematicNode.EquationToParse;}}

		

		[JsonIgnore]
		public virtual bool IsBuiltInTimeNode 
		{get{return _associatedSchematicNode.IsBuiltInTimeNode;}}

		/// <summary>
		/// Not JsonIgnore, so unlike the forwarded members this value is kept with the line itself.
		/// </summary>
		public virtual bool SumOfAboveIncludesPreviousTotal
		{
			get { return _sumOfAboveIncludesPreviousTotal; }
			set { _sumOfAboveIncludesPreviousTotal = value; }
		}

		[JsonIgnore]
		public virtual TimeAxis TimeAxis 
		{
			get { return _associatedSchematicNode.TimeAxis; }
		}
		
		public void ResetUniqueID()
		{
			AssociatedSchematicNode.ResetUniqueID();
		}

		public override IEnumerable<IMMLink> GetAllIncomingLinks()
		{
			return AssociatedSchematicNode.GetAllIncomingLinks();
		}
		public override IEnumerable<IMMLink> GetAllOutgoingLinks()
		{
			return AssociatedSchematicNode.GetAllOutgoingLinks();
		}

		public virtual IEnumerable<IEquationNode> AddPrecedents(int NumberOfPrecedents, bool asBalances)
		{
			return AssociatedSchematicNode.AddPrecedents(NumberOfPrecedents, asBalances);
		}

		public virtual IEnumerable<IEquationNode> AddDependents(int numberToAdd, bool asBalances)
		{
			return AssociatedSchematicNode.AddDependents(numberToAdd, asBalances);
		}

		public virtual object[] GetMultipleInputValues(MMElements elemComb)
		{
			return AssociatedSchematicNode.GetMultipleInputValues(elemComb);
		}

		public virtual bool ApplyFlag(IEquationNode FlagToApply, IEquationNode PeriodNumber = null)
		{
			return AssociatedSchematicNode.ApplyFlag(FlagToApply, PeriodNumber);
		}

		[JsonIgnore]
		public virtual bool EquationValid
		{ get { return AssociatedSchematicNode.EquationValid; } }
		[JsonIgnore]
		public virtual bool EquationConsistentWithDiagram
		{ get { return AssociatedSchematicNode.EquationConsistentWithDiagram; } }
		[JsonIgnore]
		public virtual List<string> InPrecedentsButNotInEquation
		{ get { return AssociatedSchematicNode.InPrecedentsButNotInEquation; } }

		[JsonIgnore]
		public virtual List<string> InEquationButNotInPrecedents 
		{ get { return AssociatedSchematicNode.InEquationButNotInPrecedents; } }

		[JsonIgnore]
		public virtual MMDimensions Dimensions 
		{
			get { return AssociatedSchematicNode.Dimensions; }
			set { AssociatedSchematicNode.Dimensions = value; }
		}

		/// <summary>
		/// The setter does nothing; whether a line has dimensions depends only on the node's
		/// Dimensions.
		/// </summary>
		[JsonIgnore]
		public virtual bool HasDimensions 
		{  
			get { return AssociatedSchematicNode.HasDimensions; }
			set { }
		}
		
		/// <summary>
		/// Reads are null-safe and give false with no node, but writes still need a node.
		/// </summary>
		[JsonIgnore]
		public virtual bool IsConstant 
		{
			get { return AssociatedSchematicNode == null ? false : AssociatedSchematicNode.IsConstant; }
			set { AssociatedSchematicNode.IsConstant = value; }
		}

		[JsonIgnore]
		public virtual double Max 
		{
			get { return AssociatedSchematicNode.Max; }
			set { AssociatedSchematicNode.Max = value; }
		}

		[JsonIgnore]
		public virtual double Min 
		{
			get { return AssociatedSchematicNode.Min; }
			set { AssociatedSchematicNode.Min = value; }
		}

		[JsonIgnore]
		public virtual List<IEquationNode> Precedents 
		{ get { return AssociatedSchematicNode.Precedents; } }

		[JsonIgnore]
		public virtual List<IEquationNode> VariablesThatMustBeInEquation 
		{ get { return AssociatedSchematicNode.VariablesThatMustBeInEquation; } }

		[JsonIgnore]
		public virtual List<IEquationNode> VariablesThatCanBeInEquation
		{ get { return AssociatedSchematicNode.VariablesThatCanBeInEquation; } }

		[JsonIgnore]
		public virtual List<IEquationNode> Dependents 
		{ get { return AssociatedSchematicNode.Dependents; } }

		[JsonIgnore]
		public virtual IUnit Units 
		{
			get { return AssociatedSchematicNode.Units; }
			set 
			{ 
				AssociatedSchematicNode.Units = value; 
			}
		}

		[JsonIgnore]
		public bool IsBeingEdited
		{
			get {return AssociatedSchematicNode.IsBeingEdited;}
			set {AssociatedSchematicNode.IsBeingEdited = value;}		
		}

		[JsonIgnore]
		public virtual bool IsEditable
		{
			get { return AssociatedSchematicNode.IsEditable; }
			set { AssociatedSchematicNode.IsEditable = value; }
		}

		public virtual void SetAsPlaceholder()
		{
			AssociatedSchematicNode.SetAsPlaceholder();
		}

		[JsonIgnore]
		public override string ToolTip
		{
			get
			{
				if (AssociatedSchematicNode == null) return "";
				return AssociatedSchematicNode.ToolTip; 
				}
			set
			{
				AssociatedSchematicNode.ToolTip = value;	
				}
		}

		[JsonIgnore]
		public virtual bool HasComment 
		{
			get { return AssociatedSchematicNode.HasComment; }
		}

		[JsonIgnore]   
		public virtual string Comment 
		{
			get { return AssociatedSchematicNode.Comment; }
			set { AssociatedSchematicNode.Comment = value; }
		}

		[JsonIgnore]   
		public virtual bool HasPrecedents 
		{
			get { return AssociatedSchematicNode.HasPrecedents; }
		}

		[JsonIgnore]
		public virtual ListOfVariableNamesAndTypes VariablesUsedInEquation 
		{ get { return AssociatedSchematicNode.VariablesUsedInEquation; } }

		[JsonIgnore]
		public virtual bool IsBalanceButNotCorkscrew
		{ get { return AssociatedSchematicNode.IsBalanceButNotCorkscrew; } }

		
		/// <summary>
		/// The members from here on return fixed answers, since a report line is never a header,
		/// flag, index or top-level node. ReportLines builds a new empty list on each read, so
		/// anything added to it is lost.
		/// </summary>
		[JsonIgnore]
		public bool IsReportHeader
		{get{return false;}}

		[JsonIgnore]
		public bool IsReportSubHeader
		{get{return false;}}

		[JsonIgnore]
		public IList<IReportLine> ReportLines{get{return new List<IReportLine>();}}

		[JsonIgnore]
		public override bool IsTopLevelNode
		{get{return false;}}

		[JsonIgnore]
		public bool IsHeader
		{get{return false;}}

		[JsonIgnore]
		public bool NeedsPrimaryEquivalent
		{get{return false;}}

		/// <summary>
		/// A line is never treated as a copy of another node. The explicit indexer for
		/// IEquationNode goes to this method.
		/// </summary>
		public bool get_IsCopyOf(IEquationNode original)
		{return false;}
		bool IEquationNode.this[IEquationNode original] => get_IsCopyOf(original);

		[JsonIgnore]
		public bool HasDependents
		{get{return false;}}

		[JsonIgnore]
		public bool IsFlag
		{get{return false;}}

		[JsonIgnore]
		public bool IsIndex
		{get{return false;}}

		[JsonIgnore]
		public bool IsReportLineItem
		{get{return true;}}


        /// <summary>
        /// Undo/redo callback for the node swap. It restores the field and moves the
        /// PropertyChanged subscription but does not change the nodes' ReportLines lists. It then
        /// raises every property, as the setter does.
        /// </summary>
        void UndoRedoAssociatedSchematicNode(IEquationNode state)
		{
			if(_associatedSchematicNode!=null)
			{
				_associatedSchematicNode.PropertyChanged-=AssociatedSchematicNodePropertyChanged;
			}
			_associatedSchematicNode = state;
			if (_associatedSchematicNode != null)
			{
				_associatedSchematicNode.PropertyChanged += AssociatedSchematicNodePropertyChanged;
			}
			UINext.Helpers.ObservableObjectExtensions.RaiseAllPropertyChanged(this);
		}

		/// <summary>
		/// This is the selection state of the row itself, separate from AssociatedNodeSelected,
		/// which acts on the node in its diagram.
		/// </summary>
		[JsonIgnore]
		public override bool Selected
		{
			get { return _selected; }
			set { this.XSet("Selected", ref _selected, value); }
		}
		[JsonIgnore]
		public bool AssociatedNodeSelected
		{
			get { return AssociatedSchematicNode.Selected; }
			// When the requested state differs, this clears the whole selection of the node's
			// parent and selects only this node, and when selecting it scrolls to the node. A node
			// with no parent gets an alert and is left unchanged. The Selection collection must
			// really be a Collection<INode> for the cast to work.
			set
			{
				var node = this.AssociatedSchematicNode;
				if (node == null)
				{
					Telemetry.SubmitIssue("Could not find the associated schematic node", this);
					return;
				}
				if (node.Selected != value)
				{
					if (node.Parent == null)
					{
						Messaging.ShowAlert("The calculation for "+node.Name+" was not in the expected place. We suggest running validation (Shift+F9) now to correct this.");
						return;
					}

					((Collection<INode>)node.Parent.Selection).Clear();
					node.Selected = value;
					if (value)
					{
						ProjectReportHandler.Instance.ShowNode(node);
					}
				}
			}
		}

		/// <summary>
		/// Gives "unknown" with no node. Otherwise it gives the node's name, negated when
		/// SwitchSignForReport is set.
		/// </summary>
		[JsonIgnore]
		public override string Name 
		{
			get 
			{
				if (AssociatedSchematicNode == null) return "unknown";
				if (_switchSignForReport) return AssociatedSchematicNode.Name.GetNegatedName();
				return AssociatedSchematicNode.Name;
			}
			// A negated name sets the sign switch, and the node receives only the unnegated form.
			// HasDefaultName is cleared even when no node is attached.
			set 
			{
				if (AssociatedSchematicNode != null) 
				{
					// This is read before anything changes, because both the sign switch and the
					// node's new name alter UnNegatedName, which HasPreferredName compares
					// against.
					var updatePreferredName = !HasPreferredName;
					SwitchSignForReport = value.IsNameNegated();
					AssociatedSchematicNode.Name = value.GetUnnegatedName();
					if (updatePreferredName) PreferredName = value;
				}
				HasDefaultName = false;
			}
		}

		[JsonIgnore]
		public string UnNegatedName
		{
			get { return Name.GetUnnegatedName(); }
		}
		[JsonIgnore]
		public string UnNegatedPreferredName
		{
			get { return PreferredName.GetUnnegatedName();}
		}

		public string LastNameUsed { get; set; }

		/// <summary>
		/// Both Name and PreferredName depend on this flag in their getters, so changes are raised
		/// for both of them.
		/// </summary>
		public virtual bool SwitchSignForReport
		{
			get { return _switchSignForReport; }
			set 
			{ 
				this.XSet("SwitchSignForReport", ref _switchSignForReport, value);
				this.RaisePropertyChanged("Name");
				this.RaisePropertyChanged("PreferredName");
			}
		}

		
		[JsonIgnore]
		public bool HasPreferredName 
		{
			get 
			{
				// True only when a stored preferred name exists, differs from the current
				// unnegated name, and the line has not been marked as still carrying a default
				// name.
				return !(string.IsNullOrEmpty(_preferredName) || _preferredName == UnNegatedName) && !HasDefaultName;
			}
		}

		internal bool HasDefaultName
		{
			get;set;
		}

		/// <summary>
		/// The preferred name is stored unnegated. The getter adds negation from the sign switch,
		/// and falls back to Name, which is already negated, when nothing is stored.
		/// </summary>
		public string PreferredName
		{
			get
			{
				if (string.IsNullOrWhiteSpace(_preferredName))
					return Name;
				if (_switchSignForReport)
					return _preferredName.GetNegatedName();
				return  _preferredName;

			}
			set
			{
				// Trace with HasDefaultName true: the setter sets updatingName and calls Name.
				// HasPreferredName is false, so the Name setter assigns PreferredName again, and
				// this guard returns at once. The Name setter then clears HasDefaultName.
				if (updatingName) 
					return;

				_preferredName =value.GetUnnegatedName();
				if (HasDefaultName)
				{
					updatingName = true;
					Name = value;
					updatingName = false;
				}
				this.RaisePropertyChanged("PreferredName");
			}
		}

		/// <summary>
		/// The value from the constructor is kept only in memory, because this property is
		/// JsonIgnore.
		/// </summary>
		[JsonIgnore]
		public string UniqueID
		{
			get { return _id; }
			set
			{
				_id = value;
			}
		}

		/// <summary>
		/// Leaves the line with no id, parent report or node, and with
		/// SumOfAboveIncludesPreviousTotal true.
		/// </summary>
		public ReportLine()
		{
			
		}

		/// <summary>
		/// The node is assigned through the property, so the line is added to the node's
		/// ReportLines, listens to its changes, and records an undo step unless updates are paused.
		/// </summary>
		public ReportLine(IEquationNode originalVariable, IReport parentReport)
		{
			_parent = parentReport;
			_id = Guid.NewGuid().ToString();
			AssociatedSchematicNode = originalVariable;
			_sumOfAboveIncludesPreviousTotal = false;
		}



		#region IReportLine members


		/// <summary>
		/// Handlers are attached to the node that is current at that moment. If the node is swapped
		/// later, they stay on the old one. UnitsChanged and ShowChartRequested use the field, so
		/// subscribing with no node throws.
		/// </summary>
		public event UnitsChangedEventHandler UnitsChanged
		{
			add{_associatedSchematicNode.UnitsChanged+=value;}
			remove{_associatedSchematicNode.UnitsChanged-=value;} 
		}
		/// <summary>
		/// Has an empty body; units-change notifications come from the node's own event.
		/// </summary>
		private void OnUnitsChanged(IUnit oldValue,IUnit newValue)
		{ }
		public event ShowChartRequestedEventHandler ShowChartRequested
		{
			add{_associatedSchematicNode.ShowChartRequested += value;}
			remove{_associatedSchematicNode.ShowChartRequested -= value;} 
		}

		public event NumberFormatChangedEventHandler NumberFormatChanged
		{
			add { AssociatedSchematicNode.NumberFormatChanged += value; }
			remove { AssociatedSchematicNode.NumberFormatChanged-= value; }
		}

		public event CounterflowUpdateEventHandler CounterflowUpdate
		{
			add { AssociatedSchematicNode.CounterflowUpdate += value; }
			remove { AssociatedSchematicNode.CounterflowUpdate -= value; }
		}

		#endregion

		public IReport ParentReport
		{
			get { return _parent; }
			set { _parent = value; }
		}
		
		/// <summary>
		/// The project comes from the parent report, and is null when no report is set. It cannot
		/// be assigned directly.
		/// </summary>
		[JsonIgnore]
		public override IProject Parent
		{
			get { return ParentReport == null ? null : ParentReport.Parent; }
			set { throw new InvalidOperationException(); }
		}



		/// <summary>
		/// Removal is done by the parent report, which also receives the flag saying whether the
		/// schematic node goes too.
		/// </summary>
		public void Delete(bool removeAssociatedSchematic)
		{
			_parent.RemoveLine(this, removeAssociatedSchematic);
		}

		/// <summary>
		/// Promote and Demote always throw, so a line's level cannot be changed through these
		/// calls.
		/// </summary>
		public void Promote()
		{
			throw new InvalidOperationException();
		}

		public void Demote()
		{
			throw new InvalidOperationException();
		}

		/// <summary>
		/// levelsToShow below -1 throws. The root is made visible when show is set, then the method
		/// recurses into the origins of incoming links while the next level is above zero. For
		/// example, 2 shows the root and its direct precedents. Both 1 and -1 stop at the root,
		/// because -1 is passed on unchanged and is not above zero.
		/// </summary>
		void expandAndShowDirectPrecedents(Node rootNode, int levelsToShow, bool show, bool expand)
		{
			if (levelsToShow < -1)
			{
				throw new ArgumentOutOfRangeException();
			}
			else
			{
				if (show) rootNode.Visible = true;
				int levelToBePassedNext = (levelsToShow == -1) ? -1 : levelsToShow - 1;
				if (levelToBePassedNext > 0)
				{
					foreach (MMLink childLink in rootNode.GetAllIncomingLinks())
					{
						expandAndShowDirectPrecedents(childLink.Origin, levelToBePassedNext, show, expand);
					}
				}
			}
		}


		/// <summary>
		/// Both sum-of-above texts are built by SumOfAboveHandler from this line, one for the
		/// tooltip and one as OBL text.
		/// </summary>
		[JsonIgnore]
		public string SumOfAboveFormulaFriendly => SumOfAboveHandler.ToolTipText(this);

		[JsonIgnore]
		public string SumOfAboveFormulaOBL => SumOfAboveHandler.OBLText(this);

		/// <summary>
		/// The explicit interface property maps onto the Visible flag of the base Node.
		/// </summary>
		bool IReportLine.Visible { 
			get { return base.Visible; } 
			set { base.Visible = value; } 
		}

		public int HeadingLevel { get; set; }

		string _reportFormatName;
		/// <summary>
		/// SubTotalNotSumOfAbove reads this format name. XSet raises the change.
		/// </summary>
		public string ReportFormatName
		{
			get {return _reportFormatName;}
			set { this.XSet("ReportFormatName", ref _reportFormatName, value); }
		}

		string _reportFormatColor;

		public string ReportFormatColor
		{
			get { return _reportFormatColor; }
			set { this.XSet("ReportFormatColor", ref _reportFormatColor, value); }
		}

		[JsonIgnore]
		public INodeMeaning StandardDescription
		{
			get { return AssociatedSchematicNode.StandardDescription; }
			set { AssociatedSchematicNode.StandardDescription = value; }
		}

		[JsonIgnore]
		public bool HasStandardDescription => AssociatedSchematicNode.HasStandardDescription;

		[JsonIgnore]
		public bool HasStandardName => AssociatedSchematicNode.HasStandardName;

		[JsonIgnore]
		public IEquationNode OptimisationNodePair
		{
			get
			{
				return _associatedSchematicNode.OptimisationNodePair;
			}
			set
			{
				_associatedSchematicNode.OptimisationNodePair = value;
			}
		}

		[JsonIgnore]
		public bool IsOptimisationNode => _associatedSchematicNode.IsOptimisationNode;

		public event EquationChangedEventHandler EquationChanged;
		public event NameChangedEventHandler NameChanged;

		/// <summary>
		/// Created on first read, so callers never see null. ClearExcelLinks replaces it with a new
		/// empty dictionary.
		/// </summary>
		NullableDictionary<MMElements, IRange> _excelReportLink;
		[JsonIgnore]
		public NullableDictionary<MMElements, IRange> ExcelReportLink
		{
			get
			{
				if (_excelReportLink == null) _excelReportLink = new NullableDictionary<MMElements, IRange>();
				return _excelReportLink;
			}
		}

		/// <summary>
		/// A sign can be switched only when a node is attached to carry the unnegated name.
		/// </summary>
		[JsonIgnore]
		public bool IsNegatable => AssociatedSchematicNode != null;

		[JsonIgnore]
		public IEquationNode Actuals
		{
			get 
			{ return AssociatedSchematicNode.Actuals; }
			set 
			{ AssociatedSchematicNode.Actuals = value; }
		}

		[JsonIgnore]   
		public bool HasActuals 
		{
			get { return AssociatedSchematicNode.HasActuals; }
		}


		[JsonIgnore]
		public string NameOfGroup
		{
			get { return AssociatedSchematicNode == null ? "" : AssociatedSchematicNode.NameOfGroup; }
			set { if (AssociatedSchematicNode != null) AssociatedSchematicNode.NameOfGroup = value; }
		}

		[JsonIgnore]
		public ExcelNameDictionary ExcelNameNames 
		{
			get { return AssociatedSchematicNode.ExcelNameNames; }
			set { throw new InvalidOperationException(); }
		}

		[JsonIgnore]
		public string ExcelNameName 
		{
			get { return AssociatedSchematicNode.ExcelNameName; }
			set { throw new InvalidOperationException(); }
		}
		
		[JsonIgnore]
		public IEnumerable<IEquationNode> VerticalCounterflows 
		{
			get { return AssociatedSchematicNode?.VerticalCounterflows; }
		}

		[JsonIgnore]
		public IEnumerable<IEquationNode> HorizontalCounterflows 
		{
			get { return AssociatedSchematicNode?.HorizontalCounterflows; }
		}

		[JsonIgnore]
		public string UDFCode
		{
			get { return AssociatedSchematicNode?.UDFCode; }
			set { AssociatedSchematicNode.UDFCode = value; }
		}

		[JsonIgnore]
		public AssociatedOptimisationNodes AssociatedOptimisationNodes
		{
			get { return AssociatedSchematicNode?.AssociatedOptimisationNodes; }
			set { AssociatedSchematicNode.AssociatedOptimisationNodes = value; }
		}

		[JsonIgnore]
		public bool IsUnused { get { return false; } }

		[JsonIgnore]
		public string CustomNamedRange
		{
			get { return AssociatedSchematicNode?.CustomNamedRange; }
			set { if(AssociatedSchematicNode!=null) AssociatedSchematicNode.CustomNamedRange = value; }
		}

		[JsonIgnore]   
		public bool IsAlert 
		{
			get { return AssociatedSchematicNode.IsAlert; }
		}

		[JsonIgnore]   
		bool IEquationNode.IsBalanceButNotCorkscrew
		{
			get { return AssociatedSchematicNode.IsBalanceButNotCorkscrew; }
			set { AssociatedSchematicNode.IsBalanceButNotCorkscrew = value; }
		}
		[JsonIgnore]
		public bool PutCalculationOnReport
		{
			get { return AssociatedSchematicNode.PutCalculationOnReport; }
		}

		/// <summary>
		/// PutCalcOnReport, and ReportCalculatedOn further down, are aliases that give the same
		/// values as the longer-named properties.
		/// </summary>
		[JsonIgnore]
		public bool PutCalcOnReport
		{
			get { return PutCalculationOnReport; }
		}

		[JsonIgnore]
		public IReport CalculateOnThisReport
		{
			get { return AssociatedSchematicNode.CalculateOnThisReport; }
		}
		[JsonIgnore]
		public IReport ReportCalculatedOn { 
			get { return CalculateOnThisReport; } 
		}
		[JsonIgnore]
		public IExcelSource ExcelSource
		{
			get { return AssociatedSchematicNode.ExcelSource; }
			set { AssociatedSchematicNode.ExcelSource = value; }
		}
		[JsonIgnore]
		public IEquationNode RowTotalDependent
		{
			get { return AssociatedSchematicNode?.RowTotalDependent; }
		}
		[JsonIgnore]
		public bool IsRowTotal
		{
			get { return AssociatedSchematicNode == null ? false : AssociatedSchematicNode.IsRowTotal; }
		}

		[JsonIgnore]
		public List<string> ValidValues
		{
			get{ return _associatedSchematicNode.ValidValues; }
			set { _associatedSchematicNode.ValidValues = value; }
		}

		[JsonIgnore]
		public IEquationNode ScenarioSelectorDependent => AssociatedSchematicNode.ScenarioSelectorDependent; 

		[JsonIgnore]
		public bool IsActualInput => AssociatedSchematicNode.IsActualInput; 

		[JsonIgnore]
		public bool Is2DArray => AssociatedSchematicNode.Is2DArray; 

		#region  IEquationNode Members
		/// <summary>
		/// Re-raises each property name changed on the node from the line, so bindings to the
		/// forwarded properties refresh.
		/// </summary>
		private void AssociatedSchematicNodePropertyChanged(object sender, PropertyChangedEventArgs args)
		{
			OnAssociatedSchematicNodePropertyChanged(args.PropertyName);
		}

		bool _updatingPreferredName;
		/// <summary>
		/// When _updatingPreferredName is set, forwarding is suppressed. Subclasses can override
		/// this to filter or react to names.
		/// </summary>
		protected virtual void OnAssociatedSchematicNodePropertyChanged(string propertyName)
		{
			if (_updatingPreferredName) 
				return;

			RaisePropertyChanged(propertyName);
		}

		public bool StandardDescriptionsMatch(IEquationNode OtherNode)
		{
			return AssociatedSchematicNode.StandardDescriptionsMatch(OtherNode);
		}

		public void ClearExcelLinks()
		{
			_excelReportLink = new NullableDictionary<MMElements, IRange>();
		}

		public string StandardActualsName()
		{ 
			return AssociatedSchematicNode.StandardActualsName();
		}

		public void OnTimeUpdated()
		{
			AssociatedSchematicNode?.OnTimeUpdated();
		}

		public void RemoveAllIncomingLinks()
		{
			AssociatedSchematicNode?.RemoveAllIncomingLinks();
		}

		public void RemoveActuals()
		{
			AssociatedSchematicNode?.RemoveActuals();
		}

		public void OnPrecedentUnitChanged()
		{
			AssociatedSchematicNode?.OnPrecedentUnitChanged();
		}

		/// <summary>
		/// Passes the notice to the node. The line's own OnAddedOrRemovedFromReport below does
		/// nothing, so only the node reacts.
		/// </summary>
		public void NotifyAddedOrRemovedFromReport()
		{
			AssociatedSchematicNode?.OnAddedOrRemovedFromReport();
		}

		public void OnAddedOrRemovedFromReport()
		{

		}

		public void OnNumberFormatForUnitUpdated()
		{
			AssociatedSchematicNode.OnNumberFormatForUnitUpdated();
		}

		public void OnCounterFlowUpdate()
		{
			AssociatedSchematicNode.OnCounterFlowUpdate();
		}

		#endregion

		#region 	

		/// <summary>
		/// Sum of children artifically combined outside of the equation syntax.
		/// </summary>
		public virtual bool IsSumOfAbove
		{
			get { return _calculatedAsSumOfAbove; }
			// The whole change is one undo composite. Turning the flag on clears the node's
			// equation, since the value then comes from summing lines above. The post-process runs
			// now and is also registered as an Undoable for both undo and redo, so the node is
			// notified again whichever way the flag is restored.
			set 
			{ 
				UndoManager.Instance.PushComposite("IsSumOfAbove");
				this.XSet("IsSumOfAbove", ref _calculatedAsSumOfAbove, value, a => UndoRedoCalculatedAsSumOfAbove(a),null);
				if(value && AssociatedSchematicNode!=null)
				{
					AssociatedSchematicNode.EquationOBXInternal = "";
				}
				CalculatedAsSumOfAbovePostProcess();
				Undoable TagMec = new Undoable("CalculatedAsSumOfAbovePostProcess", CalculatedAsSumOfAbovePostProcess, CalculatedAsSumOfAbovePostProcess);
				UndoManager.Instance.Add(TagMec);
				UndoManager.Instance.PopComposite(false);
			}
		}


		
		/// <summary>
		/// Undo/redo callback that only restores the field; it does no notification of its own.
		/// </summary>
		private void UndoRedoCalculatedAsSumOfAbove(bool state)
		{
			_calculatedAsSumOfAbove = state;
		}

		/// <summary>
		/// Only nodes that are VariableNode are told; any other node type is left alone.
		/// </summary>
		private void CalculatedAsSumOfAbovePostProcess()
		{
			if(AssociatedSchematicNode is VariableNode)
			{
				(AssociatedSchematicNode as VariableNode).NotifySumOfAboveChanged();
			}
		}

		#endregion 
		
		/// <summary>
		/// Uses PreferredName, so the text includes negation and the fallback to Name.
		/// </summary>
		public override string ToString()
		{
			return "ReportLine '" + PreferredName + "'";
		}
	}
}
