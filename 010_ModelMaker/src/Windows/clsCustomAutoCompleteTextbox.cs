using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using FenbeRo;

namespace ModelMaker
{
	/// <summary>
	/// A text box that offers the matching names of a list below itself as the user types (all
	/// the time with EnableDropDown, or after the MagicKeyToEnable character, e.g. "["), and
	/// raises ItemSelected with the chosen name (in square brackets with UsingSquareBrackets).
	/// The names come from AutoCompleteList, or with GetListFromDiagram from the items in
	/// DiagramEquations; MasterAutoCompleteList is the full list AutoCompleteList was cut from.
	/// </summary>
	public class clsCustomAutoCompleteTextbox : TextBox
	{
		[Flags]
		public enum SelectOptions
		{
			OnTabPress = 1,
			OnEnterPress = 2,
			OnDoubleClick = 4
		}

		public class clsItemSelectedEventArgs : EventArgs
		{
			public clsItemSelectedEventArgs(string itemText)
			{
				ItemText = itemText;
			}

			public string ItemText { get; }
		}

		public delegate void ItemSelectedEventHandler(object sender, clsItemSelectedEventArgs e);

		public event ItemSelectedEventHandler ItemSelected;

		private readonly ListBox _list = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };
		private Form _popup;

		public clsCustomAutoCompleteTextbox()
		{
			_list.DoubleClick += (s, e) => selectCurrent();
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public List<string> AutoCompleteList { get; set; } = new List<string>();

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public List<string> MasterAutoCompleteList { get; set; } = new List<string>();

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IEnumerable<IEquationNode> DiagramEquations { get; set; }

		public bool GetListFromDiagram { get; set; }
		public FormBorderStyle AutoCompleteFormBorder { get; set; } = FormBorderStyle.None;
		public bool AutoFitToLines { get; set; }
		public bool EnableDropDown { get; set; }
		public bool EventsOff { get; set; }
		public string MagicKeyToEnable { get; set; }
		public bool OnEnterSelect { get; set; }
		public SelectOptions SelectionMethods { get; set; } = SelectOptions.OnTabPress;
		public bool ShowAutoCompleteOnFocus { get; set; }
		public bool UsingSquareBrackets { get; set; }

		/// <summary>The part of the text that names are matched against.</summary>
		public string TextToMatch { get; set; } = "";

		private IEnumerable<string> names()
		{
			if (GetListFromDiagram && DiagramEquations != null) { return DiagramEquations.Select(n => n.Name); }
			if (AutoCompleteList != null && AutoCompleteList.Any()) { return AutoCompleteList; }
			return MasterAutoCompleteList ?? new List<string>();
		}

		/// <summary>The text the list is matched against: all of it, or what follows the last magic key.</summary>
		private string currentWord()
		{
			string text = Text.Substring(0, Math.Min(SelectionStart, Text.Length));
			if (string.IsNullOrEmpty(MagicKeyToEnable)) { return text.Trim(); }
			int at = text.LastIndexOf(MagicKeyToEnable, StringComparison.Ordinal);
			return at < 0 ? null : text.Substring(at + MagicKeyToEnable.Length);
		}

		protected override void OnTextChanged(EventArgs e)
		{
			base.OnTextChanged(e);
			if (AutoFitToLines && Multiline)
			{
				Height = Math.Max(PreferredHeight, (Lines.Length + 1) * Font.Height);
			}
			if (EventsOff) { return; }
			string word = currentWord();
			if (word == null || (!EnableDropDown && string.IsNullOrEmpty(MagicKeyToEnable)))
			{
				hidePopup();
				return;
			}
			TextToMatch = word;
			showMatches();
		}

		protected override void OnGotFocus(EventArgs e)
		{
			base.OnGotFocus(e);
			if (ShowAutoCompleteOnFocus && !EventsOff)
			{
				TextToMatch = currentWord() ?? "";
				showMatches();
			}
		}

		protected override void OnLostFocus(EventArgs e)
		{
			base.OnLostFocus(e);
			if (_popup != null && !_popup.ContainsFocus) { hidePopup(); }
		}

		protected override bool IsInputKey(Keys keyData)
		{
			if (keyData == Keys.Tab && popupShown && (SelectionMethods & SelectOptions.OnTabPress) != 0) { return true; }
			return base.IsInputKey(keyData);
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			if (popupShown)
			{
				switch (e.KeyCode)
				{
					case Keys.Down:
						if (_list.SelectedIndex < _list.Items.Count - 1) { _list.SelectedIndex++; }
						e.Handled = true;
						return;
					case Keys.Up:
						if (_list.SelectedIndex > 0) { _list.SelectedIndex--; }
						e.Handled = true;
						return;
					case Keys.Escape:
						hidePopup();
						e.Handled = true;
						return;
					case Keys.Tab when (SelectionMethods & SelectOptions.OnTabPress) != 0:
					case Keys.Return when OnEnterSelect || (SelectionMethods & SelectOptions.OnEnterPress) != 0:
						selectCurrent();
						e.Handled = true;
						e.SuppressKeyPress = true;
						return;
				}
			}
			base.OnKeyDown(e);
		}

		private bool popupShown => _popup != null && _popup.Visible;

		private void showMatches()
		{
			string match = TextToMatch ?? "";
			var matches = names().Where(n => n != null && n.IndexOf(match, StringComparison.OrdinalIgnoreCase) >= 0)
				.OrderBy(n => n.StartsWith(match, StringComparison.OrdinalIgnoreCase) ? 0 : 1).ThenBy(n => n).ToList();
			if (!matches.Any())
			{
				hidePopup();
				return;
			}
			if (_popup == null)
			{
				_popup = new Form { FormBorderStyle = AutoCompleteFormBorder, ShowInTaskbar = false, StartPosition = FormStartPosition.Manual, TopMost = true, ControlBox = false, Text = "" };
				_popup.Controls.Add(_list);
			}
			_list.BeginUpdate();
			_list.Items.Clear();
			_list.Items.AddRange(matches.Cast<object>().ToArray());
			_list.SelectedIndex = 0;
			_list.EndUpdate();
			var below = PointToScreen(new Point(0, Height));
			_popup.Bounds = new Rectangle(below, new Size(Width, Math.Min(8, matches.Count) * _list.ItemHeight + 8));
			if (!_popup.Visible) { _popup.Show(FindForm()); }
			Focus();
		}

		private void hidePopup()
		{
			if (_popup != null && _popup.Visible) { _popup.Hide(); }
		}

		/// <summary>Puts the chosen name in place of the matched text and raises ItemSelected.</summary>
		private void selectCurrent()
		{
			if (!(_list.SelectedItem is string name)) { return; }
			hidePopup();
			string chosen = UsingSquareBrackets ? "[" + name + "]" : name;
			string before = Text.Substring(0, Math.Min(SelectionStart, Text.Length));
			string after = Text.Substring(Math.Min(SelectionStart, Text.Length));
			string keep = string.IsNullOrEmpty(MagicKeyToEnable) ? "" : before.Substring(0, Math.Max(0, before.Length - (TextToMatch ?? "").Length - (UsingSquareBrackets ? MagicKeyToEnable.Length : 0)));
			bool eventsOff = EventsOff;
			EventsOff = true;
			Text = keep + chosen + after;
			SelectionStart = (keep + chosen).Length;
			EventsOff = eventsOff;
			ItemSelected?.Invoke(this, new clsItemSelectedEventArgs(chosen));
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing) { _popup?.Dispose(); }
			base.Dispose(disposing);
		}
	}
}
