/*
 * Holds a report's ordered lines together with the time step and period-end basis it is shown at,
 * and derives views from them such as compression against the project's primary time axis and the
 * dimensions shared across equation lines. The step and basis live both in single fields and in a
 * list of step/basis pairs: the getters read the pair with the lowest combined enum value, while
 * the setters change the fields and then reset the list to one pair, but only when XSet reports a
 * change and UIGlobals.PauseUpdates is clear. FromJson raises that flag while deserializing so
 * loading does not rebuild or pad the pair list.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Linq;
using System.IO;

using SpreadsheetGear;
using ExcelManager;
using Parser;
using ClipboardLinker;


using FenbeRo;

using Newtonsoft.Json;

namespace ModelMaker
{
	public class Report : ReportBase, INotifyPropertyChanged, FenbeRo.IReport
	{
		private readonly bool _financialYearBasis;
		private timeStep _timeStep;
		private PeriodEndBasis _yearEndBasis;
		private IList<TimeStepPeriodEndBasisPair> _timeStepYearEndBasisPairs;
        private int _yearEndMonth;

        /// <summary>
        /// Non-empty only when there is at least one equation line and every one is constant; then
        /// it is the dimensions they all share, e.g. constant lines with {A,B} and {B,C} give {B}.
        /// </summary>
        public MMDimensions ShowAsTableDimensionsAcross
		{
			get
			{
                IEnumerable<IEquationNode> eqns = ReportLinesEquationsOnly();
				bool allConstants = allItemsOnTableAreConstant(eqns);
				if (allConstants && eqns.Any())
				{
					return commonDimensions(eqns);
				}
				return new MMDimensions();
			}
		}

        /// <summary>
        /// Needs a non-empty sequence because First() throws on empty; the caller checks Any()
        /// before calling. The result keeps the order of the first equation's dimensions, and any
        /// equation with null or empty dimensions makes the whole result empty.
        /// </summary>
        private static MMDimensions commonDimensions(IEnumerable<IEquationNode> eqns)
        {
            MMDimensions firstDims = eqns.First().Dimensions;
            if ((firstDims == null) || !firstDims.Any())
            {
                return new MMDimensions();
            }
            if (
                eqns
                    .Where(x => (x.Dimensions == null) || !x.Dimensions.Any())
                    .Any()
                )
            {
                return new MMDimensions();
            }
            MMDimensions result = new MMDimensions();
            foreach (MMDimension dimToCheck in firstDims)
            {
                if (dimInAllEquations(dimToCheck, eqns))
                {
                    result.Add(dimToCheck);
                }
            }
            return result;
        }

        private static bool dimInAllEquations(MMDimension dimToCheck, IEnumerable<IEquationNode> eqns)
        {
            foreach (IEquationNode item in eqns)
            {
                if (item.Dimensions == null)
                {
                    return false;
                }
                if (!item.Dimensions.Contains(dimToCheck))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Returns true for an empty sequence, which is why ShowAsTableDimensionsAcross also tests
        /// Any().
        /// </summary>
        private static bool allItemsOnTableAreConstant(IEnumerable<IEquationNode> eqns)
        {
            foreach (IEquationNode eqn in eqns)
            {
                if (!eqn.IsConstant)
                {
                    return false;
                }
            }
            return true;
        }

        public void RemoveNullReportLines()
        {
            if (ReportLines == null)
            {
                return;
            }
            // Assigns a new collection rather than removing in place, so code still holding the
            // old collection keeps seeing the nulls.
            ReportLines = new UndoableCollection<IReportLine>(ReportLines.Where(x => x != null));
        }

        /// <summary>
        /// The clipboard flag is not used; the result always has deep-cloned lines rather than
        /// shared ones.
        /// </summary>
        public IReport Clone(bool clipboard)
        {
            return new Report(this, false);
        }

        [JsonIgnore]
        public bool IsEmpty =>
                    (ReportLines == null) ||
                    !ReportLines.Any();

        [JsonIgnore]
        public virtual bool IsCompressed => TimeCompressionFactor != 1;

        [JsonIgnore]
        public virtual int TimeCompressionFactor
        {
            get
            {
                // Reads the _timeStep field rather than the pair-derived TimeStep property, and
                // needs Parent to be set. An unknown step or a step equal to the primary axis
                // gives 1, which makes IsCompressed false.
                ITimeNode timeNode = Parent.TimeNode(TimeAxis.Primary);
                if ((timeNode.TimeStep == _timeStep) || (_timeStep == timeStep.Unknown))
                {
                    return 1;
                }
                return timeNode.CompressionFactor(_timeStep);
            }
        }

        [JsonIgnore]
        public override bool ShowOnReportSheet => true;

        public timeStep TimeStep
		{
			get
			{
				// This is the same list object as _timeStepYearEndBasisPairs, so the pair added
				// below is included in the ordering. The list is only empty here while
				// PauseUpdates stops the list getter from adding its default pair.
				IList<TimeStepPeriodEndBasisPair> timeSteps = TimeStepYearEndBasisPairs;
				if (!timeSteps.Any())
				{
                    if (_timeStep == timeStep.Unknown)
                    {
                        _timeStep = timeStep.Year;
                        _yearEndBasis = PeriodEndBasis.FinancialYearEnd;
                    }
					_timeStepYearEndBasisPairs.Add(new TimeStepPeriodEndBasisPair(_timeStep, _yearEndBasis));
				}
				// Picks the pair whose enum values sum lowest; OrderBy is stable, so ties go to
				// the earlier pair. For example, pairs summing to 7 and 4 yield the second pair's
				// step.
				timeStep smallest = timeSteps.OrderBy(pair =>  (int)pair.TimeStep + (int)pair.YearEnd).First().TimeStep;
				return smallest;
			}
			set
			{
				// Clear and Add each raise CollectionChanged, so the handler marks the project
				// dirty and raises TimeStep and YearEndBasis notifications twice.
				if ((this.XSet<timeStep>("TimeStep", ref _timeStep, value, UndoRedoTimeStep)) && (!UIGlobals.PauseUpdates))
				{
					_timeStepYearEndBasisPairs.Clear(); _timeStepYearEndBasisPairs.Add(new TimeStepPeriodEndBasisPair(_timeStep, _yearEndBasis));
				}
			}
		}

		/// <summary>
		/// Undo and redo go back through the property setter so the pair list is resynchronised as
		/// well.
		/// </summary>
		private void UndoRedoTimeStep(timeStep state)
		{
			TimeStep = state;
		}

		public PeriodEndBasis YearEndBasis
		{
			get
			{
				IList<TimeStepPeriodEndBasisPair> timeSteps = TimeStepYearEndBasisPairs;
				// Uses the same ordering as TimeStep so both values come from one pair. First()
				// throws if the list is empty, which can happen while PauseUpdates is set because
				// this getter adds no default pair.
				PeriodEndBasis smallestPEB = timeSteps.OrderBy(pair => (int)pair.TimeStep + (int)pair.YearEnd).First().YearEnd;
                return smallestPEB;
            }

			set
			{
                // A yearly step with an unknown basis becomes FinancialYearEnd, the same rule the
                // pair-list setter applies to each incoming pair.
                if ((value == PeriodEndBasis.Unknown) && (_timeStep == timeStep.Year))
                {
                    value = PeriodEndBasis.FinancialYearEnd;
                }
				if ((this.XSet<PeriodEndBasis>("YearEndBasis", ref _yearEndBasis, value, UndoRedoYearEndBasis)) && (!UIGlobals.PauseUpdates))
				{
					_timeStepYearEndBasisPairs.Clear();
					_timeStepYearEndBasisPairs.Add(new TimeStepPeriodEndBasisPair(_timeStep, _yearEndBasis));
				}
			}
		}

		private void UndoRedoYearEndBasis(PeriodEndBasis state)
		{
			YearEndBasis = state;
		}

        public IList<TimeStepPeriodEndBasisPair> TimeStepYearEndBasisPairs
		{
			get
			{
				// Lazily adds one pair built from the current fields, except while updates are
				// paused.
				if (!_timeStepYearEndBasisPairs.Any())
				{
                    if (!UIGlobals.PauseUpdates)
                    {
                        _timeStepYearEndBasisPairs.Add(new TimeStepPeriodEndBasisPair(_timeStep, _yearEndBasis));
                    }
				}
				return _timeStepYearEndBasisPairs;
			}
			set
			{
				// The cast holds because every non-null value stored passes through the
				// UndoableCollection wrapping below.
				if (_timeStepYearEndBasisPairs != null)
				{
					((UndoableCollection<TimeStepPeriodEndBasisPair>)_timeStepYearEndBasisPairs).CollectionChanged -= _timeStepYearEndBasisPairs_CollectionChanged;
				}
				if (value != null)
				{
					// Copies into a new collection, so the caller's list is never stored or
					// observed.
					UndoableCollection<TimeStepPeriodEndBasisPair> newRangeList = new UndoableCollection<TimeStepPeriodEndBasisPair>();
					foreach(TimeStepPeriodEndBasisPair pair in value)
					{
						if ((pair.TimeStep == timeStep.Year) && (pair.YearEnd == PeriodEndBasis.Unknown))
                        {
                            newRangeList.Add(new TimeStepPeriodEndBasisPair(timeStep.Year, PeriodEndBasis.FinancialYearEnd));
                        }
                        else
                        {
                            newRangeList.Add(pair);
                        }

                    }
                    value = newRangeList;
				}
                _timeStepYearEndBasisPairs = value;
				if (_timeStepYearEndBasisPairs != null)
				{
					((UndoableCollection<TimeStepPeriodEndBasisPair>)_timeStepYearEndBasisPairs).CollectionChanged += _timeStepYearEndBasisPairs_CollectionChanged;
				}
				this.RaisePropertyChanged("TimeStepYearEndBasisPairs");
			}
		}

		/// <summary>
		/// Any change to the pairs alters what TimeStep and YearEndBasis return, so both are
		/// re-announced.
		/// </summary>
		private void _timeStepYearEndBasisPairs_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
		{
			if (Parent != null)
			{
				Parent.Dirty = true;
			}
			this.RaisePropertyChanged("TimeStep"); 
			this.RaisePropertyChanged("YearEndBasis");
		}

        public int YearEndMonth
        {
            get { return _yearEndMonth; }
            set
            {
                this.XSet<int>("YearEndMonth", ref _yearEndMonth, value, UndoRedoYearEndMonth);

            }
        }

        /// <summary>
        /// Writes the field directly instead of calling back through XSet.
        /// </summary>
        private void UndoRedoYearEndMonth(int state)
        {
            _yearEndMonth = state;
        }

		[JsonIgnore]
		public bool FinancialYearBasis
		{
			get
			{
				// Reads the field, not the pair-derived YearEndBasis, so the two can disagree when
				// the list holds several pairs.
				return _yearEndBasis == PeriodEndBasis.FinancialYearEnd;
			}
		}

		public override string ToString()
		{
			return "Report '" + Title + "'";
		}

		public Report()
		{
			TimeStepYearEndBasisPairs = new UndoableCollection<TimeStepPeriodEndBasisPair>();
		}

		public override bool AllowTitleChange => true;

		public Report(IReport prototype, bool linkedCopy)
		{
			Parent = prototype.Parent;
			// A linked copy shares the prototype's line collection, so edits to it show in both
			// reports.
			if(linkedCopy)
			{
				ReportLines = prototype.ReportLines;
			} else {
                foreach (IReportLine srcLine in cloneReportLines(prototype.ReportLines, this))
                {
					ReportLines.Add(srcLine);
				}
			}
			_financialYearBasis = prototype.FinancialYearBasis;
            // Reading the prototype's pairs adds its default pair first unless updates are paused.
            TimeStepYearEndBasisPairs = new UndoableCollection<TimeStepPeriodEndBasisPair>(prototype.TimeStepYearEndBasisPairs);
            if (!TimeStepYearEndBasisPairs.Any())
			{
				// The setters are used only when the copied list is empty; otherwise the fields
				// are written directly, because the setters would clear the copied pairs down to
				// one.
				TimeStep = prototype.TimeStep;
				YearEndBasis = prototype.YearEndBasis;
			}
			else
			{
				_timeStep = prototype.TimeStep;
				_yearEndBasis = prototype.YearEndBasis;
			}
			_yearEndMonth = prototype.YearEndMonth;
			Name = prototype.Title;
		}

        /// <summary>
        /// Each clone gets its ParentReport pointed at the new report so it does not refer back to
        /// the prototype.
        /// </summary>
        private IList<IReportLine> cloneReportLines(IList<IReportLine> reportLines, IReport newParent)
        {
            List<IReportLine> result = new List<IReportLine>();
            foreach (IReportLine srcRow in reportLines)
            {
                IReportLine destRow = ObjectCloner.Clone(srcRow, true);

                destRow.ParentReport = newParent;
                result.Add(destRow);
            }

            return result;
        }

        public Report(IProject parent)
		{
			Parent = parent;
			TimeStepYearEndBasisPairs = new UndoableCollection<TimeStepPeriodEndBasisPair>();
		}

		private void Report_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			Parent.Dirty = true;
		}

		IProject FenbeRo.IReport.Parent => Parent;

		[JsonIgnore]
		public IRange FirstTimeCell
		{
			get;set;
		}

		[JsonIgnore]
		public bool SuppressChangeAllMessage 
		{
			get; 
			set;
		}

		[JsonIgnore]
		public string BaseReportTitle
		{
			get; set;
		}

        public bool ContainsLineCalled(string pLine)
        {
            // Comparison is case-insensitive and ignores surrounding whitespace, e.g. " Sales "
            // matches "SALES"; a null pLine or a line with a null Name throws.
            string targetLower = pLine.ToUpper().Trim();
            foreach (IReportLine reportLine in ReportLines)
            {
                if ((reportLine.Name.ToUpper().Trim() ?? "") == targetLower)
                {
                    return true;
                }
            }
            return false;
        }

        public IEnumerable<IEquationNode> ReportLinesEquationsOnly()
        {
            if (ReportLines == null)
            {
                return new List<IEquationNode>();
            }
            // Lines that are not IEquationNode are skipped, and the sequence is evaluated lazily
            // on each enumeration.
            return ReportLines.OfType<IEquationNode>();
        }

        public static IReport FromJson(string fileName)
        {
            string jsonString;
            // FileNotFoundException and DirectoryNotFoundException derive from IOException, so a
            // missing file gives null as well; JSON errors are not caught and reach the caller.
            try
            {
                jsonString = File.ReadAllText(fileName);
            }
            catch (IOException)
            {
                return null;
            }
            catch (UnauthorizedAccessException)
            {
                return null;
            }
            // With TypeNameHandling.Auto, type names in the JSON are resolved through
            // OwnTypesBinder.
            JsonSerializerSettings settings = new JsonSerializerSettings
            {
                MaxDepth = null,
                TypeNameHandling = TypeNameHandling.Auto,
                NullValueHandling = NullValueHandling.Ignore,
                SerializationBinder = UINext.UnDo.OwnTypesBinder.Instance
            };
            // Pausing keeps the TimeStep and YearEndBasis setters from collapsing the pair list as
            // properties load; finally clears the global flag even when deserialization throws.
            UIGlobals.PauseUpdates = true;
            Report result;
            try
            {
                result = JsonConvert.DeserializeObject<Report>(jsonString, settings);
            }
            finally
            {
                UIGlobals.PauseUpdates = false;
            }
            return result;
        }

        public void ClearExcelLinks()
        {
            foreach (IReportLine line in ReportLines)
            {
                line.ClearExcelLinks();
            }
        }

        /// <summary>
        /// Parent is cleared too, so members that read Parent, such as TimeCompressionFactor,
        /// cannot be used afterwards.
        /// </summary>
        public void BreakLinksToSchematic()
        {
            foreach (IReportLine line in ReportLines)
            {
                line.AssociatedSchematicNode = null;
            }
            Parent = null;
        }

        internal static string GetNameOfValidLength(string pFirstPart, string pSuffix)
        {
            string wholeName = pFirstPart + pSuffix;
            if ((!NameIsTooLong(wholeName)) &&
                IsValidName(wholeName))
            {
                return wholeName;
            }
            if (wholeName.Length > MaxNameLength)
            {
                // The suffix is kept whole and the first part cut to fit, e.g. with a limit of 10
                // and suffix "_2" the first part is cut to 8 characters; the cut name is not
                // checked again, and Substring throws if the suffix alone exceeds the limit.
                int allowedFirstPartLength = MaxNameLength - pSuffix.Length;
                return pFirstPart.Substring(0, allowedFirstPartLength) + pSuffix;

            }
            throw new InvalidOperationException(wholeName + " has invalid characters");
        }

        internal List<IEquationNode> PlaceholdersOnlyUsedOnMe()
        {
            List<IEquationNode> results = new List<IEquationNode>();
            foreach (IReportLine reportLine in ReportLines)
            {
                IEquationNode node = reportLine.AssociatedSchematicNode;
                // Selects placeholder nodes that sit on fewer than two report lines and have no
                // dependents.
                if ((node != null) &&
                    (node.IsPlaceholder) &&
                    (node.ReportLines.Count < 2) &&
                    (!node.HasDependents)
                    )
                {
                    results.Add(node);
                }
            }
            return results;
        }
	}
}
