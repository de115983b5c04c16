/*
 * Shows a project's units in an editable grid and hands the edits back to the caller. The
 * constructor sorts the units, adds the project's default unit if it is missing, and adds one row
 * for each non-empty, non-built-in unit, remembering which row belongs to which unit. The user
 * renames units, changes number formats, ticks options, deletes rows or picks a bold default row.
 * On OK the rows are compared with the original units and the dimensionless words are collected;
 * UpdatedNames, DimensionlessUnitWords and DefaultUnitText then carry the result to the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using FenbeRo;
using static Microsoft.VisualBasic.Interaction;

namespace ModelMaker
{
    internal partial class UnitManager : global::System.Windows.Forms.Form
    {
        private const int DimensionlessColumnIndex = 3;
        /// <summary>
        /// Rows deleted from the grid stay in this map; getUpdatedUnits finds them because their
        /// DataGridView is null.
        /// </summary>
        private Dictionary<IUnit, DataGridViewRow> _originalUnitToNewUnit;
        private Dictionary<IUnit, IUnit> _updatedUnits;
        private DataGridViewRow _defaultItem;
        private readonly IProject project;

        /// <summary>
        /// Ordinal, case-insensitive order on the external text, so "kg" and "KG" compare equal.
        /// </summary>
        private class UnitSorterCaseInsensitive : IComparer<IUnit>
        {
            public int Compare(IUnit x, IUnit y)
            {
                return StringComparer.OrdinalIgnoreCase.Compare(x.ExternalRepresentation, y.ExternalRepresentation);
            }
        }

        public UnitManager(List<IUnit> UnitsToShow, IProject Project)
        {
            InitializeComponent();
            // inits stuff not done via designer
            if (UnitsToShow is null)
            {
                throw new ArgumentNullException(nameof(UnitsToShow));
            }

            if (Project is null)
            {
                throw new ArgumentNullException(nameof(Project));
            }

            this.project = Project;
            this.StartPosition = FormStartPosition.CenterParent;
            // Sorts the caller's list in place.
            UnitsToShow.Sort(new UnitSorterCaseInsensitive());
            _originalUnitToNewUnit = new Dictionary<IUnit, DataGridViewRow>();
            // The match ignores case. A missing default unit is appended after the sort, so its
            // row comes last.
            if (Project.DefaultUnit is not null && !UnitsToShow.Where(x => (x.ExternalRepresentation.ToUpperInvariant() ?? "") == (Project.DefaultUnit.ExternalRepresentation.ToUpperInvariant() ?? "")).Any())
            {
                // unit list doesn't contain the default unit
                UnitsToShow.Add(Project.DefaultUnit);
            }

            foreach (IUnit unit in UnitsToShow)
            {
                // Units with empty text, built-in units and units already in the map get no row.
                if (!string.IsNullOrEmpty(unit.ExternalRepresentation) && !Unit.BuiltInUnit(unit) && !_originalUnitToNewUnit.ContainsKey(unit))
                {
                    // A custom format text becomes a column item, so the cell's value is one of
                    // the items the combo column lists.
                    if (!NumberFormatColumn.Items.Contains(FormatTextFromUnit(unit)))
                    {
                        _ = NumberFormatColumn.Items.Add(FormatTextFromUnit(unit));
                    }

                    // Values follow the column order: name, number format, row total,
                    // dimensionless.
                    int rowIndex = UnitsDataGridView.Rows.Add(new object[] { ListTextFromUnit(unit), FormatTextFromUnit(unit), unit.InsertRowTotal, unit.IsDimensionless });
                    DataGridViewRow row = UnitsDataGridView.Rows[rowIndex];
                    row.MinimumHeight = UnitsDataGridView.RowTemplate.Height;

                    // Units that the built-in rules already treat as neutral get a read-only
                    // dimensionless checkbox.
                    if (NeutralUnitWords.IsNeutralByBuiltInRules(unit.ExternalRepresentation))
                    {
                        row.Cells[3].ReadOnly = true;
                        row.Cells[3].ToolTipText = "Openbox always treats this as dimensionless";
                    }

                    if (unit.IsDefaultUnit(Project))
                    {
                        DefaultItem = row;
                    }

                    _originalUnitToNewUnit.Add(unit, row);
                }
            }

            // With no editable units the user is only asked for a new default unit. The early
            // return leaves the selection handler unattached.
            if (UnitsDataGridView.Rows.Count == 0)
            {
                string newUnit = Messaging.ShowInput("The model only has the built in units, which cannot be changed, and no default unit. Do you want to set a new default unit?", "");
                if (!string.IsNullOrEmpty(newUnit))
                {
                    Project.DefaultUnit = new Unit(newUnit) as IUnit;
                }

                return;
            }


            _btnUseForModel.Name = "btnUseForModel";
            _btnCancel.Name = "btnCancel";
            _btnDelete.Name = "btnDelete";
            _btnDefault.Name = "btnDefault";
            // Attached only after the rows are filled, so the row adds above do not run it.
            UnitsDataGridView.SelectionChanged += UnitsDataGridView_SelectionChanged;
        }

        /// <summary>
        /// Empty text is allowed. Otherwise the text must parse as a NamedNumberFormat name (the
        /// parse is case-sensitive) or pass StyleApplier's number-format check.
        /// </summary>
        private bool inputNumberFormatValid(string numberFormatText)
        {
            if (string.IsNullOrEmpty(numberFormatText))
            {
                return true;
            }

            if (Enum.TryParse(numberFormatText, out NamedNumberFormat nf))
            {
                return true;
            }
            else if (StyleApplier.IsValidNumberFormat(numberFormatText))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Make default needs exactly one selected row; Delete needs at least one.
        /// </summary>
        private void UnitsDataGridView_SelectionChanged(object sender, EventArgs e)
        {
            int selectedItemCount = UnitsDataGridView.SelectedRows.Count;
            btnDefault.Enabled = selectedItemCount == 1;
            btnDelete.Enabled = selectedItemCount >= 1;
        }

        /// <summary>
        /// Gives the combo text for a unit's format: Custom returns the unit's override string, and
        /// any format not listed falls back to "General".
        /// </summary>
        private static string FormatTextFromUnit(IUnit tUnit)
        {
            switch (tUnit.DefaultNumberFormat)
            {
                case NamedNumberFormat.Currency:
                    {
                        return "Currency";
                    }

                case NamedNumberFormat.Date:
                    {
                        return "Date";
                    }

                case NamedNumberFormat.Factor:
                    {
                        return "Factor";
                    }

                case NamedNumberFormat.Percent:
                    {
                        return "Percent";
                    }

                case NamedNumberFormat.Custom:
                    {
                        return tUnit.NumberFormatOverride;
                    }

                default:
                    {
                        return "General";
                    }
            }
        }

        public List<string> DimensionlessUnitWords { get; private set; }

        /// <summary>
        /// Collects the ticked grid names that the built-in rules do not already make neutral,
        /// deduplicated without regard to case. It then keeps project words that match no original
        /// or current unit name. Example: the project has ["each","foo"] and the row "each" is
        /// unticked; "each" is dropped because it is a known unit, and "foo" is kept.
        /// </summary>
        private List<string> collectDimensionlessUnitWords()
        {
            var result = new List<string>();

            var alreadyKnown = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            // units that were already known before editing
            foreach (IUnit beforeEdit in _originalUnitToNewUnit.Keys)
            {
                alreadyKnown.Add(beforeEdit.ExternalRepresentation.Trim());
            }

            foreach (DataGridViewRow row in UnitsDataGridView.Rows)
            {
                string expression = ((string)row.Cells[0].Value ?? "").Trim();
                if (expression.Length == 0)
                {
                    continue;
                }

                // Current names count as known too, so after a rename both the old and the new
                // name hold back the matching project words.
                _ = alreadyKnown.Add(expression);

                // A null or non-bool cell value counts as unticked.
                if (row.Cells[3].Value is bool isDim && isDim)
                {
                    // only add if we do not enforce it on our side:
                    if(!NeutralUnitWords.IsNeutralByBuiltInRules(expression) 
                        && !result.Contains(expression, StringComparer.OrdinalIgnoreCase))
                    {
                        result.Add(expression);
                    }
                }
            }


            foreach (string word in project?.DimensionlessUnitWords ?? new List<string>())
            {
                if (!alreadyKnown.Contains(word) && !result.Contains(word, StringComparer.OrdinalIgnoreCase))
                {
                    result.Add(word);
                }
            }

            return result;

        }


        /// <summary>
        /// Can be read only after OK; otherwise it throws. Keys are original units. A null value
        /// marks a deleted unit, and unchanged units are absent.
        /// </summary>
        public Dictionary<IUnit, IUnit> UpdatedNames
        {
            get
            {
                if (DialogResult == DialogResult.OK)
                {
                    return _updatedUnits;
                }
                else
                {
                    throw new InvalidOperationException();
                }
            }
        }

        /// <summary>
        /// The rows are read before the dialog result is set. Hide rather than Close keeps the grid
        /// alive, so DefaultUnitText can still be read afterwards.
        /// </summary>
        private void UseForModelPressed(object sender, EventArgs e)
        {
            _updatedUnits = getUpdatedUnits(_originalUnitToNewUnit);
            DimensionlessUnitWords = collectDimensionlessUnitWords();
            project.OnNumberFormatsForUnitsUpdated ();
            DialogResult = DialogResult.OK;
            Hide();
        }

        private void CancelPressed(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Hide();
        }

        /// <summary>
        /// The selection is copied first, because removing rows while enumerating SelectedRows
        /// would change that collection.
        /// </summary>
        private void DeletePressed(object sender, EventArgs e)
        {
            var selectedRows = new List<DataGridViewRow>();
            foreach (DataGridViewRow row in UnitsDataGridView.SelectedRows)
            {
                selectedRows.Add(row);
            }

            foreach (DataGridViewRow listViewItem in selectedRows)
            {
                UnitsDataGridView.Rows.Remove(listViewItem);
            }
        }

        /// <summary>
        /// A row no longer in the grid maps its unit to null; otherwise a unit is rebuilt from the
        /// row and kept only if it differs from the original.
        /// </summary>
        private Dictionary<IUnit, IUnit> getUpdatedUnits(Dictionary<IUnit, DataGridViewRow> nameListViewMap)
        {
            var updatedUnits = new Dictionary<IUnit, IUnit>();
            foreach (KeyValuePair<IUnit, DataGridViewRow> kvp in nameListViewMap)
            {
                if (kvp.Value == null || kvp.Value.DataGridView == null)
                {
                    updatedUnits.Add(kvp.Key, null);
                }
                else
                {
                    IUnit oldUnit = kvp.Key;
                    IUnit newUnit = unitFromDataGridRow(kvp.Value);
                    if (unitsAreDifferent(oldUnit, newUnit))
                    {
                        updatedUnits.Add(oldUnit, newUnit);
                    }
                }
            }

            return updatedUnits;
        }

        /// <summary>
        /// IsDimensionless is not compared; dimensionless changes are reported through
        /// DimensionlessUnitWords.
        /// </summary>
        private bool unitsAreDifferent(IUnit oldUnit, IUnit newUnit)
        {
            return oldUnit.ExternalRepresentation != newUnit.ExternalRepresentation ||
                oldUnit.DefaultNumberFormat != newUnit.DefaultNumberFormat ||
                oldUnit.NumberFormatOverride != newUnit.NumberFormatOverride ||
                oldUnit.InsertRowTotal != newUnit.InsertRowTotal;
        }

        private IUnit unitFromDataGridRow(DataGridViewRow value)
        {
            var unit = new Unit((string)value.Cells[0].Value);
            // check if it is a named number format, if not, then a user-defined one
            string numberFormatString = (string)value.Cells[1].Value;

            // IsDefined with the string needs an exact enum name, so "Percent" becomes Percent.
            // Text such as "0.00%" becomes Custom with that override if StyleApplier accepts it;
            // otherwise the new unit keeps its default format.
            if (Enum.TryParse(numberFormatString, out NamedNumberFormat numberFormatName) && Enum.IsDefined(typeof(NamedNumberFormat), numberFormatString))
            {
                unit.DefaultNumberFormat = numberFormatName;
            }
            else if (StyleApplier.IsValidNumberFormat(numberFormatString))
            {
                unit.DefaultNumberFormat = NamedNumberFormat.Custom;
                unit.NumberFormatOverride = numberFormatString;
            }

            // The row-total cell was filled with a bool in the constructor, so the cast expects a
            // bool there.
            unit.InsertRowTotal = (bool)value.Cells[2].Value;
            return unit;
        }

        /// <summary>
        /// Gets the string to basically show when "ToString" is called
        /// </summary>
        /// <returns></returns>
        public static string ListTextFromUnit(IUnit tunit)
        {
            return tunit.ExternalRepresentation;
        }

        private void btnDefault_Click(object sender, EventArgs e)
        {
            // Repeats the one-row rule of the selection handler and explains to the user why
            // nothing changed.
            if (UnitsDataGridView.SelectedRows.Count != 1)
            {
                _ = Messaging.ShowAlert("You must select a single unit to make the default", MsgBoxStyle.Exclamation);
                return;
            }

            DataGridViewRow newDefault = UnitsDataGridView.SelectedRows[0];
            if (newDefault == DefaultItem)
            {
                _ = Messaging.ShowAlert("The selected unit is already the default", MsgBoxStyle.Exclamation);
                return;
            }

            DefaultItem = newDefault;
        }

        /// <summary>
        /// Reads the default row's current name cell, so renaming that row changes this text; it is
        /// empty when no row is the default.
        /// </summary>
        public string DefaultUnitText
        {
            get
            {
                if (_defaultItem is null)
                {
                    return "";
                }
                else
                {
                    return (string)_defaultItem.Cells[0].Value;
                }
            }
        }

        private DataGridViewRow DefaultItem
        {
            get
            {
                return _defaultItem;
            }

            // Takes the bold font off the previous row and puts it on the new one; the value must
            // not be null.
            set
            {
                if (_defaultItem is not null)
                {
                    _defaultItem.DefaultCellStyle.Font = null;
                }

                _defaultItem = value;
                _defaultItem.DefaultCellStyle.Font = new System.Drawing.Font(UnitsDataGridView.DefaultCellStyle.Font, System.Drawing.FontStyle.Bold);
            }
        }

        /// <summary>
        /// The grid reuses one combo editor for many cells, so the handler is removed before it is
        /// added; this keeps it attached only once.
        /// </summary>
        private void UnitsDataGridView_EditingControlShowing(object sender, DataGridViewEditingControlShowingEventArgs e)
        {
            if (e.Control is DataGridViewComboBoxEditingControl combo)
            {
                combo.DropDownStyle = ComboBoxStyle.DropDown;        // allow free-text
                combo.AutoCompleteSource = AutoCompleteSource.ListItems;  // suggestions from Items
                combo.AutoCompleteMode = AutoCompleteMode.Append;         // inline completion

                // subscribe once per editor instance:
                combo.PreviewKeyDown -= DataGridViewComboBoxEditingControl_PreviewKeyDown;
                combo.PreviewKeyDown += DataGridViewComboBoxEditingControl_PreviewKeyDown;
            }
        }

        private void DataGridViewComboBoxEditingControl_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            if (sender is DataGridViewComboBoxEditingControl combo)
            {
                // Only act on Enter or Tab commit
                if (e.KeyCode == Keys.Enter || e.KeyCode == Keys.Return || e.KeyCode == Keys.Tab)
                {
                    string txt = combo.Text;
                    if (inputNumberFormatValid(txt))
                    {
                        if (!combo.Items.Contains(txt))
                        {
                            // create another user-defined number format
                            _ = NumberFormatColumn.Items.Add(txt);    // backing column
                            combo.Items.Add(txt);                     // current editor
                        }

                        if ((string)combo.SelectedItem != txt)
                        {
                            combo.SelectedItem = txt;                 // set selection before commit
                        }
                    }
                }
            }
        }

        private void UnitsDataGridView_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
            // Only the number-format column is checked. Cancelling keeps the editor open until the
            // text is valid.
            if (e.ColumnIndex == 1)
            {
                string numberFormat = (string)e.FormattedValue;
                if (!inputNumberFormatValid(numberFormat))
                {
                    e.Cancel = true; // stop default commit so editor doesn't exit early
                    _ = Messaging.ShowAlert("'" + numberFormat + "' is not a valid number format");
                }
            }
        }
    }
}
