using System;
using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using Newtonsoft.Json;

namespace ModelMaker
{
	/// <summary>
	/// What every report holds: its title, its project and its lines in order, with adding,
	/// removing and selecting lines; and the rules for report and sheet names (Excel's: at most
	/// 31 characters, none of / \ * ? ; [ ]) and for negated line names ("-Name" shows the item
	/// with its sign switched).
	/// </summary>
	public abstract class ReportBase : UndoableObject
	{
		public const string NegationPrefix = "-";
		public const int MaxNameLength = 31;

		private IProject _parent;
		private string _name = "";
		private IList<IReportLine> _reportLines = new UndoableCollection<IReportLine>();
		private IList<IReportLine> _reportLinesCalculated = new UndoableCollection<IReportLine>();
		private bool _isDuplicate;
		private bool _hasDefaultName;

		/// <summary>Sets the field and raises PropertyChanged when the value differs.</summary>
		public bool XSet<T>(string name, ref T field, T value)
		{
			return Set(name, ref field, value);
		}

		/// <summary>As XSet, and records the change for undo (undoRedoAction gets the value to restore).</summary>
		public bool XSet<T>(string name, ref T field, T value, Action<T> undoRedoAction, Action<T> redoAction = null)
		{
			if (undoRedoAction == null) { return XSet(name, ref field, value); }
			return Set(name, ref field, value, undoRedoAction, redoAction);
		}

		[JsonIgnore]
		public IProject Parent
		{
			get { return _parent; }
			set { Set(nameof(Parent), ref _parent, value); }
		}

		/// <summary>Attaches the report to a project (IReport has no Parent setter).</summary>
		public void ForceParent(IProject project)
		{
			Parent = project;
		}

		public string Name
		{
			get { return _name; }
			set
			{
				if (Set(nameof(Name), ref _name, value, state => _name = state))
				{
					RaisePropertyChanged(nameof(Title));
					HasDefaultName = false;
				}
			}
		}

		[JsonIgnore]
		public string Title
		{
			get { return Name; }
			set { Name = value; }
		}

		[JsonIgnore]
		public bool Initialising { get; set; }

		public bool IsDuplicate
		{
			get { return _isDuplicate; }
			set { Set(nameof(IsDuplicate), ref _isDuplicate, value); }
		}

		public bool HasDefaultName
		{
			get { return _hasDefaultName; }
			set { Set(nameof(HasDefaultName), ref _hasDefaultName, value); }
		}

		public IList<IReportLine> ReportLines
		{
			get { return _reportLines; }
			set { Set(nameof(ReportLines), ref _reportLines, value ?? new UndoableCollection<IReportLine>()); }
		}

		public IList<IReportLine> ReportLinesCalculated
		{
			get { return _reportLinesCalculated; }
			set { Set(nameof(ReportLinesCalculated), ref _reportLinesCalculated, value); }
		}

		[JsonIgnore]
		public abstract bool ShowOnReportSheet { get; }

		[JsonIgnore]
		public abstract bool AllowTitleChange { get; }

		#region Lines

		public void AddLine(IReportLine newLine)
		{
			AddLine(newLine, ReportLines.Count);
		}

		/// <summary>
		/// Inserts the line at the index (appended past the end) and makes this its report.
		/// </summary>
		public void AddLine(IReportLine newLine, int index)
		{
			if (newLine == null) { throw new ArgumentNullException(nameof(newLine)); }
			newLine.ParentReport = (IReport)this;
			if (index < 0 || index >= ReportLines.Count)
			{
				ReportLines.Add(newLine);
			}
			else
			{
				ReportLines.Insert(index, newLine);
			}
			if (Parent != null) { Parent.Dirty = true; }
		}

		/// <summary>
		/// Takes the line off the report and off its item's list of lines; with
		/// removeAssociatedSchematicNode the item goes from the project too.
		/// </summary>
		public void RemoveLine(IReportLine reportLine, bool removeAssociatedSchematicNode)
		{
			if (reportLine == null) { return; }
			UndoManager.Instance.PushComposite("Remove report line");
			try
			{
				ReportLines.Remove(reportLine);
				var node = reportLine.AssociatedSchematicNode;
				if (node != null)
				{
					node.ReportLines.Remove(reportLine);
					if (removeAssociatedSchematicNode && Parent != null)
					{
						Parent.RemoveNode(node, true, false);
					}
				}
				if (Parent != null) { Parent.Dirty = true; }
			}
			finally
			{
				UndoManager.Instance.PopComposite();
			}
		}

		public IReportLine SelectedReportNode()
		{
			return ReportLines?.FirstOrDefault(x => x != null && x.Selected);
		}

		/// <summary>
		/// Selects the line; without allowMultiSelect every other line is deselected first.
		/// </summary>
		public void SelectReportNode(IReportLine reportLine, bool allowMultiSelect = false)
		{
			if (!allowMultiSelect)
			{
				ClearSelection();
			}
			if (reportLine != null)
			{
				reportLine.Selected = true;
			}
		}

		public void ClearSelection()
		{
			if (ReportLines == null) { return; }
			foreach (var line in ReportLines.Where(x => x != null && x.Selected))
			{
				line.Selected = false;
			}
		}

		/// <summary>
		/// baseName itself when no line has it, else baseName 2, baseName 3, ...
		/// </summary>
		public string FindUnusedName(string baseName)
		{
			var used = new HashSet<string>((ReportLines ?? new List<IReportLine>()).Where(x => x != null).Select(x => x.Name.Trim().ToUpperInvariant()));
			if (!used.Contains(baseName.Trim().ToUpperInvariant())) { return baseName; }
			int i = 2;
			while (used.Contains((baseName + " " + i).Trim().ToUpperInvariant())) { i++; }
			return baseName + " " + i;
		}

		#endregion

		#region Names

		public static bool NameIsTooLong(string name)
		{
			return name != null && name.Length > MaxNameLength;
		}

		/// <summary>
		/// A sheet name Excel accepts: not empty, none of / \ * ? ; [ ], not HISTORY or STYLES.
		/// </summary>
		public static bool IsValidName(string name)
		{
			return GroupNode.IsValidName(name);
		}

		public static bool IsNameNegated(string name)
		{
			return name != null && name.TrimStart().StartsWith(NegationPrefix);
		}

		public static string GetUnnegatedName(string name)
		{
			if (!IsNameNegated(name)) { return name; }
			return name.TrimStart().Substring(NegationPrefix.Length).TrimStart();
		}

		public static string GetNegatedName(string name)
		{
			if (name == null || IsNameNegated(name)) { return name; }
			return NegationPrefix + name;
		}

		#endregion
	}

	/// <summary>
	/// ReportBase's name rules, written on the name itself (name.GetUnnegatedName()).
	/// </summary>
	public static class ReportNameExtensions
	{
		public static bool IsNameNegated(this string name) => ReportBase.IsNameNegated(name);
		public static string GetUnnegatedName(this string name) => ReportBase.GetUnnegatedName(name);
		public static string GetNegatedName(this string name) => ReportBase.GetNegatedName(name);
	}
}
