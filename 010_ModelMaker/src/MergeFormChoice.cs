/*
 * Lets the user pick one node, by name, from a set of merge targets. The MergeTargets setter
 * builds a sorted name list for every node, a placeholder-only list and an upper-cased set of
 * sub-total names, then binds the combo box to the full list. The radio buttons switch the combo
 * box between the two lists, and typing filters it. OK accepts only an exact name from the full
 * list, asking for confirmation on sub-totals, and hides the form so the caller can then read
 * ChosenVar.
 */
using System;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using FenbeRo;
using System.Linq;
using System.Windows.Forms;
#pragma warning disable CS0108
namespace ModelMaker
{
[Microsoft.VisualBasic.CompilerServices.DesignerGenerated]
sealed partial class MergeFormChoice :
	Form
{
	private global::System.Collections.Generic.List<string> _completeList;
	private global::System.Collections.Generic.List<string> _placeholders;
	/// <summary>
	/// Names are stored upper-cased so that cmdOK_Click can match them without regard to case.
	/// </summary>
	private global::System.Collections.Generic.List<string> _sumOfAbove;
	private global::System.Collections.Generic.Dictionary<string, FenbeRo.IEquationNode> _mergeTargets;
	private global::System.Collections.Generic.List<string> _currentList;
	private string _chosenVarName;
	private bool _changingText;
	internal MergeFormChoice()
	{
		InitializeComponent();
		this.StartPosition = global::System.Windows.Forms.FormStartPosition.CenterParent;
		_cmdOK.Name = "cmdOK";
		_cmdCancel.Name = "cmdCancel";
		_ComboBox1.Name = "ComboBox1";
		_rdoAll.Name = "rdoAll";
		_rdoPlaceholdersOnly.Name = "rdoPlaceholdersOnly";
	}

	public global::System.Collections.Generic.IEnumerable<FenbeRo.IEquationNode> MergeTargets
	{
		get
		{
			return _mergeTargets.Values;
		}
		set
		{
			if (value == null)
				throw new global::System.ArgumentNullException(nameof(value));
			_completeList = new global::System.Collections.Generic.List<string>();
			_placeholders = new global::System.Collections.Generic.List<string>();
			_sumOfAbove = new global::System.Collections.Generic.List<string>();
			_mergeTargets = new global::System.Collections.Generic.Dictionary<string, FenbeRo.IEquationNode>();
			// When several nodes share a name, only the first one is kept, in every list and in
			// the dictionary.
			foreach (FenbeRo.IEquationNode v in value)
			{
				string name = v.Name;
				if (!_completeList.Contains(name))
				{
					_completeList.Add(v.Name);
					_mergeTargets.Add(v.Name, v);
					if (v.IsPlaceholder)
						_placeholders.Add(name);
					if (v.IsSumOfAbove)
						_sumOfAbove.Add(name.ToUpper(System.Globalization.CultureInfo.CurrentCulture));
				}
			}

			_completeList.Sort();
			_placeholders.Sort();
			// If rdoAll is already checked, CheckedChanged does not fire, so the list is also
			// displayed explicitly below.
			rdoAll.Checked = true;
			displayNames(_completeList);
		}
	}

	private void displayNames(global::System.Collections.Generic.List<string> listToDisplay)
	{
		if (listToDisplay == null)
			return;
		global::System.Windows.Forms.ComboBox cb = ComboBox1;
		// The data source is cleared before Items.Clear, because WinForms does not allow the item
		// collection to be changed while a data source is bound.
		cb.DataSource = null;
		cb.Items.Clear();
		cb.DataSource = listToDisplay;
		cb.AutoCompleteMode = global::System.Windows.Forms.AutoCompleteMode.None;
	}

	public FenbeRo.IEquationNode ChosenVar
	{
		get
		{
			// This is null before OK is accepted and after Cancel, which sets the name to an empty
			// string.
			if (string.IsNullOrEmpty(_chosenVarName))
				return null;
			return _mergeTargets[_chosenVarName];
		}
	}

	private void cmbVarToMergeWith_TextChanged(object sender, System.EventArgs e)
	{
		// Setting DataSource and Text below raises TextChanged again, so this flag stops that
		// nested call from filtering a second time.
		if (_changingText)
			return;
		string txt = ComboBox1.Text;
		_changingText = true;
		_currentList = new global::System.Collections.Generic.List<string>();
		// This is a case-insensitive substring match, so typing "cost" keeps "Unit Cost" and
		// "COSTS".
		string capper = ComboBox1.Text.ToUpper();
		foreach (string s in _completeList)
		{
			if (s.ToUpper().Contains(capper))
				_currentList.Add(s);
		}
		ComboBox1.DataSource = _currentList.ToArray();

		// Rebinding the data source replaces the typed text, so the text is put back with the
		// caret at its end.
		ComboBox1.Text = txt;
		ComboBox1.SelectionStart = txt.Length;
		ComboBox1.SelectionLength = 0;

		_changingText = false;
	}

	public void SetListFromVars(global::System.Collections.Generic.IEnumerable<FenbeRo.IEquationNode> varCollection)
	{
		_completeList = new System.Collections.Generic.List<string>();
		foreach (VariableNode v in varCollection)
		{
			_completeList.Add(v.Name);
		}
	}

	private void MergeFormChoice_Activated(object sender, System.EventArgs e)
	{
		_currentList = _completeList;
	}

	private void cmdOK_Click(object sender, System.EventArgs e)
	{
		string newChosenVar = ComboBox1.Text;
		// The match is case-sensitive, so the text must equal an existing name exactly, for
		// example one chosen from the list.
		if (_completeList.Contains(newChosenVar))
		{
			if (_sumOfAbove.Contains(newChosenVar.ToUpper()))
			{
				if (Messaging.ShowAlert(newChosenVar + " is a sub-total. Merging with it will change it to a normal calculation. This may have unexpected effects on your reports. Do you want to continue?", MsgBoxStyle.YesNo) != MsgBoxResult.Yes)
					return;
			}
			_chosenVarName = newChosenVar;
			// The form is hidden rather than closed, so the caller can still read ChosenVar.
			this.Hide();
		}
		else
		{
			Messaging.ShowAlert("You must select one of the existing variables.", MsgBoxStyle.Exclamation);
		}
	}

	private void cmdCancel_Click(object sender, System.EventArgs e)
	{
		_chosenVarName = "";
		this.Hide();
	}

	private void rdoBoth_CheckedChanged(object sender, System.EventArgs e)
	{
		if (rdoAll.Checked)
			displayNames(_completeList);
	}

	private void rdoPlaceholdersOnly_CheckedChanged(object sender, System.EventArgs e)
	{
		if (rdoPlaceholdersOnly.Checked)
			displayNames(_placeholders);
	}
}
}
