/*
 * Dialog for creating a new array (dimension) in a project or editing an existing one, chosen by
 * which constructor is used. The edit constructor fills the controls from the existing dimension
 * and locks the element type; the create constructor starts blank and keeps the project's
 * dimension collection. On OK, btnOK_Click either rewrites the edited dimension through
 * updateSubscript or builds and adds one through createNewSubscript, each inside an undo
 * composite. A rejected input leaves the dialog open, and the caller reads
 * AddedOrModifiedDimension once the dialog reports OK.
 */
using FenbeRo;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;

namespace ModelMaker
{
    partial class newSubscript
    {

        private string _oldName;
        /// <summary>
        /// Result handed back through AddedOrModifiedDimension; stays null until OK succeeds, and
        /// in edit mode becomes the same object that was passed in.
        /// </summary>
        private MMDimension _addedDimension;
        private readonly bool _editMode;
        private readonly MMDimension _subToEdit;
        /// <summary>
        /// Set only by the edit constructor and read only on the edit path (projectHasArrayOfName);
        /// the create path uses _projectDims instead, which only the create constructor sets.
        /// </summary>
        private readonly IProject project;
        private readonly MMDimensions _projectDims;

        /// <summary>
        /// called to edit an existing array
        /// </summary>
        /// <param name="subscriptToEdit"></param>
        /// <param name="project"></param>
        public newSubscript(MMDimension subscriptToEdit, IProject project) : base()
        {
            InitializeComponent();
            if (subscriptToEdit == null)
                throw new ArgumentNullException(nameof(subscriptToEdit));
            txtName.Text = subscriptToEdit.Name;
            _oldName = txtName.Text;
            txtName.Enabled = true;
            txtElements.Text = commaSeparatedList(subscriptToEdit.Elements);
            this._subToEdit = subscriptToEdit;
            this.project = project;
            _editMode = true;
            // The combo text mirrors the dimension's runtime type and is then disabled, since
            // updateSubscript keeps the same dimension object and therefore its type.
            if (subscriptToEdit is MMDimensionDate)
                cmbElementsType.Text = "Date";
            else if (subscriptToEdit is MMDimensionNumeric)
                cmbElementsType.Text = "Numeric";
            else
                cmbElementsType.Text = "Other/Standard";
            cmbElementsType.Enabled = false;
            // Segments ticks the separate-report box and Alternatives clears it, the inverse of
            // AltSegmentType; any other value, such as Unknown, throws and the dialog is not
            // built.
            switch (subscriptToEdit.AlternativesOrSegments)
            {
                case SubscriptTreatmentType.Segments:
                    chkSeparateReport.Checked = true;
                    break;
                case SubscriptTreatmentType.Alternatives:
                    chkSeparateReport.Checked = false;
                    break;
                default:
                    throw new InvalidOperationException("Unknown array type");
            }
            chkSeparateReport.Enabled = true;
            _btnOK.Name = "btnOK";
            _btnCancel.Name = "btnCancel";
        }

        /// <summary>
        /// called to create a new array
        /// </summary>
        /// <param name="project"></param>
        public newSubscript(IProject project)
        {
            if (project == null)
                throw new ArgumentNullException(nameof(project));
            InitializeComponent();
            StartPosition = FormStartPosition.CenterParent;
            _addedDimension = null;// this is the return value
            _editMode = false;//would be true if we were editing an array
            cmbElementsType.Text = "Other/Standard";
            cmbElementsType.Enabled = true;
            chkSeparateReport.Checked = false;
            _projectDims = project.Dimensions;
            _btnOK.Name = "btnOK";
            _btnCancel.Name = "btnCancel";
        }

        /// <summary>
        /// Get the dimension in use once we are finshed.  If we have modified a dimension this is the way to find out which one
        /// </summary>
        public MMDimension AddedOrModifiedDimension
        {
            get { return _addedDimension; }
        }
        /// <summary>
        /// Joins element names with commas: elements A, B, C build "A,B,C," and the trailing comma
        /// is trimmed to give "A,B,C"; a null or empty collection gives "".
        /// </summary>
        private static string commaSeparatedList(MMElements elems)
        {
            var result = "";
            if (elems == null || elems.Count == 0)
                return "";
            foreach (var elem in elems)
            {
                result = result + elem.Name + ",";

            }
            return result.TrimEnd(',');
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // AltSegmentType only returns Segments or Alternatives, so this check passes for
            // either checkbox state.
            if (!selectionValid(chkSeparateReport.Checked))
            {
                Messaging.ShowAlert("Those options are not valid. Please try again");
                return;
            }
            if (_editMode)
            {
                //the user wants to edit the array
                if (updateSubscript(txtElements.Text.Split(','), _subToEdit, chkInputsForElements.Checked, AltSegmentType(chkSeparateReport.Checked), txtName.Text))
                    _addedDimension = _subToEdit;
                else
                    return;
            }
            else
            {
                //create a new array
                createNewSubscript();
                // Every rejected input in createNewSubscript shows its own alert and returns
                // before _addedDimension is set, so the dialog stays open for another try.
                if (_addedDimension == null)
                    return;
            }
            DialogResult = System.Windows.Forms.DialogResult.OK;
            Hide();
        }

        private static SubscriptTreatmentType AltSegmentType(bool separateReports)
        {
            if (separateReports)
            {
                return SubscriptTreatmentType.Segments;
            }
            else
            {
                return SubscriptTreatmentType.Alternatives;
            }
        }

