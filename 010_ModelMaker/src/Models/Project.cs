/*
 * Acts as the root object of a model: it owns every node (equation nodes, groups, time nodes) in
 * `Nodes`, the group tree under `TopLevelNodes`, and the `Reports`, and answers lookups by name,
 * unit, dimension and time axis. `Nodes` is a `ProjectItemSet` whose add and remove callbacks feed
 * both the lazily built case-insensitive name index and `UndoManager`, so structural edits made
 * through it are indexed and undoable without extra calls. Paste, delete and remove go through one
 * path each: copied nodes are renamed to unique names and have their formulas rewritten, and
 * removals pass through user prompts inside undo composites. Dimensions, the name index and the
 * built-in group count are cached and only refreshed by `Reset`, `RefreshDimensionsList` or the
 * index hooks. A `System.Timers.Timer` can periodically save a recovery copy to a path derived
 * from `FilePath`, and scenario helpers rewrite inputs into lookups over a scenario selector node.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using ICSharpCode.AvalonEdit.CodeCompletion;
using Microsoft.VisualBasic;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Timers;
using ExcelManager;
using FenbeRo;
using ModelMaker.Scenarios;
using ModelMaker.Undo;
using Newtonsoft.Json;
using SpreadsheetGear;
using UINext;
using UISupport;
using IWorkbook = SpreadsheetGear.IWorkbook;
using NetOffice.ExcelApi;
using IWorksheet = SpreadsheetGear.IWorksheet;
using ModelMaker.Optimization;

namespace ModelMaker.Models
{
    /// <summary>
    /// Property setters use the base class `Set(...)`; where an undo callback is passed, that
    /// callback restores the backing field directly when the change is undone or redone.
    /// </summary>
    public class Project : UndoableObject, IProject, INotifyPropertyChanged
    {
        public const int UnallocatedGroupIndex = 0;
        public const int InputsGroupIndex = 1;
        public const int FactorsGroupIndex = 2;

        private bool _canShowCompletion = true;

        /// <summary>
        /// Null whenever recovery backup is off; created only by `startRecoveryBackup` and set back
        /// to null by `closeRecoveryBackupifExists`.
        /// </summary>
        private Timer _recoveryBackup;

        /// <summary>
        /// `_fileVersion` starts at the same value as this constant, so a new project reports the
        /// current version until `FileVersion` is assigned, for example by a loader.
        /// </summary>
        public const int CurrentFileVersion = 2;

        private int _fileVersion = 2; // default project file version once saved.

        #region members

        /// <summary>
        /// Cached list of dimensions; null means not yet built, and the `Dimensions` getter then
        /// builds it from the model.
        /// </summary>
        private MMDimensions _dimensions;
        private IUnit _defaultUnit;
        private List<string> _dimensionlessUnitWords = new List<string>();
        /// <summary>
        /// -1 is a sentinel for "not counted yet"; `NumberOfBuiltInGroups` fills it on first read,
        /// and nothing in this class resets it afterwards.
        /// </summary>
        private int _noOfBuiltIn = -1;
        /// <summary>
        /// Name index keyed by the upper-cased node name; each bucket is a list because several
        /// equation nodes may share a name. Null means the index is not built, and the add, remove
        /// and rename hooks then do nothing.
        /// </summary>
        private Dictionary<string, List<IEquationNode>> _eqnNameIndex;
        /// <summary>
        /// Same as `_eqnNameIndex`, except the keys are also trimmed, so names that differ only by
        /// surrounding spaces share a bucket. `FindNodesByName` uses it only as a fallback.
        /// </summary>
        private Dictionary<string, List<IEquationNode>> _eqnNameIndexTrimmed;
        private string _filePath;

        /// <summary>
        /// Target of the periodic recovery save; it is recomputed each time `FilePath` changes.
        /// </summary>
        private string _filePathForRecoveryBackup;
        private bool _dirty = false;
        private ProjectItemSet<INode> _nodes;
        private ObservableCollection<IReport> _reports;
        private IGroupNode _optimisationGroup;
        private IGroupNode _historicsGroup;
        private bool _protectBook = false;
        /// <summary>
        /// Per-project overrides of named number formats; `ExcelFormatForNumber` falls back to the
        /// standard format for any format not in this map.
        /// </summary>
        private Dictionary<NamedNumberFormat, string> _stdFormats = new Dictionary<NamedNumberFormat, string>();

        private List<IProblem> _problemsFound;
        private List<string> _problemsSuppressedByUser;

        public List<string> CasesInModel { get; set; } = new List<string>();

        public List<string> ScenariosInModel { get; set; } = new List<string>();

        /// <summary>
        /// Runtime-only selections of scenario and case indexes; `JsonIgnore` keeps them out of the
        /// saved file, unlike `CasesInModel` and `ScenariosInModel`.
        /// </summary>
        [JsonIgnore] public List<int> ScenariosToRunInBackground { get; set; } = new List<int>();
        [JsonIgnore] public List<int> CasesToRunInBackground { get; set; } = new List<int>();

        #endregion

        public bool CanShowCompletionItems
        {
            get => _canShowCompletion;
            set => _canShowCompletion = value;
        }

        /// <summary>
        /// Reads case names from the cells to the right of the row below the workbook name
        /// `ScenarioPointer`. The band is defined by colour: with the pointer at B5, the scan
        /// starts at B6 and moves right (C6, D6, …) as long as each cell has the same fill colour
        /// as B6. Cells with empty text are skipped but do not end the scan.
        /// </summary>
        public List<string> ReadCaseNamesFromModel(IWorkbook ssModel)
        {
            // A null workbook and any failure to resolve the name both give an empty list rather
            // than an exception.
            if (ssModel == null)
            {
                return new List<string>();
            }

            IRange caselist;
            try
            {
                // Looking up a name that does not exist throws, and the catch below turns that
                // into an empty list. A pointer below the Excel 2007 row limit is also rejected
                // before any offset is taken.
                caselist = ssModel.Names["ScenarioPointer"].RefersToRange;
                if (caselist.Row > GlobalConstants.GMaxRowsExcel2007)
                {
                    return new List<string>();
                }
            }
            catch (Exception ex)
            {
                return new List<string>();
            }

            var caseListFirst = caselist.Offset(1, 0);
            // The first case cell's fill colour is the marker; the scan ends at the first cell
            // whose colour differs.
            var orangeColor = caseListFirst.Interior.Color;
            var res = new List<string>();
            // The step yields null once the next column would reach the sheet's column count,
            // which ends the loop at the last column instead of offsetting past the sheet edge.
            for (var ptr = caseListFirst; ptr != null && ptr.Interior.Color == orangeColor; ptr = ptr.Column + 1 < ptr.Worksheet.Cells.ColumnCount ? ptr.Offset(0, 1) : null)
            {
                if (!string.IsNullOrEmpty(ptr.Text))
                {
                    res.Add(ptr.Text);
                }
            }

            return res;
        }

        [JsonIgnore]
        public IResultsOfModels ScenariosWithResults
        {
            // Delegates to `ResultHandler`. It reads as null when there is no handler, and an
            // assignment is dropped silently in that case.
            get => ResultHandler?.ScenariosWithResults;
            set
            {
                if (ResultHandler != null)
                {
                    ResultHandler.ScenariosWithResults = value;
                }
            }
        }


        public ResultsOfModels HistoricResults { get; set; }

        [JsonIgnore] public bool HasUDFs => NodesWithUDFs.Any();

        /// <summary>
        /// A node counts as having a UDF only when its `UDFCode` is non-empty; `HasUDFs` is true if
        /// at least one such node exists.
        /// </summary>
        [JsonIgnore] public IEnumerable<IEquationNode> NodesWithUDFs => EquationNodes().Where(x => !string.IsNullOrEmpty(x.UDFCode));

        [JsonIgnore] public SingleFormulaInserter? SingleFormulaInserter { get; set; }

        /// <summary>
        /// Clears only equation nodes; the selection flags of groups and links are left alone (see
        /// `SelectAllLinks` for links).
        /// </summary>
        public void ClearSelection()
        {
            foreach (var node in EquationNodes())
            {
                node.Selected = false;
            }
        }

        /// <summary>
        /// Builds a new map on every read, with one entry for each `StandardNameEnum` value except
        /// `None`. An entry's value is null when no equation node carries that standard name,
        /// because the fallback lookup by name is switched off here.
        /// </summary>
        [JsonIgnore] public Dictionary<StandardNameEnum, IEquationNode> TimeVariables
        {
            get
            {
                Dictionary<StandardNameEnum, IEquationNode> ret = new Dictionary<StandardNameEnum, IEquationNode>();
                foreach (StandardNameEnum standardName in Enum.GetValues(typeof(StandardNameEnum)))
                {
                    if (standardName != StandardNameEnum.None)
                    {
                        ret.Add(standardName,FindStandardNode(standardName, false, false));
                    }
                    
                }
                return ret;
            }
        }

        [JsonIgnore] public Application? HostExcelApplication { get; internal set; } 
        public IProject Clone()
        {
            return OBZLoadSave.Clone(this);
        }

        /// <summary>
        /// Returns one short-date string per period of the axis, taken from the period's end date.
        /// `TimeNode` returns null when the axis has no time node, so callers must only ask for an
        /// axis that exists.
        /// </summary>
        public string[] TimeAxisLabels(TimeAxis axis)
        {
            var ret = new string[TimeNode(axis).NumberOfPeriods];
            for (var i = 0; i <= TimeNode(axis).NumberOfPeriods - 1; i++)
            {
                ret[i] = TimeNode(axis).EndOfPeriodX(i).ToShortDateString();
            }

            return ret;
        }


        [JsonIgnore]
        public List<IEquationNode> SelectedEquationNodes => EquationNodes().Where(x => x.Selected).ToList();

        /// <summary>
        /// A project has a second timeline exactly when a time node exists for the secondary axis.
        /// </summary>
        public bool HasMultipleTimelines => TimeNode(TimeAxis.Secondary) != null;

        public int NumberOfPeriods(TimeAxis axis)
        {
            return TimeNode(axis).NumberOfPeriods;
        }

        protected void Invariants()
        {
        }

        public event IProject.TimeUpdatedEventHandler TimeUpdated;

        public void NotifyTimeUpdated()
        {
            TimeUpdated?.Invoke();
        }

        /// <summary>
        /// Built on first read from every dimension used in the model, then cached until
        /// `RefreshDimensionsList` or `Reset` replaces or clears it.
        /// </summary>
        public MMDimensions Dimensions
        {
            get
            {
                if (_dimensions == null)
                {
                    _dimensions = MMDimensions.GetListOfAllDimensionsUsedInModel(this);
                }

                return _dimensions;
            }
        }

        /// <summary>
        ///     Does not Validate, just checks the name.
        /// </summary>
        /// <param name="name">The name</param>
        /// <returns>true if a valid name</returns>
        public bool IsValidDimensionName(string name)
        {
            // Reads the property, so the list is built from the model if it has not been read yet.
            return Dimensions.Contains(name);
        }

        /// <summary>
        /// Passing true installs an empty, non-null list, so the lazy getter will not rescan the
        /// model afterwards. Passing false rebuilds the list from the model immediately.
        /// </summary>
        public void RefreshDimensionsList(bool emptyList)
        {
            if (emptyList)
            {
                _dimensions = new MMDimensions();
            }
            else
            {
                _dimensions = MMDimensions.GetListOfAllDimensionsUsedInModel(this);
            }
        }

        /// <summary>
        /// Reads through `Dimensions`, so the first call triggers the lazy build.
        /// </summary>
        public bool HasDimensions
        {
            get
            {
                if (Dimensions == null || Dimensions.Count == 0)
                {
                    return false;
                }

                return true;
            }
        }

        /// <summary>
        /// Removes the given dimensions from the project list and from every equation node that
        /// uses them; null or empty input does nothing.
        /// </summary>
        public void DeleteDimensions(MMDimensions dimensionsToDelete)
        {
            if (dimensionsToDelete == null || dimensionsToDelete.Count == 0)
            {
                return;
            }

            // A request whose count equals the project's count is treated as "delete everything":
            // the list is reset to empty and every node's dimensions are cleared. For example,
            // deleting 3 dimensions from a model with 3 takes this path. Only the counts are
            // compared here, not the names.
            if (dimensionsToDelete.Count == Dimensions.Count)
            {
                RefreshDimensionsList(true);
                foreach (var node in Nodes.Where(x => (x is IEquationNode) && ((IEquationNode)x).HasDimensions))
                {
                    ((IEquationNode)node).Dimensions.Clear();
                }
            }
            else
            {
                // Otherwise each dimension is removed by name from the project list and from every
                // node that currently lists it.
                for (var i = 0; i <= dimensionsToDelete.Count - 1; i++)
                {
                    var correspondingName = dimensionsToDelete[i].Name;
                    Dimensions.Remove(correspondingName);
                    foreach (IEquationNode eqnNode in Nodes.Where(x => (x is IEquationNode) && ((IEquationNode)x).HasDimensions))
                    {
                        if (eqnNode.Dimensions.Contains(correspondingName))
                        {
                            eqnNode.Dimensions.Remove(correspondingName);
                        }
                    }
                }
            }
        }

        public event IProject.ModuleLoadedEventHandler ModuleLoaded;

        public event IProject.SelectedEquationNodeFormulaUpdatedEventHandler SelectedEquationNodeFormulaUpdated;

        public event IProject.DirtyChangedEventHandler DirtyChanged;

        [JsonIgnore]
        public IMainScreenCalcBlockHandler ResultHandler { get; set; }

        public IUnit DefaultUnit
        {
            get { return _defaultUnit; }
            set
            {
                // Routed through the base `Set` with `UndoRedoDefaultUnit`, so the change can be
                // undone.
                Set(nameof(DefaultUnit), ref _defaultUnit, value, UndoRedoDefaultUnit);
            }
        }

        /// <summary>
        /// Writes the field directly instead of going through `Set`, so applying an undo or redo
        /// does not record a new change.
        /// </summary>
        private void UndoRedoDefaultUnit(IUnit state)
        {
            _defaultUnit = state;
        }

        public List<string> DimensionlessUnitWords { 
            get
            {
                return _dimensionlessUnitWords;
            }
            set
            {
                // A null assignment is stored as an empty list, so `_dimensionlessUnitWords` is
                // never null after a set.
                Set(nameof(DimensionlessUnitWords), ref _dimensionlessUnitWords, value??new List<string>(), UndoRedoDimensionlessUnitWords);
            }
        }

        /// <summary>
        /// Besides restoring the list, this reapplies the words, so units are renormalised to match
        /// the restored state. The public setter does not reapply them by itself; callers use
        /// `ApplyDimensionlessUnitWords` for that.
        /// </summary>
        private void UndoRedoDimensionlessUnitWords(List<string> state)
        {
            _dimensionlessUnitWords = state??new List<string>();
            ApplyDimensionlessUnitWords();
        }

        /// <summary>
        /// Pushes the project's word list to `NeutralUnitWords`, then renormalises every equation
        /// node whose units are a concrete `Unit`. When asked, it then rechecks all unit warnings
        /// against the time units of the primary time node.
        /// </summary>
        public void ApplyDimensionlessUnitWords(bool refreshWarnings=true)
        {
            NeutralUnitWords.SetProjectWords(_dimensionlessUnitWords);
            // The node list is materialised once and used for both the renormalise pass and the
            // unit check.
            var nodes = EquationNodes().ToList();
            foreach (var node in nodes)
            {
                if (node.Units is Unit u)
                {
                    u.Renormalise();
                }
                
            }

            if (refreshWarnings)
            {
                DiagramValidator.CheckUnitsValid(nodes, Unit.TimeUnits(TimeNode(TimeAxis.Primary)));
            }
        }

        ///<summary>
        /// This method needs to be called when updating a node so that modelmaker can repaint correctly
        /// </summary>
        public void OnSelectedEquationFormulaUpdated()
        {
            SelectedEquationNodeFormulaUpdated?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// Gathers groups whose names end in "flag" (case-insensitive) into the time-and-flags
        /// group. It does nothing when `FactorsGroup` is null, which also happens whenever the
        /// `DuplicateTimeSheets` option is off.
        /// </summary>
        public void MoveAllFlagSectionsToTimeSheet()
        {
            IGroupNode timeFactorsGroup = FactorsGroup;
            if (timeFactorsGroup == null)
            {
                return;
            }

            // Both lists are taken with `ToList` before any group is moved, so reparenting inside
            // the loops cannot change what is being enumerated.
            List<IGroupNode> allTimeFlags = Nodes.OfType<IGroupNode>()
                .Where(x => x.Group != null && x.Name.ToLower().EndsWith("flag")).ToList();
            // A top-level candidate must have children and no child groups, so only leaf sections
            // are moved.
            List<IGroupNode> topLevelFlagSections = Nodes.OfType<IGroupNode>().Where(x => x.IsTopLevelNode
                                                                                          && x.HasChildren && !x.Children
                                                                                              .OfType<IGroupNode>()
                                                                                              .Any()
                                                                                          && x.Name.ToLower()
                                                                                              .EndsWith("flag")).ToList();
            foreach (var file in allTimeFlags)
            {
                // Flag groups that already sit anywhere under the time-and-flags group stay where
                // they are.
                if (file.UltimateParentGroup.IsTimeAndFlagsGroup)
                {
                    // skip time and flags group
                    continue;
                }

                // The group is detached from its current parent before it is added to the factors
                // group, so it has only one parent.
                file.Group?.RemoveChild(file);

                timeFactorsGroup.Children.Add(file);
            }

            foreach (var top in topLevelFlagSections)
            {
                timeFactorsGroup.Children.Add(top);
                // Top-level sections are also taken out of `TopLevelNodes`, so they no longer show
                // as separate top-level groups.
                TopLevelNodes.Remove(top);
            }
        }

        public void RaiseModuleLoadRequested(string moduleFullName)
        {
            ModuleLoaded?.Invoke(moduleFullName);
        }

        /// <summary>
        /// Drops both indexes; the next case-insensitive lookup rebuilds them from all equation
        /// nodes.
        /// </summary>
        internal void InvalidateNameIndex()
        {
            _eqnNameIndex = null;
            _eqnNameIndexTrimmed = null;
        }

        /// <summary>
        /// Builds the exact and trimmed indexes together, so they always cover the same nodes.
        /// </summary>
        private void ensureNameIndex()
        {
            if (_eqnNameIndex != null)
            {
                return;
            }

            _eqnNameIndex = new Dictionary<string, List<IEquationNode>>();
            _eqnNameIndexTrimmed = new Dictionary<string, List<IEquationNode>>();
            foreach (var eqn in EquationNodes())
            {
                addToNameIndex(eqn);
            }
        }

        private static void addToBucket(
            Dictionary<string, List<IEquationNode>> index, string key, IEquationNode node)
        {
            // Creates the bucket on first use of a key.
            if (!index.TryGetValue(key, out var bucket))
            {
                bucket = new List<IEquationNode>();
                index[key] = bucket;
            }

            bucket.Add(node);
        }

        /// <summary>
        /// Removes by reference, so another node with the same name stays in the bucket. An emptied
        /// bucket is deleted so the key disappears. Returns whether anything was removed.
        /// </summary>
        private static bool removeFromBucket(
            Dictionary<string, List<IEquationNode>> index, string key, IEquationNode node)
        {
            if (!index.TryGetValue(key, out var bucket))
            {
                return false;
            }

            bool removed = bucket.RemoveAll(x => ReferenceEquals(x, node)) > 0;
            if (bucket.Count == 0)
            {
                index.Remove(key);
            }

            return removed;
        }

        private void addToNameIndex(IEquationNode node)
        {
            // A null name is indexed under "". For example, "  Revenue " goes into the exact index
            // as "  REVENUE " and into the trimmed index as "REVENUE".
            string upper = (node.Name ?? "").ToUpper();
            addToBucket(_eqnNameIndex, upper, node);
            addToBucket(_eqnNameIndexTrimmed, upper.Trim(), node);
        }

        /// <summary>
        /// Takes the name as a separate argument because during a rename the node already carries
        /// its new name, while its entry is still filed under the old one. The result reflects only
        /// the exact index.
        /// </summary>
        private bool removeFromNameIndex(IEquationNode node, string name)
        {
            string upper = (name ?? "").ToUpper();
            bool removed = removeFromBucket(_eqnNameIndex, upper, node);
            removeFromBucket(_eqnNameIndexTrimmed, upper.Trim(), node);
            return removed;
        }

        internal void NameIndexOnNodeAdded(INode node)
        {
            // When the index has not been built there is nothing to update, since it will be built
            // in full on the next lookup.
            if (_eqnNameIndex == null) return;
            if (node is IEquationNode eq) addToNameIndex(eq);
        }

        internal void NameIndexOnNodeRemoved(INode node)
        {
            if (_eqnNameIndex == null) return;
            if (node is IEquationNode eq) removeFromNameIndex(eq, eq.Name);
        }

        internal void NameIndexOnNodeRenamed(INode node, string oldName, string newName)
        {
            if (_eqnNameIndex == null) return;             // not built; safe to skip — rebuild lazily
            if (!(node is IEquationNode eq)) return;
            // The node is re-added under its new name only if it was found under the old one;
            // otherwise the index is left unchanged.
            if (removeFromNameIndex(eq, oldName))
            {
                addToNameIndex(eq);                        // re-index under the new name
            }
        }

        /// <summary>
        /// `v` is passed as the case-sensitivity flag. The result is true if any equation node has
        /// this name, except when the only match is `sender` itself, so renaming a node to its own
        /// name is not a clash. With two nodes called X and `sender` being one of them, the result
        /// is still true.
        /// </summary>
        public bool HasEqnNodeOfName(string value, bool v, IEquationNode? sender)
        {
            var found = FindNodesByName(value, v);
            if (found == null)
            {
                return false;
            }

            if (found.Count == 1 && sender != null && found.First() == sender)
            {
                return false;
            }

            return found.Count > 0;
        }

        /// <summary>
        /// First looks for an equation node tagged with this standard name. If none is found and
        /// the fallback is on, it looks up the standard display name case-insensitively and, when
        /// `updateIfNeeded` is set, tags the node it found so later calls succeed on the first
        /// lookup.
        /// </summary>
        public IEquationNode FindStandardNode(StandardNameEnum nodeDescription, bool UseStandardNameIfNotFound, bool updateIfNeeded)
        {
            var standardNode = EquationNodes().Where(x => x.StandardName == nodeDescription).FirstOrDefault();
            if (standardNode != null)
            {
                return standardNode;
            }
            if (UseStandardNameIfNotFound)
            {
                // try using the name
                var nodeByStandardName = FindEqnNodeByName(StandardNodeNames.StandardNameForNode(nodeDescription), false);
                if (nodeByStandardName == null)
                {
                    return null;
                }
                if (updateIfNeeded)
                {
                    nodeByStandardName.StandardName = nodeDescription;
                }
                return nodeByStandardName;
            }
            return null;
        }

        /// <summary>
        /// With `ignorePOSNeg`, a trailing " POS" and then a trailing " BEG" are stripped
        /// (case-sensitive, including the space) before the lookup. For example, "Debt BEG POS"
        /// becomes "Debt BEG" and then "Debt". When several nodes match, the first one is returned.
        /// </summary>
        public IEquationNode FindEqnNodeByName(string nme, bool caseSensitive, bool ignorePOSNeg)
        {
            if (ignorePOSNeg)
            {
                if (nme.EndsWith(" POS"))
                {
                    nme = nme.Substring(0, nme.Length - "POS".Length -1);
                }

                if (nme.EndsWith(" BEG"))
                {
                    nme = nme.Substring(0, nme.Length - "BEG".Length -1);
                }
            }
            var asList = FindNodesByName(nme, caseSensitive);
            if (asList == null || !(asList.Any()))
            {
                return null;
            }

            return asList.First();
        }

        public IEquationNode FindEqnNodeByName(string nme, bool caseSensitive)
        {
            return FindEqnNodeByName(nme, caseSensitive, false);
        }

        /// <summary>
        /// Searches every node, groups included, with a linear scan rather than the equation-name
        /// index. A null or empty name, or a project with no nodes, gives null.
        /// </summary>
        public INode FindNodeByName(string name, bool caseSensitive)
        {
            if (string.IsNullOrEmpty(name))
            {
                return null;
            }

            if (!Nodes.Any())
            {
                return null;
            }

            if (caseSensitive)
            {
                return Nodes.Where(x => (x.Name ?? "") == (name ?? "")).FirstOrDefault();
            }

            var upperName = name.ToUpper();
            foreach (var node in Nodes)
            {
                var candidateName = node.Name.ToUpper() ?? "";
                if (upperName == candidateName)
                {
                    return node;
                }
            }

            return null;
        }

        /// <summary>
        /// Case-sensitive lookups scan all equation nodes for an exact match. Case-insensitive
        /// lookups use the index: first the upper-cased query exactly, then its trimmed form
        /// against trimmed names. For example, a query of "revenue " misses the exact key "REVENUE
        /// " but finds a node called "Revenue" through the trimmed key "REVENUE".
        /// </summary>
        public List<IEquationNode> FindNodesByName(string nme, bool caseSensitive)
        {
            if (string.IsNullOrEmpty(nme) || !EquationNodes().Any())
            {
                return new List<IEquationNode>();
            }

            if (caseSensitive)
            {
                return EquationNodes().Where(x => (x.Name ?? "") == (nme ?? "")).ToList();
            }

            ensureNameIndex();
            string upperNme = nme.ToUpper();
            if (_eqnNameIndex.TryGetValue(upperNme, out var exact) && exact.Count > 0)
            {
                // A copy of the bucket is returned, so callers can modify the result without
                // changing the index.
                return new List<IEquationNode>(exact);
            }

            string trimmed = upperNme.Trim();
            if (_eqnNameIndexTrimmed.TryGetValue(trimmed, out var loose) && loose.Count > 0)
            {
                return new List<IEquationNode>(loose);
            }

            return new List<IEquationNode>();
        }

        public IList<string> GetNodeNames(Predicate<INode> filter = null)
        {
            IList<string> x;
            if (filter != null)
            {
                x = Nodes.Where(n => filter(n)).Select(n => n.Name).ToList();
            }
            else
            {
                x = Nodes.Select(n => n.Name).ToList();
            }

            return x;
        }

        /// <summary>
        /// Goes through the base `Set` with no undo callback.
        /// </summary>
        public int FileVersion
        {
            get => _fileVersion;
            set => Set(nameof(FileVersion), ref _fileVersion, value);
        }

        /// The path + filename as a full path. 
        /// Does not end in slash
        public string FilePath
        {
            get => _filePath;
            set
            {
                // null and "" count as equal, so reassigning the same path raises no notification
                // and leaves the recovery path unchanged.
                if ((value ?? "") == (_filePath ?? ""))
                {
                    return;
                }

                _filePath = value;
                RaisePropertyChanged(nameof(FilePath));
                // A non-blank path puts the recovery file in the same folder, under a name that
                // starts with "~$" and is derived from the project's file name.
                if (!string.IsNullOrWhiteSpace(FilePath))
                {
                    //Excel has a hidden file
                    //takes the form ~$book1.xlsx if file is Book1.xlsx
                    FilePathForRecoveryBackup =
                        Path.Combine(Path.GetDirectoryName(FilePath), "~$" + Path.GetFileName(FilePath).Substring(2));
                }
                else
                {
                    // With no path, the recovery target becomes a new temporary file;
                    // `Path.GetTempFileName` creates that empty file on disk.
                    FilePathForRecoveryBackup = Path.GetTempFileName();
                }
            }
        }

        [JsonIgnore]
        public string FilePathForRecoveryBackup
        {
            get => _filePathForRecoveryBackup;
            set
            {
                // The change notification is raised only when the value actually changes (null and
                // "" count as equal).
                if ((value ?? "") != (_filePathForRecoveryBackup ?? ""))
                {
                    _filePathForRecoveryBackup = value;
                    RaisePropertyChanged(nameof(FilePathForRecoveryBackup));
                }
            }
        }
        /// <summary>
        /// True if the diagram has stray changes that haven't been saved 
        /// </summary>
        [JsonIgnore]
        public bool Dirty
        {
            get => _dirty;
            // Raises both `PropertyChanged` and `DirtyChanged` on every assignment, even if the
            // value is unchanged.
            set
            {
                _dirty = value;
                RaisePropertyChanged(nameof(Dirty));
                DirtyChanged?.Invoke(this, value);
            }
        }

        [JsonIgnore] public INodeFactory NodeFactory { get; set; }

        public ICollection<INode> Nodes
        {
            get { return _nodes; }
            // The cast means only a `ProjectItemSet<INode>` can be assigned; any other collection
            // type throws `InvalidCastException`. Assigning a new set drops the name index and
            // wires its add and remove callbacks to the index and undo hooks.
            set
            {
                _nodes = (ProjectItemSet<INode>)value;
                InvalidateNameIndex();
                if (_nodes is not null)
                {
                    _nodes.ItemAddedAction = OnNodeAdded;
                    _nodes.ItemRemovedAction = OnNodeRemoved;
                }
                
            }
        }

        /// <summary>
        /// Applies the flag to every link of every node; a link shared by two nodes is simply set
        /// twice.
        /// </summary>
        public void SelectAllLinks(bool selected)
        {
            foreach (var node in Nodes)
            {
                foreach (var link in node.GetAllLinks())
                {
                    link.Selected = selected;
                }
            }
        }

        public ObservableCollection<IReport> Reports
        {
            get => _reports;
            // Subscribes the dirty handler to every collection that is assigned, so any later add,
            // remove or reorder of reports marks the project dirty.
            private set
            {
                _reports = value;
                _reports.CollectionChanged += diagramDirtied;
            }
        }

        public ObservableCollection<INode> TopLevelNodes { get; private set; }

        /// <summary>
        /// The first top-level group flagged as unallocated, or null before `TopLevelNodes` exists.
        /// </summary>
        [JsonIgnore]
        public IGroupNode UnallocatedGroup => TopLevelNodes is null ?  null : TopLevelGroups.Where(x => x.IsUnallocatedGroup).FirstOrDefault();
        /// <summary>
        /// Unlike the other built-in group lookups, this one searches all nodes, not only the
        /// top-level ones.
        /// </summary>
        [JsonIgnore]
        public IGroupNode HeadersGroup => Nodes.OfType<IGroupNode>().Where(x => x.IsHeaderGroup).Any() ? Nodes.OfType<IGroupNode>().Where(x => x.IsHeaderGroup).First() : null;

        [JsonIgnore]
        public IGroupNode InputsGroup => TopLevelNodes is null ? null : TopLevelGroups.Where(x => x.IsInputsGroup).FirstOrDefault();

        /// <summary>
        /// Null before `TopLevelNodes` exists and also whenever the `DuplicateTimeSheets` option is
        /// off; callers such as `MoveAllFlagSectionsToTimeSheet` then do nothing.
        /// </summary>
        [JsonIgnore]
        public IGroupNode FactorsGroup => 
            TopLevelNodes == null 
            ? null : 
            !ModelMakerOptions.DuplicateTimeSheets? null :
                TopLevelGroups.Where(x => x.IsTimeAndFlagsGroup).FirstOrDefault();

        /// <summary>
        /// Finds or creates the optimisation group, reusing the cached field, then any top-level
        /// group flagged for optimisation, and otherwise asking the factory for a new one. It then
        /// makes sure the group is parented to this project, is in `Nodes` and `TopLevelNodes`, and
        /// is visible, and does the same for the historics group. The `Contains` checks mean
        /// repeated calls add nothing twice.
        /// </summary>
        public void MakeOptimisationGroupIfNeeded()
        {
            if (_optimisationGroup == null)
            {
                var optimisationSections = TopLevelGroups.Where(x => x.IsOptimisationGroup);
                if (optimisationSections.Any())
                {
                    _optimisationGroup = optimisationSections.First();
                }
                else
                {
                    _optimisationGroup = NodeFactory.OptimisationGroup(this);
                }
            }

            if (_optimisationGroup.Parent == null || _optimisationGroup.Parent != this)
            {
                _optimisationGroup.Parent = this;
            }
            if (!Nodes.Contains(_optimisationGroup))
            {
                Nodes.Add(_optimisationGroup);
            }

            if (!TopLevelNodes.Contains(_optimisationGroup))
            {
                TopLevelNodes.Add(_optimisationGroup);
            }

            _optimisationGroup.Visible = true;
            makeHistoricsGroupIfNeeded(_optimisationGroup);
        }

        /// <summary>
        /// The historics group is searched only among the optimisation group's direct child groups.
        /// Unlike the optimisation group, it is added to `Nodes` but not to `TopLevelNodes`.
        /// </summary>
        private void makeHistoricsGroupIfNeeded(IGroupNode optimisationGroup)
        {
            if (_historicsGroup == null)
            {
                var ohr = optimisationGroup.Children.OfType<IGroupNode>().Where(x => x.IsHistoricsSection);
                if (ohr.Any())
                {
                    _historicsGroup = ohr.First();
                }
                else
                {
                    _historicsGroup = NodeFactory.HistoricsGroup(optimisationGroup);
                }
            }

            if (_historicsGroup.Parent == null || _historicsGroup.Parent != this)
            {
                _historicsGroup.Parent = this;
            }
            if (!Nodes.Contains(_historicsGroup))
            {
                Nodes.Add(_historicsGroup);
            }

            _historicsGroup.Visible = true;
        }

        public IGroupNode OptimisationGroup
        {
            get => _optimisationGroup;
            // Assigning this group also sets `Dirty`, whether or not the value changed.
            set
            {
                Set(nameof(OptimisationGroup), ref _optimisationGroup, value);
                Dirty = true;
            }
        }
        public IGroupNode HistoricsGroup
        {
            get => _historicsGroup;
            set
            {
                Set(nameof(HistoricsGroup), ref _historicsGroup, value);
                Dirty = true;
            }
        }
        #region selection helpers

        [JsonIgnore]
        public Selection Selection { get; private set; }

        [JsonIgnore]
        public ObservableCollection<object> SelectionViewModels { get; private set; }
        #endregion

        #region construction

        /// <summary>
        /// Uses the shared `NodeFactory` instance; tests or hosts can pass a different factory
        /// through the other constructor.
        /// </summary>
        public Project() : this(ModelMaker.NodeFactory.Instance)
        {
        }

        public Project(INodeFactory nodeFactory)
        {
            // Setting `FilePath` first also derives an initial recovery path before any collection
            // exists.
            FilePath = "NewProject";
            NodeFactory = nodeFactory;
            // Collections must exist before the dirty handlers below are attached; `Reports` is
            // also subscribed inside its own setter.
            initialiseCollections();
            TopLevelNodes.CollectionChanged += diagramDirtied;
            Reports.CollectionChanged += diagramDirtied;
        }

        /// <summary>
        /// Stops any recovery timer and detaches from the static options event; a failure while
        /// detaching is ignored.
        /// </summary>
        ~Project()
        {
            closeRecoveryBackupifExists();
            try
            {
                ModelMakerOptions.RecoveryBackupEnabledChanged -= ModelMakerOptions_RecoveryBackupEnabledChanged;
            }
            catch (Exception)
            {
            }
        }

        private void initialiseCollections()
        {
            // Assigned through the `Nodes` setter so that the index and undo callbacks are wired
            // from the start.
            Nodes = new ProjectItemSet<INode>(this);
            TopLevelNodes = new UndoableCollection<INode>();
            Reports = new UndoableCollection<IReport>();
            Selection = new Selection(this);
            SelectionViewModels = new ObservableCollection<object>();
            ProblemsFound = new List<IProblem>();
            ProblemsSuppressedByUser = new List<string>();
        }

        private void diagramDirtied(object sender, NotifyCollectionChangedEventArgs e)
        {
            Dirty = true;
        }

        #endregion

        #region recovery backup

        /// <summary>
        /// Subscribing means a later change to the recovery option starts or stops the timer. If
        /// the option is already on, the timer starts at once.
        /// </summary>
        public void TurnOnRecoveryBackup()
        {
            ModelMakerOptions.RecoveryBackupEnabledChanged += ModelMakerOptions_RecoveryBackupEnabledChanged;
            if (ModelMakerOptions.RecoveryBackupEnabled)
            {
                startRecoveryBackup();
            }
        }

        public void TurnOffRecoveryBackup()
        {
            ModelMakerOptions.RecoveryBackupEnabledChanged -= ModelMakerOptions_RecoveryBackupEnabledChanged;
            closeRecoveryBackupifExists();
        }

        private void ModelMakerOptions_RecoveryBackupEnabledChanged()
        {
            if (ModelMakerOptions.RecoveryBackupEnabled)
            {
                startRecoveryBackup();
            }
            else
            {
                closeRecoveryBackupifExists();
            }
        }

        /// <summary>
        /// Any existing timer is closed first, so at most one timer is running. The option is in
        /// minutes: 5 gives 5 × 60 × 1000 = 300000 ms. `AutoReset` makes it repeat, and
        /// `System.Timers.Timer` raises `Elapsed` on a thread-pool thread, not the UI thread.
        /// </summary>
        private void startRecoveryBackup()
        {
            closeRecoveryBackupifExists();
            _recoveryBackup = new Timer();
            _recoveryBackup.Interval = ModelMakerOptions.RecoveryBackupInterval * 60 * 1000;
            _recoveryBackup.AutoReset = true;
            _recoveryBackup.Elapsed += recoveryBackupEvent;
            _recoveryBackup.Enabled = true;
        }

        /// <summary>
        /// Detaches the `Elapsed` handler and drops the reference, so the stopped timer can no
        /// longer trigger a save; calling it when no timer exists does nothing.
        /// </summary>
        public void closeRecoveryBackupifExists()
        {
            if (_recoveryBackup != null)
            {
                _recoveryBackup.Stop();
                _recoveryBackup.Enabled = false;
                _recoveryBackup.Elapsed -= recoveryBackupEvent;
                _recoveryBackup = null;
            }
        }

        private void recoveryBackupEvent(object sender, ElapsedEventArgs e)
        {
            // Passes true for `recoveryBackup`, so the periodic save leaves `FilePath` unchanged.
            Save(FilePathForRecoveryBackup, true);
        }

        #endregion

        #region load and save

        /// <summary>
        /// Loads a file as a component, not a full project, with auto-save off; the state of this
        /// instance is not used.
        /// </summary>
        public IProject LoadComponentInternal(string filePath)
        {
            return Load(filePath, false, false);
        }

        public static IProject Load(string filePath, bool fullProject, bool enableAutoSave)
        {
            return OBZLoadSave.LoadFromJson(filePath, fullProject, enableAutoSave);
        }

        public void RefreshLinks()
        {
            OBZLoadSave.refreshLinks(this);
        }

        public async Task<IProject> LoadAsync(string json, bool fullProject)
        {
            return await OBZLoadSave.LoadAsync(json, fullProject);
        }

        public bool Save()
        {
            return Save(FilePath, false);
        }

        /// <summary>
        /// `OBZLoadSave.Save` returns the path it actually wrote, and an empty result means the
        /// save failed. Only a normal save adopts that path as `FilePath`, which in turn recomputes
        /// the recovery path.
        /// </summary>
        public bool Save(string savePath, bool recoveryBackup = false)
        {
            var savedPath = OBZLoadSave.Save(this, savePath, "");
            if (string.IsNullOrEmpty(savedPath))
            {
                return false;
            }

            if (!recoveryBackup)
            {
                FilePath = savedPath;
            }

            return true;
        }

        #endregion

        #region copy and paste

        public SelectionCopy CopySelection()
        {
            return Selection.ToSelectionCopy();
        }

        /// <summary>
        /// Adds the clones held in `selectionCopy` to this project and returns a map from each
        /// original to its clone, or null when there is nothing to paste. Clones are renamed to
        /// unique names, and formulas that refer to copied equation nodes are rewritten to use the
        /// new names. The pasted items become the new selection.
        /// </summary>
        public Dictionary<INode, INode> PasteSelection(SelectionCopy selectionCopy)
        {
            if (selectionCopy == null)
            {
                return null;
            }

            var originalNodes = selectionCopy.OriginalItems.OfType<INode>();
            if (!originalNodes.Any())
            {
                return null;
            }

            var pastedNodes = selectionCopy.Items.OfType<INode>();
            var oldToNewNames = new Dictionary<string, string>();
            var originalToPasted = new Dictionary<INode, INode>();

            foreach (var pasted in pastedNodes)
            {
                // Every clone is attached to this project before it is renamed or inserted.
                pasted.Parent = this;
                if (pasted is GroupNode group)
                {
                    // A group whose original had no parent group is inserted into `TopLevelNodes`
                    // at the index equal to the number of built-in groups.
                    if (findOriginalOfClone((IGroupNode)group, selectionCopy)?.Group == null)
                    {
                        TopLevelNodes.Insert(NumberOfBuiltInGroups, group);
                    }

                    // A pasted group never keeps the built-in roles, so the project still has only
                    // one unallocated, inputs and time-and-flags group.
                    group.IsInputsGroup = false;
                    group.IsUnallocatedGroup = false;
                    group.IsTimeAndFlagsGroup = false;
                    group.Name = getUniqueGroupNodeName(Nodes, group, group.Group);

                    // The set holds the group and every descendant exactly once, so each is
                    // renamed and added once.
                    var groupAndDescendants = new HashSet<INode>(group.GetDescendants());
                    groupAndDescendants.Add(group);
                    var newNames = new Dictionary<INode, string>();
                    // New names are only computed and recorded in this loop; they are applied
                    // after the loop.
                    foreach (var node in groupAndDescendants)
                    {
                        string oldName = node.Name;
                        string newName;
                        if (node is IGroupNode)
                        {
                            newName = getUniqueGroupNodeName(Nodes, (IGroupNode)node, node.Group);
                        }
                        else
                        {
                            newName = getUniqueEquationNodeName(Nodes, (IEquationNode)node);
                        }

                        newNames.Add(node, newName);
                        if (node is IEquationNode)
                        {
                            // Only equation nodes go into the old-to-new map, because only their
                            // names appear in formulas.
                            oldToNewNames.Add(oldName, newName);
                        }

                        // Only items directly in the copy get an entry in the returned map; their
                        // descendants are added to the project but not mapped.
                        if (pastedNodes.Contains(node))
                        {
                            originalToPasted.Add((INode)selectionCopy.GetOriginalOfClone(node), node);
                        }

                        if (node.Parent == null)
                        {
                            node.Parent = pasted.Parent;
                        }

                        // The `Contains` check prevents adding a node twice when it is reached
                        // both as a pasted item and as a descendant.
                        if (!Nodes.Contains(node))
                        {
                            Nodes.Add(node);
                        }
                    }

                    // balances last, so their opening variables follow the renamed names
                    applyNodeNames(newNames.Where(x => !(x.Key is IStockNode)));
                    applyNodeNames(newNames.Where(x => x.Key is IStockNode));
                }
                else
                {
                    // A non-group clone is treated as an equation node: it is renamed, mapped,
                    // placed in the unallocated group if it has no group, and added to `Nodes`.
                    string oldName = pasted.Name;
                    pasted.Name = getUniqueEquationNodeName(Nodes, (IEquationNode)pasted);
                    if (pasted is IEquationNode)
                    {
                        oldToNewNames.Add(oldName, pasted.Name);
                    }

                    originalToPasted.Add((INode)selectionCopy.GetOriginalOfClone(pasted), pasted);
                    if (pasted.Group == null)
                    {
                        pasted.MoveToGroup(UnallocatedGroup);
                    }

                    if (!Nodes.Contains(pasted))
                    {
                        Nodes.Add(pasted);
                    }
                }
            }

            // Every pasted equation node is checked against every original equation node. Wherever
            // a pasted formula contains an original's equation-format name, that token is replaced
            // with the token for the new name. For example, a formula that refers to "Sales" ends
            // up referring to "Sales_1" when "Sales" was pasted as "Sales_1".
            var originalEqnNodes = allChildEqnNodes(originalNodes);
            foreach (var pastedEqn in allChildEqnNodes(pastedNodes))
            {
                foreach (var originalEqn in originalEqnNodes)
                {
                    updatePastedNodeFormula(pastedEqn, originalEqn, oldToNewNames);
                }
            }

            // The selection is replaced by the pasted items (top-level clones only, not their
            // descendants).
            Selection.Clear();
            foreach (var node in pastedNodes)
            {
                Selection.Add(node);
            }

            return originalToPasted;
        }

        /// <summary>
        /// Applies the names in the order the sequence yields them; the caller relies on this to
        /// rename non-balance nodes before balances.
        /// </summary>
        private void applyNodeNames(IEnumerable<KeyValuePair<INode, string>> enumerable)
        {
            foreach (var kvp in enumerable)
            {
                kvp.Key.Name = kvp.Value;
            }
        }

        /// <summary>
        /// Resolves the original for a clone: through the copy's own map when the clone is one of
        /// its items, by exact name for equation nodes, and through the group overload for groups.
        /// </summary>
        private INode findOriginalOfClone(INode node, SelectionCopy selectionCopy)
        {
            if (selectionCopy.Items.Contains(node))
            {
                return (INode)selectionCopy.GetOriginalOfClone(node);
            }

            if (node is IEquationNode)
            {
                return FindEqnNodeByName(node.Name, true);
            }

            return findOriginalOfClone((IGroupNode)node, selectionCopy);
        }

        /// <summary>
        /// Finds the original of a cloned group by name. A single same-named group is returned
        /// directly; with several, the first whose chain of ancestor names matches is chosen. Null
        /// if none matches.
        /// </summary>
        private INode findOriginalOfClone(IGroupNode cloneNode, SelectionCopy selectionCopy)
        {
            var sameNamed = Nodes.OfType<IGroupNode>().Where(x => x.Name == cloneNode.Name);
            if (!sameNamed.Any())
            {
                return null;
            }

            if (sameNamed.Count() == 1)
            {
                return sameNamed.First();
            }

            foreach (var candidate in sameNamed)
            {
                if (hasSameAncestorGroups(cloneNode, candidate))
                {
                    return candidate;
                }
            }

            return null;
        }

        /// <summary>
        /// Walks up both parent chains comparing group names. The check passes as soon as the
        /// clone's chain ends, so a clone at top level matches a candidate at any depth.
        /// </summary>
        private bool hasSameAncestorGroups(IGroupNode cloneNode, IGroupNode item)
        {
            if (cloneNode.Group == null)
            {
                return true;
            }

            if (item.Group == null)
            {
                return false;
            }

            return cloneNode.Group.Name == item.Group.Name && hasSameAncestorGroups(cloneNode.Group, item.Group);
        }

        /// <summary>
        /// Flattens equation nodes and the equation descendants of groups into one list, with
        /// duplicates removed.
        /// </summary>
        private static List<IEquationNode> allChildEqnNodes(IEnumerable<INode> pNodes)
        {
            var result = new List<IEquationNode>();
            foreach (var eqn in pNodes.OfType<IEquationNode>())
            {
                result.AddRange(allChildEqnNodes(eqn));
            }

            foreach (var group in pNodes.OfType<IGroupNode>())
            {
                result.AddRange(allChildEqnNodes(group));
            }

            return result.Distinct().ToList();
        }

        private static List<IEquationNode> allChildEqnNodes(IEquationNode pNode)
        {
            return new List<IEquationNode> { pNode };
        }

        private static List<IEquationNode> allChildEqnNodes(IGroupNode pNode)
        {
            return pNode.ChildrenEqnNodesIncludingSubGroups().ToList();
        }

        /// <summary>
        /// Replaces the text of the source node's formula token with the token for its new name
        /// using plain string replacement. Whenever the token occurs, the source node's name must
        /// be a key in the mapping, or the lookup throws.
        /// </summary>
        private static void updatePastedNodeFormula(IEquationNode tNode, IEquationNode tSourceNode, Dictionary<string, string> oldToNewNameMapping)
        {
            if (!string.IsNullOrEmpty(tNode.EquationOBXInternal) && tNode.EquationOBXInternal.Contains(tSourceNode.VarNameInEquationFormat))
            {
                tNode.EquationOBXInternal = tNode.EquationOBXInternal.Replace(tSourceNode.VarNameInEquationFormat,
                    VariableNode.varNameInternalFormat(oldToNewNameMapping[tSourceNode.Name]));
            }
        }

        public int NumberOfBuiltInGroups
        {
            get
            {
                // Counted once from the top-level groups flagged as built-in and then cached. A
                // read made before `TopLevelNodes` exists caches 0.
                if (_noOfBuiltIn == -1)
                {
                    if (TopLevelNodes == null)
                    {
                        _noOfBuiltIn = 0;
                    }
                    else
                    {
                        _noOfBuiltIn = TopLevelGroups.Where(x => x.IsBuiltIn).Count();
                    }
                }

                return _noOfBuiltIn;
            }
        }

        /// <summary>
        /// Adds the report after giving it a title not already used (case-insensitive), changing
        /// the title if needed. If "Summary" is taken, "Summary_1" is tried, then "Summary_2", and
        /// so on until a free one is found.
        /// </summary>
        private static INode addReportNodeWithUniqueName(ICollection<INode> reports, IReport asReport)
        {
            string nodeNameUpper = asReport.Title.ToUpper();
            var sameNamed = reports.OfType<IReport>().Where(x => (x.Title.ToUpper() ?? "") == (nodeNameUpper ?? ""));
            string trialNewName = asReport.Title;
            if (sameNamed.Any())
            {
                var ctr = 1;
                do
                {
                    trialNewName = asReport.Title + "_" + ctr.ToString();
                    ctr++;
                } while (reports.OfType<IReport>().Where(x => (x.Title.ToUpper() ?? "") == (trialNewName.ToUpper() ?? "")).Any());

                asReport.Title = trialNewName;
            }

            reports.Add((INode)asReport);
            return (INode)asReport;
        }

        /// <summary>
        /// Returns the node's own name if no equation node has it (case-insensitive). Otherwise it
        /// appends _1, _2, … and checks each candidate against the names of all nodes, groups
        /// included. For example, with "Cost" and "Cost_1" taken, the result is "Cost_2".
        /// </summary>
        private static string getUniqueEquationNodeName(ICollection<INode> nodes, IEquationNode node)
        {
            string nodeNameUpper = node.Name.ToUpper();
            var sameNamed = nodes.OfType<IEquationNode>().Where(x => (x.Name.ToUpper() ?? "") == (nodeNameUpper ?? ""));
            string trialNewName = node.Name;
            if (sameNamed.Any())
            {
                var ctr = 1;
                do
                {
                    trialNewName = node.Name + "_" + ctr.ToString();
                    ctr++;
                } while (nodes.Where(x => (x.Name.ToUpper() ?? "") == (trialNewName.ToUpper() ?? "")).Any());

                return trialNewName;
            }

            return node.Name;
        }

        /// <summary>
        /// A clash is detected on the fully qualified name, prefixed with the destination group's
        /// qualified name when one is given. Suffixed candidates are then checked against the plain
        /// names of all nodes. With no clash, the group keeps its name.
        /// </summary>
        private static string getUniqueGroupNodeName(ICollection<INode> nodes, IGroupNode node, IGroupNode destGroup)
        {
            string nodeNameUpper;
            if (destGroup == null)
            {
                nodeNameUpper = node.FullyQualifiedName.ToUpper();
            }
            else
            {
                nodeNameUpper = (destGroup.FullyQualifiedName + "." + node.FullyQualifiedName).ToUpper();
            }

            var sameNamed = nodes.OfType<IGroupNode>().Where(x => (x.FullyQualifiedName.ToUpper() ?? "") == (nodeNameUpper ?? ""));
            string trialNewName = node.Name;
            if (sameNamed.Any())
            {
                var ctr = 1;
                do
                {
                    trialNewName = node.Name + "_" + ctr.ToString();
                    ctr++;
                } while (nodes.Where(x => (x.Name.ToUpper() ?? "") == (trialNewName.ToUpper() ?? "")).Any());
            }

            return trialNewName;
        }

        #endregion

        #region predefined nodes

        /// <summary>
        /// Makes sure the built-in top-level groups exist, creating any that are missing. More than
        /// one unallocated, inputs, factors, checks or alerts group is an error and throws. The
        /// checks and alerts groups are then placed under the combined checks-and-alerts group, or
        /// removed when that group already has a child with the same name.
        /// </summary>
        public void EnsurePredefinedNodes()
        {
            // The `Where` queries are lazy, so each `Any` and `Count` re-reads `TopLevelNodes` at
            // the moment it runs.
            var topLevelGroups = TopLevelGroups;
            var unallocatedGroups = topLevelGroups.Where(g => g.IsUnallocatedGroup);
            var inputsGroups = topLevelGroups.Where(g => g.IsInputsGroup);
            var factorsGroups = topLevelGroups.Where(g => g.IsTimeAndFlagsGroup);
            var checksGroups = topLevelGroups.Where(g => g.IsChecksGroup);
            var alertsGroups = topLevelGroups.Where(g => g.IsAlertsGroup);
            var checksAndAlertsGroups = topLevelGroups.Where(g => g.IsChecksAndAlertsGroup);

            if (!unallocatedGroups.Any())
            {
                var unallocated = NodeFactory.UnallocatedGroupNode(this);
                TopLevelNodes.Add(unallocated);
            }
            else if (unallocatedGroups.Count() > 1)
            {
                throw new Exception(string.Format("Found {0} Unallocated groups.", unallocatedGroups.Count()));
            }

            if (!inputsGroups.Any())
            {
                var inputs = NodeFactory.InputGroupNode(this);
                TopLevelNodes.Add(inputs);
            }
            else if (inputsGroups.Count() > 1)
            {
                throw new Exception(string.Format("Found {0} Inputs groups.", inputsGroups.Count()));
            }

            if (!factorsGroups.Any())
            {
                var factors = NodeFactory.FactorsGroupNode(this);
                TopLevelNodes.Add(factors);
            }
            else if (factorsGroups.Count() > 1)
            {
                throw new Exception(string.Format("Found {0} Factor groups.", factorsGroups.Count()));
            }

            IGroupNode checksNode = checksGroups.FirstOrDefault();
            if (!checksGroups.Any())
            {
                // A newly made checks group is not added to `TopLevelNodes`; it goes straight into
                // the combined group below.
                checksNode = NodeFactory.ChecksGroupNode(this);
            }
            else if (checksGroups.Count() > 1)
            {
                throw new Exception(string.Format("Found {0} Check groups.", checksGroups.Count()));
            }

            IGroupNode alertsNode = alertsGroups.FirstOrDefault();
            if (!alertsGroups.Any())
            {
                alertsNode = NodeFactory.AlertsGroupNode(this);
            }
            else if (alertsGroups.Count() > 1)
            {
                throw new Exception(string.Format("Found {0} Alert groups.", alertsGroups.Count()));
            }

            IGroupNode checksAndAlertsNode;
            if (!checksAndAlertsGroups.Any())
            {
                checksAndAlertsNode = NodeFactory.ChecksAndAlertsGroupNode(this);
                TopLevelNodes.Add(checksAndAlertsNode);
            }
            else
            {
                checksAndAlertsNode = checksAndAlertsGroups.First();
            }

            if (checksAndAlertsNode != null)
            {
                if (checksNode != null)
                {
                    if (!checksAndAlertsNode.Children.Any(x => x.Name == checksNode.Name))
                    {
                        // The group is moved under the combined group and taken out of the
                        // top-level list, so it does not appear in both places.
                        checksNode.MoveToGroup(checksAndAlertsNode);
                        TopLevelNodes.Remove(checksNode);
                    }
                    else
                    {
                        // Built-in groups are not normally deletable, and `RemoveNode` returns
                        // early for such nodes, so the flag is set first. Ignoring warnings also
                        // skips the "cannot delete" alert for built-in groups.
                        checksNode.Deletable = true;
                        RemoveNode(checksNode, true);
                    }
                }

                if (alertsNode != null)
                {
                    if (!checksAndAlertsNode.Children.Any(x => x.Name == alertsNode.Name))
                    {
                        alertsNode.MoveToGroup(checksAndAlertsNode);
                        TopLevelNodes.Remove(alertsNode);
                    }
                    else
                    {
                        alertsNode.Deletable = true;
                        RemoveNode(alertsNode, true);
                    }
                }
            }
        }

        #endregion

        #region node undo

        /// <summary>
        /// Keeps the name index current, then records an undo entry whose undo removes the node and
        /// whose redo adds it back.
        /// </summary>
        protected void OnNodeAdded(INode node)
        {
            NameIndexOnNodeAdded(node);
            var undoable = new Undoable<INode>("Project.Nodes.AddNode", UndoAddNode, RedoAddNode, node, node);
            UndoManager.Instance.Add(undoable);
        }

        private void UndoAddNode(INode state)
        {
            Nodes.Remove(state);
        }

        private void RedoAddNode(INode state)
        {
            Nodes.Add(state);
        }

        /// <summary>
        /// Mirror of `OnNodeAdded`: the node leaves the index, and undo puts it back into `Nodes`.
        /// </summary>
        protected void OnNodeRemoved(INode node)
        {
            NameIndexOnNodeRemoved(node);
            var undoable = new Undoable<INode>("Project.Nodes.RemoveNode", UndoRemoveNode, RedoRemoveNode, node, node);
            UndoManager.Instance.Add(undoable);
        }

        private void UndoRemoveNode(INode state)
        {
            Nodes.Add(state);
        }

        private void RedoRemoveNode(INode state)
        {
            Nodes.Remove(state);
        }

        #endregion

        #region removal

        private bool isReportNode(INode node)
        {
            if (!(node is IEquationNode eqnNode))
            {
                return false;
            }

            return eqnNode.IsReportLineItem;
        }

        /// <summary>
        /// Turns every equation node inside the group, at any depth, into a placeholder in the
        /// unallocated group. Children are copied with `ToList` first because each move changes the
        /// group's child list. The groups themselves stay.
        /// </summary>
        private void makeNodeUnallocatedPlaceholder(IGroupNode tNode)
        {
            foreach (var child in tNode.Children.ToList())
            {
                if (child is IGroupNode)
                {
                    makeNodeUnallocatedPlaceholder((IGroupNode)child);
                }
                else
                {
                    makeNodeUnallocatedPlaceholder((IEquationNode)child);
                }
            }
        }

        /// <summary>
        /// True when at least one dependent of the node lies outside the group, so removing the
        /// node would break a formula elsewhere.
        /// </summary>
        private static bool hasLinksOutsideGroup(IEquationNode tNode, IGroupNode tGroup)
        {
            if (!tNode.HasDependents)
            {
                return false;
            }

            foreach (var dependent in tNode.Dependents)
            {
                if (!dependent.IsDescendantOf(tGroup))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Requires the node to have a group and the unallocated group to exist; the node is marked
        /// as a placeholder and then moved.
        /// </summary>
        private void makeNodeUnallocatedPlaceholder(IEquationNode eNode)
        {
            eNode.SetAsPlaceholder();
            eNode.Group.RemoveChild(eNode);
            UnallocatedGroup.Children.Add(eNode);
        }

        /// <summary>
        /// For an equation node, only turns it into a placeholder. For a group, each equation
        /// descendant that is used outside the group or appears on a report becomes a placeholder
        /// in the unallocated group, and every other descendant is removed. A balance takes its
        /// opening variable along, which is why opening balances are skipped by the filter. Finally
        /// the group is removed without warnings.
        /// </summary>
        internal void MakeUnallocatedPlaceholder(INode node)
        {
            if (node is IEquationNode eqnNode)
            {
                makeNodeUnallocatedPlaceholder(eqnNode);
                return;
            }

            var group = node as IGroupNode;
            if (group == null)
            {
                // Only equation nodes and groups are expected here; any other node type throws.
                throw new InvalidOperationException("unexpected node type being deleted");
            }

            if (!okToDeleteTLG(group))
            {
                return;
            }

            foreach (var child in group.ChildrenEqnNodesIncludingSubGroups().Where(x => !x.IsOpeningBalance))
            {
                if (hasLinksOutsideGroup(child, group) || child.IsReportLineItem)
                {
                    makeNodeUnallocatedPlaceholder(child);
                    if (child.IsBalance)
                    {
                        makeNodeUnallocatedPlaceholder(((IStockNode)child).InitialOpeningVariable);
                    }
                }
                else
                {
                    RemoveNode(child);
                    if (child.IsBalance)
                    {
                        RemoveNode(((IStockNode)child).InitialOpeningVariable);
                    }
                }
            }

            RemoveNode(group, true, true);
        }

        /// <summary>
        /// Built-in top-level groups cannot be deleted; the user is told and false is returned.
        /// </summary>
        private static bool okToDeleteTLG(IGroupNode tGroup)
        {
            if (tGroup.IsTopLevelNode && tGroup.IsBuiltIn)
            {
                Messaging.ShowAlert("You cannot delete " + tGroup.Name);
                return false;
            }

            return true;
        }

        internal void RemoveNode(INode node)
        {
            RemoveNode(node, false, true);
        }

        internal void RemoveNode(INode node, bool ignoreDeletionWarnings)
        {
            RemoveNode(node, ignoreDeletionWarnings, true);
        }

        /// <summary>
        /// Removes a node after a series of guards: not deletable, a built-in top-level group, a
        /// report confirmation the user declines, or an actuals link the user keeps. Any of these
        /// makes it return without doing anything. The removal itself runs inside one undo
        /// composite, so the unlinking, the removal from `Nodes` and the tree changes undo
        /// together.
        /// </summary>
        public void RemoveNode(INode node, bool ignoreDeletionWarnings, bool deleteReportLine)
        {
            if (node == null)
            {
                throw new ArgumentNullException(nameof(node));
            }

            if (!node.Deletable)
            {
                return;
            }

            var group = node as IGroupNode;
            if (!ignoreDeletionWarnings && group != null && !okToDeleteTLG(group))
            {
                return;
            }

            bool isReport = isReportNode(node);
            // The report prompt is shown only when warnings are not ignored, report lines are
            // being deleted and alerts are not suppressed; any answer other than Yes cancels the
            // removal.
            if (!ignoreDeletionWarnings && deleteReportLine && isReport && !UIGlobals.SuppressAlerts
                && Messaging.ShowAlert(node.Name + " is used on one or more reports. Deleting it will remove it from all reports. Do you want to continue?",
                    MsgBoxStyle.YesNo | MsgBoxStyle.Exclamation) != MsgBoxResult.Yes)
            {
                return;
            }

            if (!okToRemoveIfActualsNode(node))
            {
                return;
            }

            UndoManager.Instance.PushComposite("ProjectRemoveNode");
            if (Nodes.Contains(node))
            {
                // Links are cut only if the node is actually in this project.
                foreach (var link in node.GetAllLinks())
                {
                    link.Unlink();
                }
            }

            // Removing from `Nodes` fires `OnNodeRemoved`, so the index update and undo entry fall
            // inside the composite opened above.
            if (Nodes.Remove(node))
            {
                if (deleteReportLine && isReport)
                {
                    deleteAllReportLines(node);
                }

                // A top-level node is taken out of `TopLevelNodes`; any other node is taken out of
                // its parent group.
                if (node.IsTopLevelNode)
                {
                    try
                    {
                        TopLevelNodes.Remove(node);
                    }
                    catch (ArgumentOutOfRangeException)
                    {
                        Telemetry.SubmitIssue("Problem removing tlg", node);
                        Messaging.ShowAlert("Could not delete " + node.Name);
                    }
                }
                else
                {
                    node.Group.RemoveChild(node);
                }

                node.Parent = null;
                UndoManager.Instance.PopComposite(false);
                // If the formula editor is showing the removed node, it is cleared.
                HACK_TryClearSelectedEquationNode(node);
                return;
            }

            // When the node could not be removed from `Nodes`, the failure is reported and the
            // node is still detached from its group.
            UndoManager.Instance.PopComposite(false);
            if (Nodes.Contains(node))
            {
                Telemetry.SubmitIssue("attempted to delete node called " + node.Name + " but this failed for an unknown reason", node);
            }
            else
            {
                Telemetry.SubmitIssue("attempted to delete node called " + node.Name + " which is not in the project nodes", node);
            }

            if (node.Group != null)
            {
                node.Group.RemoveChild(node);
            }
        }

        /// <summary>
        /// Looks for a dependent that uses this node as its actuals and asks the user whether to
        /// detach it. The first such dependent decides the result: Yes detaches it and allows the
        /// removal, No blocks it. Non-equation nodes and nodes with no dependents pass straight
        /// through.
        /// </summary>
        private bool okToRemoveIfActualsNode(INode node)
        {
            if (!(node is IEquationNode eqnNode))
            {
                return true;
            }

            if (eqnNode.Dependents == null)
            {
                return true;
            }

            foreach (var dependent in eqnNode.Dependents)
            {
                if (dependent.HasActuals && dependent.Actuals == eqnNode)
                {
                    bool remove = askToRemoveActualsFrom(dependent, eqnNode.Name);
                    if (remove)
                    {
                        dependent.RemoveActuals();
                    }

                    return remove;
                }
            }

            return true;
        }

        /// <summary>
        /// Uses the message type that can remember an "always" or "never" choice; only a Yes answer
        /// counts as agreement.
        /// </summary>
        private bool askToRemoveActualsFrom(IEquationNode item, string actualsName)
        {
            return Messaging.ShowAlertAllowAlwaysNever(UserMessageType.DeleteActuals, new[] { actualsName, item.Name }, item.Parent) == MsgBoxResult.Yes;
        }

        private void HACK_TryClearSelectedEquationNode(INode removedNode)
        {
            var mainScreen = MainScreen.Instance;
            if (mainScreen != null && mainScreen.SchematicReportHandler.SelectedEquationNode == removedNode)
            {
                mainScreen.SchematicReportHandler.OnSelectedEquationNodeUpdated(null);
            }
        }

        /// <summary>
        /// Throws unless the node is an equation node used on a report. Each line is removed from
        /// its report, and then the node's list of lines is cleared.
        /// </summary>
        private static void deleteAllReportLines(INode node)
        {
            var eqnNode = node as IEquationNode;
            if (eqnNode == null || !eqnNode.IsReportLineItem)
            {
                throw new ArgumentException("Must be non-null and IEquationNode", nameof(node));
            }

            foreach (var line in eqnNode.ReportLines)
            {
                line.ParentReport.RemoveLine(line, false);
            }

            eqnNode.ReportLines.Clear();
        }

        /// <summary>
        /// A null array is treated as empty, so the call only opens and closes an empty undo
        /// composite.
        /// </summary>
        public void Delete(params INode[] nodes)
        {
            IEnumerable<INode> toDelete;
            if (nodes == null)
            {
                toDelete = Enumerable.Empty<INode>();
            }
            else
            {
                toDelete = nodes.AsEnumerable();
            }

            Delete(toDelete);
        }

        /// <summary>
        /// Builds one line per item in the form "Name, which is used by: A, B", each ending with
        /// CRLF.
        /// </summary>
        private static string itemsAndDepsAsList(IEnumerable<IEquationNode> withDeps)
        {
            var s = new StringBuilder();
            foreach (var item in withDeps)
            {
                s.Append(item.Name);
                s.Append(", which is used by: ");
                s.Append(namesAsCommaList(item.Dependents));
                s.Append("\r\n");
            }

            return s.ToString();
        }

        /// <summary>
        /// Expands the request to all deletable nodes plus their descendants. Equation nodes are
        /// deleted first and then groups left with no equation descendants, all inside one undo
        /// composite that is closed in `finally`, even when an exception is thrown.
        /// </summary>
        public void Delete(IEnumerable<INode> nodes)
        {
            var deletable = GetDeletableNodes(nodes);
            UndoManager.Instance.PushComposite("Delete");
            try
            {
                deleteEquationNodes(deletable.OfType<IEquationNode>());
                deleteEmptyGroupNodes(deletable.OfType<IGroupNode>());
            }
            finally
            {
                UndoManager.Instance.PopComposite(false);
            }
        }

        /// <summary>
        /// A group is removed only if no equation node is left anywhere under it; the list is
        /// copied first because removals change the collection.
        /// </summary>
        private void deleteEmptyGroupNodes(IEnumerable<IGroupNode> enumerable)
        {
            foreach (var group in enumerable.ToList())
            {
                if (!group.ChildrenEqnNodesIncludingSubGroups().Any())
                {
                    RemoveNode(group);
                }
            }
        }

        /// <summary>
        /// Silently removes every node that has, or comes to have, no dependents, then asks about
        /// each remaining node. Cancel stops the whole loop, No keeps that node, and Yes removes
        /// it.
        /// </summary>
        private void deleteEquationNodes(IEnumerable<IEquationNode> nodes)
        {
            foreach (var node in repeatedlyDeleteNodesWithNoDeps(nodes))
            {
                try
                {
                    bool? ok = userOKToDeleteItemsWithDependents(node);
                    if (!ok.HasValue)
                    {
                        return;
                    }

                    if (ok.Value)
                    {
                        RemoveNode(node, true);
                    }
                }
                catch (ArgumentOutOfRangeException)
                {
                    Messaging.ShowAlert("There was a problem removing " + node.Name);
                    Telemetry.SubmitIssue("Problem removing node", node);
                }
            }
        }

        /// <summary>
        /// Repeats removal passes until a pass removes nothing. For example, deleting A and B where
        /// A's formula uses B: pass 1 removes A, which has no dependents, and unlinking A leaves B
        /// with none; pass 2 removes B; pass 3 removes nothing and returns the empty remainder.
        /// </summary>
        private IEnumerable<IEquationNode> repeatedlyDeleteNodesWithNoDeps(IEnumerable<IEquationNode> deletableNodes)
        {
            var remaining = removeNodesWithNoDeps(deletableNodes);
            if (remaining.Count() == deletableNodes.Count())
            {
                return remaining;
            }

            return repeatedlyDeleteNodesWithNoDeps(remaining);
        }

        private IEnumerable<IEquationNode> removeNodesWithNoDeps(IEnumerable<IEquationNode> deletableNodes)
        {
            var remaining = new List<IEquationNode>();
            foreach (var node in deletableNodes)
            {
                if (node == null || node.HasDependents)
                {
                    remaining.Add(node);
                }
                else
                {
                    RemoveNode(node, true);
                }
            }

            return remaining;
        }

        /// <summary>
        /// Nodes without dependents pass without a prompt. Otherwise the user sees the list of
        /// dependents: Yes or OK gives true, No gives false, Cancel gives null, and any other
        /// result throws.
        /// </summary>
        private static bool? userOKToDeleteItemsWithDependents(IEquationNode asEqnNode)
        {
            if (asEqnNode == null || !asEqnNode.HasDependents)
            {
                return true;
            }

            var dependentNames = new StringBuilder();
            foreach (var dependent in asEqnNode.Dependents)
            {
                dependentNames.Append(dependent.Name);
                dependentNames.Append("\r\n");
            }

            var answer = Messaging.ShowAlert("The following items depend on '" + asEqnNode.Name + "':\r\n" + dependentNames.ToString()
                + "\r\nAre you sure you want to delete '" + asEqnNode.Name
                + "'? We recommend you remove it from the formulas of its dependents first. If you do not, Calmeto will add a placeholder for "
                + asEqnNode.Name + " the next time you validate or build the model, in order to keep it consistent.", MsgBoxStyle.YesNoCancel);
            switch (answer)
            {
                case MsgBoxResult.Ok:
                case MsgBoxResult.Yes:
                    return true;
                case MsgBoxResult.No:
                    return false;
                case MsgBoxResult.Cancel:
                    return null;
                default:
                    throw new InvalidOperationException("unknown message box result: " + answer.ToString());
            }
        }

        /// <summary>
        /// Only nodes that are deletable themselves start the expansion, but their descendants are
        /// added regardless of their own flag (`RemoveNode` checks each one again later). The
        /// `HashSet` drops duplicates when a node is both requested and a descendant.
        /// </summary>
        private static List<INode> GetDeletableNodes(IEnumerable<INode> nodes)
        {
            var deletable = nodes.OfType<INode>().Where(n => n.Deletable);
            var result = new HashSet<INode>();
            foreach (var node in deletable)
            {
                result.Add(node);
                foreach (var descendant in node.GetDescendants())
                {
                    result.Add(descendant);
                }
            }

            return result.ToList();
        }

        /// <summary>
        /// Joins names with ", ", for example [A, B, C] gives "A, B, C". The list must not be
        /// empty, because `Last()` throws on an empty list.
        /// </summary>
        private static string namesAsCommaList(List<IEquationNode> withDeps)
        {
            var s = new StringBuilder();
            for (var i = 0; i < withDeps.Count - 1; i++)
            {
                s.Append(withDeps[i].Name);
                s.Append(", ");
            }

            s.Append(withDeps.Last().Name);
            return s.ToString();
        }

        #endregion

        public void UpdateNodeColours()
        {
            foreach (var node in Nodes)
            {
                node.UpdateColour(false);
            }
        }

        /// <summary>
        /// Passes the flag through to every node, groups included.
        /// </summary>
        public void UpdateNodeColours(bool markUnusedAsNormal)
        {
            foreach (var node in Nodes)
            {
                node.UpdateColour(markUnusedAsNormal);
            }
        }

        public void Dump(bool showNodesCollection, bool showTree)
        {
            if (showNodesCollection)
            {
                foreach (var node in Nodes)
                {
                }
            }

            if (showTree)
            {
                foreach (var node in TopLevelNodes)
                {
                    DumpGroup((GroupNode)node);
                }

                foreach (var report in Reports)
                {
                    DumpReport((Report)report);
                }
            }
        }

        private void DumpGroup(GroupNode group)
        {
            foreach (var child in group.Children)
            {
                if (child is IGroupNode)
                {
                    DumpGroup((GroupNode)child);
                }
            }
        }

        private void DumpReport(Report report)
        {
            foreach (var line in report.ReportLines)
            {
            }
        }

        /// <summary>
        /// Static, so it is shared by every project in the process rather than saved with one.
        /// </summary>
        [JsonIgnore]
        public static IComponentIndex SuggestionIndexFile { get; set; }

        #region units

        /// <summary>
        /// Distinct unit names across equation nodes, compared case-insensitively and sorted; a new
        /// list is built on each read.
        /// </summary>
        [JsonIgnore]
        public List<string> UnitNamesInModel
        {
            get
            {
                var res = new List<string>();
                foreach (var unit in setUnitsInModelFromDiagram(this, null))
                {
                    var unitText = unit.ExternalRepresentation;
                    if (!containsCaseInsensitive(res, unitText))
                    {
                        res.Add(unit.ExternalRepresentation);
                    }
                }

                res.Sort();
                return res;
            }
        }

        private static bool containsCaseInsensitive(List<string> res, string unitText)
        {
            return res.Where(x => (x.ToUpper() ?? "") == (unitText.ToUpper() ?? "")).Any();
        }

        [JsonIgnore]
        public List<IUnit> UnitsInModel => setUnitsInModelFromDiagram(this, null);

        /// <summary>
        /// Collects one unit per distinct representation, compared trimmed and case-insensitively,
        /// so "kg" and " KG " count once; the first node seen supplies the unit. A node is skipped
        /// when its `UniqueID` matches `ignoreNode`'s.
        /// </summary>
        private static List<IUnit> setUnitsInModelFromDiagram(IProject diagram, IEquationNode ignoreNode)
        {
            var result = new List<IUnit>();
            string ignoreId;
            if (ignoreNode == null)
            {
                ignoreId = "";
            }
            else
            {
                ignoreId = ignoreNode.UniqueID;
            }

            foreach (var node in diagram.EquationNodes())
            {
                if (node.Units != null && (node.UniqueID ?? "") != (ignoreId ?? ""))
                {
                    var unitsText = node.Units.ExternalRepresentation.Trim();
                    if (!containsUnitOfName(result, unitsText))
                    {
                        result.Add(node.Units);
                    }
                }
            }

            return result;
        }

        private static bool containsUnitOfName(List<IUnit> result, string unitsAsString)
        {
            string upperUnits = unitsAsString.ToUpper();
            return result.Where(x => (x.ExternalRepresentation.Trim().ToUpper() ?? "") == (upperUnits ?? "")).Any();
        }

        #endregion

        #region time

        /// <summary>
        /// Removes every existing `TimeNode` and adds one fresh hidden node. Each removal and
        /// addition goes through the `Nodes` callbacks, so it is indexed and recorded for undo.
        /// </summary>
        private TimeNode initialiseTime()
        {
            var existingTimeNodes = Nodes.OfType<TimeNode>().ToList();
            if (existingTimeNodes != null && existingTimeNodes.Count > 0)
            {
                foreach (var existing in existingTimeNodes)
                {
                    Nodes.Remove(existing);
                }
            }

            var timeNode = new TimeNode();
            timeNode.Visible = false;
            Nodes.Add(timeNode);
            return timeNode;
        }

        /// <summary>
        /// Contains only the axes that have a time node, so the map can have 0, 1 or 2 entries.
        /// </summary>
        [JsonIgnore]
        public Dictionary<TimeAxis, ITimeNode> TimeNodes
        {
            get
            {
                var ret = new Dictionary<TimeAxis, ITimeNode>();
                var fast = TimeNode(TimeAxis.Primary);
                if (fast != null)
                {
                    ret.Add(TimeAxis.Primary, fast);
                }

                var slow = TimeNode(TimeAxis.Secondary);
                if (slow != null)
                {
                    ret.Add(TimeAxis.Secondary, slow);
                }

                return ret;
            }
        }

        /// <summary>
        /// Returns the first time node on the axis, or null; it scans `Nodes` on every call.
        /// </summary>
        public ITimeNode TimeNode(TimeAxis axis)
        {
            var matching = Nodes.OfType<ITimeNode>().Where(x => x.Axis == axis);
            if (!matching.Any())
            {
                return null;
            }

            return matching.First();
        }

        #endregion

        public string Password { get; set; }

        public bool ProtectBook
        {
            get => _protectBook;
            set
            {
                // Goes through the base `Set` with no undo callback.
                Set(nameof(ProtectBook), ref _protectBook, value);
            }
        }

        /// <summary>
        /// Returns a special kind of list that can be used as an auto-completion data source.
        /// </summary>
        [JsonIgnore]
        public IList<ICompletionData> VariablesListForAutoCompletion
        {
            get
            {
                var completionList = new List<ICompletionData>();
                // Items are sorted by upper-cased name, so the order does not depend on case.
                foreach (var eqn in EquationNodes().ToList().OrderBy(x => x.Name.ToUpper()).ToList())
                {
                    completionList.Add(new VariableCompletionData(eqn.Name));
                }

                return completionList;
            }
        }

        [JsonIgnore]
        public IList<ICompletionData> DimensionsListForAutoCompletion
        {
            get
            {
                var completionList = new List<ICompletionData>();
                var dims = Dimensions;
                // An empty list is returned when the model has no dimensions, so the editor can
                // still bind to it.
                if (dims == null || dims.Count == 0)
                {
                    return completionList;
                }
                // add all the dims from model
                for (var i = 0; i <= dims.Count - 1; i++)
                {
                    var dim = dims[i];
                    completionList.Add(new SubscriptCompletionData(dim.Name));
                }
                return completionList;
            }
        }

        public string Description
        {
            get;
            set;
        }

        /// <summary>
        ///     True if there is actualdata
        /// </summary>
        [JsonIgnore]
        public bool AddedActuals => ActualsHelper != null;

        public IActualsHelper ActualsHelper { get; set; }

        [JsonIgnore]
        public List<IStyle> ReportHeadingFormats
        {
            get
            {
                XLTemplateBook templ = ModelMakerOptions.Instance.TemplateBook;

                if (templ == null)
                {
                    return new List<IStyle>();  // can't set report heading formats without the templatebook
                }

                // Takes the template book's styles whose names start with "REPORT"
                // (case-insensitive); without a template book the list is empty.
                return templ.Styles.OfType<IStyle>().Where(x => x.Name.ToUpperInvariant().StartsWith("REPORT")).ToList();
            }
        }

        [JsonIgnore]
        public List<IProblem> ProblemsFound
        {
            get { return _problemsFound; }
            set
            {
                // Null is rejected, so `ProblemsFound` is never null after construction.
                if (value == null)
                {
                    throw new ArgumentNullException();
                }

                Set(nameof(ProblemsFound), ref _problemsFound, value);
            }
        }

        public List<string> ProblemsSuppressedByUser
        {
            get { return _problemsSuppressedByUser; }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                Set(nameof(ProblemsSuppressedByUser), ref _problemsSuppressedByUser, value);
            }
        }

        [JsonIgnore] public List<string> GetEquationNodeNames => EquationNodes().Select(x => x.Name).ToList();

        public Dictionary<NamedNumberFormat, string> StandardNumberFormats
        {
            get { return _stdFormats; }
            // Replacing the map also pushes each entry to `StyleApplier`, so loaded formats take
            // effect without a separate call.
            set
            {
                _stdFormats = value;
                if (value != null)
                {
                    foreach (var kvp in value)
                    {
                        StyleApplier.ModifyStandardNumberFormat(kvp.Key, kvp.Value);
                    }
                }
            }
        }

        public bool UseHybridTimeline { get; set; }

        [JsonIgnore]
        public IModelParser Parser { get; set; }

        #region utilityfunctions

        /// <summary>
        /// Drops the cached dimensions and name index so both are rebuilt on next use; `resetTime`
        /// also replaces all time nodes with a single new one.
        /// </summary>
        public void Reset(bool resetTime)
        {
            _dimensions = null;
            InvalidateNameIndex();
            if (resetTime)
            {
                initialiseTime();
            }
        }

        /// <summary>
        ///     Returns ones of class IEquationNode, cast. For time and for formula checking
        /// </summary>
        /// <returns></returns>
        public IEnumerable<IEquationNode> EquationNodes()
        {
            // Lazy; each enumeration re-filters `Nodes`, so callers that modify `Nodes` while
            // iterating should copy the result first.
            return Nodes.OfType<IEquationNode>();
        }

        public List<IEquationNode> FlagNodes()
        {
            // Flag nodes are equation nodes whose units are flags; nodes without units are
            // excluded.
            return EquationNodes().Where(x => x.Units != null && x.Units.IsFlag).ToList();
        }

        /// <summary>
        ///     Validate the equation. ParseEquation
        /// </summary>
        /// <param name="newEqn"></param>
        /// <param name="nodeBeingEdited"></param>
        /// <param name="autoAddNewPrecedents"></param>
        public bool ValidateEquation(string newEqn, IEquationNode nodeBeingEdited, bool addSpacesToFormula, bool autoAddNewPrecedents)
        {
            var valid = new DiagramValidator();
            // A node with no parent is attached to this project and placed in the unallocated
            // group before validation, and the event is reported.
            if (nodeBeingEdited.Parent == null)
            {
                // weird state, belt and braces
                Telemetry.SubmitIssue("Tried to validate an equation with no parent diagram. Name is " + nodeBeingEdited.Name);
                nodeBeingEdited.Parent = this;
                nodeBeingEdited.MoveToGroup(UnallocatedGroup);
            }

            var eqnOk = valid.ValidateNode(nodeBeingEdited, newEqn, true, addSpacesToFormula, autoAddNewPrecedents);

            // The formula-updated event is raised whether or not validation succeeded.
            SelectedEquationNodeFormulaUpdated?.Invoke(this, new EventArgs());

            return eqnOk;
        }

        /// <summary>
        /// Returns `defaultName` if it is free, otherwise the first free one of `defaultName_0`,
        /// `_1`, …. With "Var" and "Var_0" taken, the result is "Var_1". When asked, each
        /// candidate's balance opening name must be free as well.
        /// </summary>
        public string UnusedName(bool includeOpeningBalanceNames, string defaultName)
        {
            var ctr = 0;
            if (!nameExists(defaultName, includeOpeningBalanceNames))
            {
                return defaultName;
            }

            string trialName;
            do
            {
                trialName = defaultName + "_" + ctr.ToString();
                ctr++;
            } while (nameExists(trialName, includeOpeningBalanceNames));

            return trialName;
        }

        private bool nameExists(string testName, bool includeOpening)
        {
            if (FindEqnNodeByName(testName, false) != null)
            {
                return true;
            }

            if (includeOpening)
            {
                if (FindEqnNodeByName(StockNode.StandardOpeningName(testName), false) != null)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// The public overload always compares case-insensitively.
        /// </summary>
        public bool ContainsGroupNodeOfName(string groupName)
        {
            return ContainsGroupNodeOfName(groupName, false);
        }

        private bool ContainsGroupNodeOfName(string groupName, bool caseSens)
        {
            var groups = Nodes.OfType<IGroupNode>().ToList();
            if (groups.Any())
            {
                IEnumerable<IGroupNode> groupsWithName;
                if (caseSens)
                {
                    groupsWithName = groups.Where(x => (x.Name ?? "") == (groupName ?? ""));
                }
                else
                {
                    var groupNameUpper = groupName.ToUpper();
                    groupsWithName = groups.Where(x => (x.Name.ToUpper() ?? "") == (groupNameUpper ?? ""));
                }

                return groupsWithName.Any();
            }

            return false;
        }

        public IGroupNode GetGroupOfName(string groupName, bool caseSens)
        {
            if (Nodes.OfType<IGroupNode>().Any())
            {
                System.Collections.Generic.IEnumerable<IGroupNode> groups;
                if (caseSens)
                {
                    groups = Nodes.OfType<IGroupNode>().Where(x => (x.Name ?? "") == (groupName ?? ""));
                }
                else
                {
                    groups = Nodes.OfType<IGroupNode>().Where(x => (x.Name.ToUpper() ?? "") == ((groupName.ToUpper()) ?? ""));
                }

                if (groups.Any())
                {
                    return groups.First();
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Return IGroupNode of fullyQualifiedName
        /// </summary>
        /// <param name="fullyQualifiedName">the fullyQualifiedName</param>
        /// <returns>The group or null</returns>
        public IGroupNode GetGroupOfFullyQualifiedName(string fullyQualifiedName)
        {
            if (Nodes.OfType<IGroupNode>().Any())
            {
                IEnumerable<IGroupNode> groups = Nodes.OfType<IGroupNode>();

                return groups.Where(x => x.FullyQualifiedName == fullyQualifiedName).FirstOrDefault();
            }

            return null;
        }

        /// <summary>
        /// Skips placeholders and inputs because they have no formula to turn into a lambda. Stops
        /// at the first insertion that fails and returns false; lambdas already inserted stay.
        /// </summary>
        public bool MakeLambdasFromNodes(Application xlApp, IEnumerable<IEquationNode> pNodes, bool InsertPrecedentsAsLETs)
        {
            if (pNodes == null)
            {
                Messaging.ShowAlert("Nothing selected!");
                return false;
            }
            IEnumerable<IEquationNode> equationNodes = pNodes.Where(x => !x.IsPlaceholder && !x.IsInput);
            if (!equationNodes.Any())
            {
                Messaging.ShowAlert("Nothing with a formula was selected!");
                return false;
            }

            foreach (var item in equationNodes)
            {
                if (!ExcelManager.LambdaMaker.InsertLambda(xlApp, item, InsertPrecedentsAsLETs))
                    return false;
            }

            return true;
        }
        public bool MakeLambdasFromNodes(Application xlApp, bool InsertPrecedentsAsLETs)
        {
            return MakeLambdasFromNodes(xlApp, SelectedEquationNodes, InsertPrecedentsAsLETs);
        }

        /// <summary>
        ///     Find a report name that is unique in this model (optionally case sensitively)
        /// </summary>
        /// <param name="testName">the name to check</param>
        /// <param name="caseSensitive">true if needs to be case sensitive</param>
        /// <returns>the name itself if it is unique, otherwise a suggestion that is.</returns>
        public string FindUnusedReportName(string testName, bool caseSensitive)
        {
            // With no reports, any name counts as free. The first suffix tried is "_1", unlike
            // `UnusedName`, which starts at "_0".
            if (Reports == null || !Reports.Any())
            {
                return testName;
            }

            if (!containsReportOfName(testName, caseSensitive))
            {
                return testName;
            }

            var ctr = 0;
            string trialName;

            do
            {
                ctr++;
                trialName = testName + "_" + ctr.ToString();
            } while (containsReportOfName(trialName, caseSensitive));

            return trialName;
        }

        private bool containsReportOfName(string pName, bool caseSensitive)
        {
            if (Reports == null)
            {
                return false;
            }

            if (caseSensitive)
            {
                return Reports.Where(x => x.Title == pName).Any();
            }

            return Reports.Where(x => x.Title.ToUpper() == pName.ToUpper()).Any();
        }

        public string UnusedGroupName(string testName)
        {
            // The group list is taken once, so all candidates are checked against the same
            // snapshot; the comparison ignores case using the invariant culture.
            var groups = Nodes.OfType<IGroupNode>().ToList();
            if (!containsGroupCalled(groups, testName))
            {
                return testName;
            }

            var ctr = 0;
            string trialName;

            do
            {
                ctr++;
                trialName = testName + "_" + ctr.ToString();
            } while (containsGroupCalled(groups, trialName));

            return trialName;
        }

        private static bool containsGroupCalled(IEnumerable<IGroupNode> groups, string testName)
        {
            string testNameUpperInvariant = testName.ToUpperInvariant();
            return groups.Where(x => x.Name.ToUpperInvariant() == testNameUpperInvariant).Any();
        }

        /// <summary>
        /// A project override wins; otherwise the standard format for that name is returned.
        /// </summary>
        public string ExcelFormatForNumber(NamedNumberFormat item)
        {
            if (_stdFormats.ContainsKey(item))
            {
                return _stdFormats[item];
            }

            return StyleApplier.StandardExcelFormatForNamedNumberFormat(item);
        }

        /// <summary>
        ///     Ticket 4882. Hosts can change the number formats for TimeYearX, PercentX, etc.
        /// </summary>
        /// <param name="formatName"></param>
        /// <param name="format"></param>
        public void SetExcelFormatForNumber(NamedNumberFormat formatName, string format)
        {
            // Adds or replaces the override and pushes it to `StyleApplier` straight away.
            if (_stdFormats.ContainsKey(formatName))
            {
                _stdFormats[formatName] = format;
            }
            else
            {
                _stdFormats.Add(formatName, format);
            }

            StyleApplier.ModifyStandardNumberFormat(formatName, format);
        }

        public IStockNode AddNewBalance(INode targetNode)
        {
            var item = NodeFactory.StockNode(this);

            addAtCurrentLocation(item, targetNode);

            return item;
        }

        /// <summary>
        /// The new node goes into the target's group, or into the target itself when the target is
        /// a group. If the target is a direct child, the node takes the target's index and the
        /// target moves down one (index 3 becomes the new node, the target moves to 4). When the
        /// target is the group itself, its index is -1 and the node is appended at the end. With no
        /// target, the node goes into the unallocated group, which is created first if missing.
        /// </summary>
        private void addAtCurrentLocation(INode newNode, INode targetNode)
        {
            var groupOfTargetNode = GetTargetGroup(targetNode);

            if ((groupOfTargetNode != null) && (targetNode != null))
            {
                var targetNodeIdx = groupOfTargetNode.Children.IndexOf(targetNode);
                if (targetNodeIdx < 0)
                {
                    groupOfTargetNode.Children.Add(newNode);
                }
                else
                {
                    groupOfTargetNode.Children.Insert(targetNodeIdx, newNode);
                }
            }
            else
            {
                if (UnallocatedGroup == null)
                {
                    EnsurePredefinedNodes();
                }

                UnallocatedGroup.Children.Add(newNode);
            }
        }

        public IEquationNode AddNewVariable()
        {
            return AddNewVariable(null);
        }

        public IStockNode AddNewBalance()
        {
            return AddNewBalance(null);
        }

        public IEquationNode AddNewVariable(INode targetNode)
        {
            var item = NodeFactory.VariableNode(this);
            
            addAtCurrentLocation(item, targetNode);

            return item;
        }

        /// <summary>
        /// Returns the node itself when it is a group, otherwise its parent group, or null for a
        /// null target.
        /// </summary>
        private static IGroupNode GetTargetGroup(INode targetNode)
        {
            if (targetNode == null)
            {
                return null;
            }

            IGroupNode groupOfTargetNode = targetNode as IGroupNode;
            if (!(targetNode is IGroupNode))
            {
                if (targetNode == null)
                {
                    return null;
                }

                groupOfTargetNode = targetNode.Group;
            }

            return groupOfTargetNode;
        }

        #endregion

        #region serialised and nonserialised

        public Dictionary<string, int> MessageChoices { get; set; }

        #region Convenience wrappers to get children

        [JsonIgnore]
        public IInheritanceApplier InheritanceApplierInstance { get { return InheritanceApplier.Instance; } }
        [JsonIgnore]
        public IEnumerable<IGroupNode> TopLevelGroups => TopLevelNodes.OfType<IGroupNode>();

        /// <summary>
        /// Groups laid out as tables on their sheet, searched across all nodes.
        /// </summary>
        public IEnumerable<IGroupNode> TableSections => Nodes.OfType<IGroupNode>().Where(x => x.SheetXAxis == SheetXAxisType.Table);

        ///<summary>
        /// Returns names of all Scenarios and Cases
        /// </summary>
        [JsonIgnore]
        public List<string> CasesAndScenariosInModel {
            // Cases come first and scenarios after them; a name in both lists appears twice.
            get
            {
                List<string> res = new List<string>();
                res.AddRange(CasesInModel);
                res.AddRange(ScenariosInModel);
                return res;
            }
        } 

        [JsonIgnore]
        public bool ChartsInComparisonMode { get; set; }

        #endregion

        /// <summary>
        /// Debugging support: writes the JSON inside a model file (compressed or password
        /// protected) to a .json file beside it and returns that file's path.
        /// </summary>
        public string GetFileDebug(string fileName)
        {
            // The file text is first treated as compressed JSON; if that throws, the file is
            // decrypted with `RijndaelExample` and then decompressed. The result overwrites any
            // .json file of the same name.
            string text = File.ReadAllText(fileName);
            string json;
            try { json = StringCompressor.DecompressString(text); }
            catch (Exception) { json = StringCompressor.DecompressString(new RijndaelExample().DecryptStringFromFile(fileName)); }
            string target = Path.ChangeExtension(fileName, ".json");
            File.WriteAllText(target, json);
            return target;
        }

        #region messagehandlingchoices

        /// <summary>
        /// Returns 0 when no choice has been stored for the message, including when the map is
        /// still null.
        /// </summary>
        public int MessagesChoice(string messageName) // this is in the project per Ticket 5387
        {
            if (MessageChoices == null)
                return 0; //whatever it is, no choice has been made
            else
            {
                if (MessageChoices.ContainsKey(messageName))
                {
                    return MessageChoices[messageName];
                }
                else //not there
                    return 0; //whatever it is
            }
        }

        /// <summary>
        /// Creates the map on first use and replaces any earlier choice for the same message.
        /// </summary>
        public void SetMessagesChoice(string messageName, int messageChoice) // this is in the project per Ticket 5387
        {
            if (MessageChoices == null)
            {
                MessageChoices = new Dictionary<string, int>();
            }

            if (MessageChoices.ContainsKey(messageName))
            {
                MessageChoices.Remove(messageName); //lose old value
            }

            MessageChoices.Add(messageName, messageChoice);
        }

        #endregion

        #region Numberformats

        /// <summary>
        /// Each equation node is told to refresh its number format after unit formats change.
        /// </summary>
        public void OnNumberFormatsForUnitsUpdated()
        {
            foreach (var node in EquationNodes())
            {
                node.OnNumberFormatForUnitUpdated();
            }
        }

        #endregion

        #endregion

        public IProject FromJSONText(string projectDescription, bool fullProject)
        {
            return OBZLoadSave.FromJsonString(projectDescription, fullProject);
        }

        #region scenarios

        /// <summary>
        /// Turns each qualifying input into a lookup over a scenario dimension and creates or
        /// updates the scenario selector node. Inputs, and placeholders if requested, qualify
        /// unless they are dates, built-in time nodes, flags, constants (unless included), opening
        /// balances, actual inputs, already scenario-driven, in model-constants groups, or named
        /// "Active Scenario". Alerts are suppressed for the whole run and restored in `finally`.
        /// </summary>
        public void AddScenariosToInputs(bool moveInputsToScenarioSubsection, bool includePlaceholders,
            bool includeConstants, List<string> scenList,
            string scenarioSelectorName)
        {
            var itemsToScenariateise = EquationNodes()
                .Where(x => x.IsInput || (includePlaceholders && x.IsPlaceholder))
                .Where(x => !x.IsDate && !x.IsBuiltInTimeNode && !x.IsFlag && (includeConstants || !x.IsConstant))
                .Where(x => x.Group != null && !x.Group.IsModelConstantsGroupOrSubGroup && !x.IsOpeningBalance)
                .ToList()
                .Where(x => x.ScenarioSelectorDependent == null && !x.IsActualInput && x.Name != "Active Scenario")
                .ToList();

            MMDimension scenarioDimension = null;
            if (HasDimensions)
            {
                // An existing dimension named "Scenarios" is reused; otherwise one is built with
                // one element per name in `scenList`.
                scenarioDimension = Dimensions.Where(x => x.Name == "Scenarios").FirstOrDefault();
            }

            if (scenarioDimension == null)
            {
                scenarioDimension = new MMDimension("Scenarios", new MMElements(scenList.Select(x => new MMElement(x))));
            }

            var origSuppressAlerts = UIGlobals.SuppressAlerts;
                UIGlobals.SuppressAlerts = true;
            try
            {
                foreach (var item in itemsToScenariateise)
                {
                    var parentGroup = item.Group; // this is on this sheet
                    // The constant flag is read before the formula is replaced, then copied onto
                    // the new scenario precedents.
                    var oldWasConstant = item.IsConstant;
                    item.EquationOBXInternal = scenarioFormula(item, scenarioSelectorName, "Scenarios");

                    // Every precedent of the rewritten formula except the selector takes the
                    // item's units (cloned), its group, the scenario dimension and its constant
                    // flag.
                    foreach (var factor in item.Precedents)
                    {
                        if (factor.Name != scenarioSelectorName)
                        {
                            factor.Units = item.Units.Clone();
                            // move it too
                            factor.MoveToGroup(parentGroup);
                            factor.Dimensions.Add(scenarioDimension);
                            factor.IsConstant = oldWasConstant;
                        }
                    }

                    // (Ticket 6038)
                    if (moveInputsToScenarioSubsection)
                    {
                        // move inputs to scenariogroup
                        item.MoveToGroup(scenarioSubSection(parentGroup));
                    }
                }

                // The selector goes into the inputs group, or the unallocated group when there is
                // none; if neither exists this throws.
                IGroupNode destGroup = InputsGroup ?? UnallocatedGroup;
                if (destGroup == null)
                {
                    throw new NullReferenceException("Could not find the inputs or the unallocated group.");
                }

                // make factor name

                var scenSelector = FindEqnNodeByName(scenarioSelectorName, true);
                // The selector is found by its exact, case-sensitive name or created, then forced
                // to be a constant with unit "scenario", a value equal to the first scenario name
                // in quotes, and `scenList` as its allowed values. `scenList` must not be empty.
                if (scenSelector == null)
                {
                    scenSelector = NodeFactory.VariableNode(this);
                    scenSelector.Name = scenarioSelectorName;
                }
                scenSelector.MoveToGroup(destGroup);
                scenSelector.IsConstant = true;
                scenSelector.Units = new Unit("scenario");
                scenSelector.EquationOBXInternal = "\"" + scenList[0] + "\"";
                scenSelector.ValidValues = scenList;
            }
            finally
            {
                    UIGlobals.SuppressAlerts = origSuppressAlerts;
            }
        }

        /// <summary>
        /// Reuses the item group's child group named "Select Scenario" if there is one; otherwise
        /// creates it at position 0 of the item's group, collapsed by default.
        /// </summary>
        private static IGroupNode scenarioSubSection(IGroupNode itemWasInGroup)
        {
            IGroupNode subSection = itemWasInGroup.Children.OfType<IGroupNode>()
                .FirstOrDefault(x => x.Name == "Select Scenario");
            if (subSection != null)
            {
                return subSection;
            }

            var ret = itemWasInGroup.Parent.NodeFactory.GroupNode(itemWasInGroup.Parent);
             ret.MoveToGroup(itemWasInGroup, 0);   
            ret.Name = "Select Scenario";
            ret.CollapsedByDefault = true; // Ticket 6037
           
            return ret;
        }

        /// <summary>
        /// Builds LOOKUP(a, b, "c"), where a is the internal name token for the item's name plus "
        /// scenario", b is the token for the selector, and c is the array name. For item "Price",
        /// selector "Active Scenario" and array "Scenarios", that is LOOKUP(token of "Price
        /// scenario", token of "Active Scenario", "Scenarios"). The third argument is left out when
        /// the array name is empty.
        /// </summary>
        private static string scenarioFormula(IEquationNode item, string scenarioActiveName, string scenarioArray)
        {
            StringBuilder s = new StringBuilder();

            s.Append("LOOKUP("
                + VariableNode.varNameInternalFormat(item.Name + " scenario")
            );
            s.Append("," + VariableNode.varNameInternalFormat(scenarioActiveName));
            if (!string.IsNullOrEmpty(scenarioArray))
            {
                s.Append(",\"" + scenarioArray + "\"");
            }

            s.Append(")");
            return s.ToString();
        }


        #endregion

        #region scenariosandcaseshelper

        /// <summary>
        /// Reads scenario names from the row below `ScenarioPointer`, starting at the column of
        /// `SensitivityInputs` and moving right until the first empty cell or the Excel 2007 column
        /// limit; each name is trimmed. Both workbook names must exist, since neither lookup is
        /// guarded here.
        /// </summary>
        public List<string> ReadScenarioNamesFromModel(IWorkbook underlyingBook)
        {
            var scenarioList = underlyingBook.Names["ScenarioPointer"].RefersToRange;
            var testWs = scenarioList.Worksheet;
            var currRow = scenarioList.Row + 1;
            var currCol = underlyingBook.Names["SensitivityInputs"].RefersToRange.Column;
            var res = new List<string>();
            var fin = false;
            do
            {
                var ftext = testWs.Cells[currRow, currCol].Text;
                if (string.IsNullOrEmpty(ftext))
                {
                    fin = true;
                }
                else
                {
                    res.Add(ftext.Trim());
                }
                currCol += 1;
            } while (fin == false && currCol < GlobalConstants.GMaxColumnsExcel2007);

            return res;
        }


        #endregion

        #region Delegates

        /// <summary>
        /// `newDirty` carries the value just assigned to `Dirty`.
        /// </summary>
        public delegate void DirtyChangedEventHandler(object sender, bool newDirty);

        public delegate void SelectedEquationNodeFormulaUpdatedEventHandler(object sender, EventArgs args);

        public delegate void TimeUpdatedEventHandler();

        #endregion
    }
}
