/*
 * Dialog for choosing which model variables to solve for. Autocomplete offers the names of
 * constant, non-input nodes, but Add and OK look names up across all nodes, ignoring case, and
 * accept a name only when exactly one node matches. Add inserts the name into the checked list in
 * ordinal order, and Remove deletes checked entries. OK turns every listed name into its node for
 * ChosenVars, or stops at the first name that no longer resolves to a single node.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using FenbeRo;

namespace ModelMaker
{
    public partial class frmOptimise
    {
        private List<IEquationNode> _possibleOptVars;
        private List<IEquationNode> _chosenVars;
        private List<IEquationNode> _allVars;

        public frmOptimise(List<IEquationNode> allVars, List<IEquationNode> currentOptList)
        {
            InitializeComponent();
            // Only these candidates feed the autocomplete list; _allVars is kept for name lookups.
            _possibleOptVars = allVars.Where(x => x.IsConstant && !x.IsInput).ToList();
            _allVars = allVars;

            var with1 = this.txtChooseVar;
            with1.MagicKeyToEnable = "[";
            with1.ShowAutoCompleteOnFocus = false;
            with1.EnableDropDown = false;
            with1.AutoCompleteSource = AutoCompleteSource.CustomSource;
            with1.AutoCompleteList = listOfNames(_possibleOptVars);
            with1.AcceptsReturn = false;

            _btnRemove.Name = "btnRemove";
            _btnAdd.Name = "btnAdd";
            _btnOK.Name = "btnOK";
            _btnCancel.Name = "btnCancel";
        }

        public List<IEquationNode> ChosenVars
        {
            // Null until OK is first clicked; after a failed OK it holds only the entries resolved
            // before the failure.
            get { return _chosenVars; }
        }

        private List<string> listOfNames(List<IEquationNode> pNodes)
        {
            List<string> list = new List<string>();
            foreach (var node in pNodes)
                list.Add(node.Name);
            return list;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            _chosenVars = new List<IEquationNode>();
            int i = default(int);
            ListViewItem item = default(ListViewItem);
            for (i = 0; i <= lstPossibleSolve.Items.Count - 1; i++)
            {
                item = lstPossibleSolve.Items[i];
                var nodes = getNodesOfName(item.Text);
                // A failing entry is alerted and removed, and returning without setting
                // DialogResult leaves the dialog open for another try.
                if (nodes == null || nodes.Count == 0)
                {
                    Messaging.ShowAlert(item.Text + " is not in the model.", MsgBoxStyle.Exclamation);
                    lstPossibleSolve.Items.Remove(item);
                    return;
                }
                if (nodes.Count > 1)
                {
                    Messaging.ShowAlert(item.Text + " is in the model more than once. Please correct the model so that it is only in once and then try again.", MsgBoxStyle.Exclamation);
                    lstPossibleSolve.Items.Remove(item);
                    return;
                }
                _chosenVars.Add(nodes.First());
            }
            DialogResult = System.Windows.Forms.DialogResult.OK;
            this.Hide();
        }

        private List<IEquationNode> getNodesOfName(string pName)
        {
            // Comparing via ToUpper makes the match case-insensitive, so "rate" matches both
            // "RATE" and "Rate" and counts as a duplicate.
            return _allVars.Where(x => (x.Name.ToUpper() ?? "") == (pName.ToUpper() ?? "")).ToList();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.Hide();
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            // Walks backwards so that removing an item does not shift the indexes still to be
            // visited.
            for (int index = lstPossibleSolve.Items.Count - 1; index >= 0; index--)
            {
                if (lstPossibleSolve.Items[index].Checked)
                {
                    lstPossibleSolve.Items[index].Remove();
                }
            }
        }

        private void btnAdd_Click(object sender, EventArgs e)
        {
            string newText = txtChooseVar.Text;
            // The count of matching nodes picks the case: none or several raise an alert, and
            // exactly one is added.
            switch (getNodesOfName(newText).Count)
            {
                case 0:
                    {
                        Messaging.ShowAlert(newText + " does not exist in the model.", MsgBoxStyle.Exclamation);
                        break;
                    }

                case 1:
                    {
                        insertText(newText);
                        break;
                    }

                default:
                    {
                        Messaging.ShowAlert(newText + " is in the model more than once. Please correct the model and try again.", MsgBoxStyle.Exclamation);
                        break;
                    }
            }
        }

        /// <summary>
        /// Keeps the list in ascending ordinal order, under which uppercase letters sort before
        /// lowercase. Example: with [B, D], inserting C compares above B (i=0) and below D (i=1),
        /// so it lands at index 1.
        /// </summary>
        private void insertText(string pText)
        {
            if (lstPossibleSolve.Items.Count == 0)
            {
                lstPossibleSolve.Items.Add(pText);
                return;
            }
            int i = 0;
            bool inserted = false;
            do
            {
                if (string.CompareOrdinal(pText, lstPossibleSolve.Items[i].Text) < 0)
                {
                    lstPossibleSolve.Items.Insert(i, pText);
                    inserted = true;
                }
                i++;
            } while (!(inserted || i >= lstPossibleSolve.Items.Count));
            // Nothing compared greater than pText, so i equals the item count and the text is
            // appended at the end.
            if (!inserted)
            {
                lstPossibleSolve.Items.Insert(i, pText);
            }
        }
    }
}