        private static bool selectionValid(bool separateReports) => AltSegmentType(separateReports) != SubscriptTreatmentType.Unknown;

        private void createNewSubscript()
        {
            // Duplicate names are rejected before anything is built, so no undo composite is
            // opened in this case.
            if (subscriptExists(_projectDims, txtName.Text))
            {
                Messaging.ShowAlert("That array already exists", MsgBoxStyle.Exclamation);
                return;
            }

            MMDimension dim;
            //check whether it will be numeric or date
            var elemType = getSubscriptType(cmbElementsType);
            // Any text other than "Numeric" or "Date", including "Other/Standard", builds a plain
            // MMDimension.
            switch (elemType)
            {
                case SubscriptType.numeric:
                    dim = new MMDimensionNumeric(txtName.Text);
                    break;

                case SubscriptType.date:
                    dim = new MMDimensionDate(txtName.Text);
                    break;

                default:
                    dim = new MMDimension(txtName.Text);
                    break;
            }
            // New arrays accept both commas and semicolons as separators, as the single-element
            // alert tells the user.
            var split = new[] { ',', ';' };
            MMElements newElements;
            try
            {
                // Elements are checked against the freshly built dimension, so the chosen type
                // matters; an invalid element throws and is reported with a hint to change the
                // type.
                newElements = MMElements.GetInstanceIfElementsValid(txtElements.Text.Split(split), dim);
            }
            catch (CalmetoElementInvalidException ex)
            {
                Messaging.ShowAlert(ex.Message + "\nPlease check that you have chosen the right type of array (e.g. numeric) and try again.");
                return;
            }
            if (newElements == null)
            {
                Messaging.ShowAlert("Could not find any elements. Please try again.");
                return;
            }
            // A single element is refused: text such as "a b c" with no separators splits into one
            // piece.
            if (newElements.Count == 1)
            {
                Messaging.ShowAlert("There only seems to be one element in that array. You need to separate elements with commas or semi-colons.");
                return;
            }
            // The composite is opened only after every check has passed, so no early return leaves
            // it open. The element, flag and project changes below form one undo entry.
            UndoManager.Instance.PushComposite("CreateNewSubscript");
            dim.Elements.AddRange(newElements);
            dim.ElementsAsInputs = chkInputsForElements.Checked;
            dim.AlternativesOrSegments = AltSegmentType(chkSeparateReport.Checked);

            _projectDims.Add(dim);
            _addedDimension = dim;// this is the return value from the form
            Hide();

            UndoManager.Instance.PopComposite();
        }

        private static SubscriptType getSubscriptType(ComboBox cmbElementsType)
        {
            switch (cmbElementsType.Text)
            {
                case ("Numeric"):
                    return SubscriptType.numeric;

                case ("Date"):
                    return SubscriptType.date;

                default:
                    return SubscriptType.other;
            }
        }

        private bool projectHasArrayOfName(string name)
        {
            return project.Dimensions.Contains(name);
        }

        /// <summary>
        /// Applies an edit to subToEdit in place inside an undo composite that every return path
        /// pops: PopComposite(true) on each failure and a plain pop on success. Each failure
        /// happens before any change to the dimension and returns false after an alert.
        /// </summary>
        private bool updateSubscript(string[] newSubscriptText, MMDimension subToEdit, bool elementsAsInputs, SubscriptTreatmentType AltSegmentType, string newName)
        {
            UndoManager.Instance.PushComposite("UpdateSubscript");
            MMElements newElements;
            try
            {
                newElements = MMElements.GetInstanceIfElementsValid(newSubscriptText, subToEdit);
            }
            catch (CalmetoElementInvalidException ex)
            {
                UndoManager.Instance.PopComposite(true);
                Messaging.ShowAlert(ex.Message, MsgBoxStyle.Exclamation);
                return false;
            }
            if (newElements != null)
            {
                // Only a changed name is checked against the project's arrays; keeping the current
                // name skips the check.
                if (newName != subToEdit.Name)
                {
                    if (projectHasArrayOfName(newName))
                    {
                        UndoManager.Instance.PopComposite(true);
                        Messaging.ShowAlert("There is already an array called " + newName + " in the model. You must choose a different name.",
                            MsgBoxStyle.Exclamation);
                        return false;
                    }
                    subToEdit.Name = newName;
                }
                // Old elements are replaced wholesale rather than merged, and Parent is reassigned
                // to subToEdit before the new ones are added.
                subToEdit.Elements.Clear();
                subToEdit.Elements.Parent = subToEdit;
                subToEdit.Elements.AddRange(newElements);
                subToEdit.ElementsAsInputs = elementsAsInputs;
                subToEdit.AlternativesOrSegments = AltSegmentType;
                UndoManager.Instance.PopComposite();
                return true;
            }
            else
            {
                UndoManager.Instance.PopComposite(true);
                Messaging.ShowAlert("That is not a valid list. Please type values separated by commas e.g. value1,value2,value3",
                    MsgBoxStyle.Exclamation);
                return false;
            }
        }

        /// <summary>
        /// Leaves _addedDimension untouched, so in create mode the caller sees null; the designer
        /// also gives this button DialogResult.Cancel.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = System.Windows.Forms.DialogResult.Cancel;
            Hide();
        }

        private static bool subscriptExists(MMDimensions projDims, string newName)
        {
            return projDims.Contains(newName);
        }
    }
}
