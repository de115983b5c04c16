/*
 * Edits the icon-set part of the dialog's format condition: the icon set, reversed order,
 * icon-only display, and one row per icon criterion. LoadValues copies the condition into the
 * controls, and UpdateLayout shows and orders one criterion control per criterion. ApplyChange
 * turns a picker or checkbox change into an IconSetCommand and reloads the controls when
 * ExecuteCommand returns false. Every condition read goes through the dialog, so it must not be
 * null.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Windows.Forms;

internal class PanelCFIconSets : PanelCF
{
    /// <summary>
    /// A condition with more criteria than this makes the list indexers in LoadValues and
    /// UpdateLayout throw.
    /// </summary>
    private const int MaxCriteria = 5;

    private AddFormatConditionDialog dialog;
    private List<IconCriterionControl> criterionControls;
    private IContainer components;
    private TableLayoutPanel tableLayoutPanelMain;
    private Label labelIconSet;
    private IconSetPicker iconSetPickerDropDown;
    private DialogCheckBox checkBoxReverseOrder;
    private DialogCheckBox checkBoxShowIconOnly;
    private Label labelCriteria;

    public PanelCFIconSets() : this(null)
    {
    }

    internal PanelCFIconSets(AddFormatConditionDialog dialog) : base(dialog == null ? null : dialog.GetOwnerContext())
    {
        this.dialog = dialog;
        this.InitializeComponent();
        this.InitializePanel();
        // Criterion controls are built once, after the designer controls, and only enter the grid
        // in UpdateLayout.
        this.criterionControls = new List<IconCriterionControl>(MaxCriteria);
        for (int i = 0; i < MaxCriteria; i++)
        {
            this.criterionControls.Add(new IconCriterionControl(this));
        }
    }

    internal override void UpdatePanel()
    {
        this.Enabled = base.GetContext().CanEditConditions();
        if (this.Enabled)
        {
            this.UpdateLayout();
        }
    }

    internal override void LoadValues()
    {
        this.iconSetPickerDropDown.SetWorksheet(this.GetWorksheet());
        this.iconSetPickerDropDown.SetSelectedIconSet(this.GetIconSetCondition().IconSet.ID);
        Helpers.SetChecked(this.checkBoxReverseOrder, this.GetIconSetCondition().ReverseOrder, true, true);
        Helpers.SetChecked(this.checkBoxShowIconOnly, this.GetIconSetCondition().ShowIconOnly, true, true);
        int count = this.GetIconSetCondition().IconCriteria.Count;
        for (int i = 0; i < count; i++)
        {
            // Criterion i always loads into the control at index i.
            this.criterionControls[i].LoadCriterion(i);
        }
    }

    internal override void ApplyChange(object source)
    {
        Command command = null;
        // Each IconSetCommand changes only the setting tied to its source; any other source leaves
        // command null.
        if (source == this.iconSetPickerDropDown || source == this.checkBoxReverseOrder || source == this.checkBoxShowIconOnly)
        {
            IconSetCommand iconSetCommand = new IconSetCommand(base.GetContext().GetWorkbookView(), this.GetFormatCondition());
            if (source == this.iconSetPickerDropDown)
            {
                iconSetCommand.SetIconSet(this.iconSetPickerDropDown.GetSelectedIconSet());
            }
            else if (source == this.checkBoxReverseOrder)
            {
                iconSetCommand.SetReverseOrder(this.checkBoxReverseOrder.Checked);
            }
            else if (source == this.checkBoxShowIconOnly)
            {
                iconSetCommand.SetShowIconOnly(this.checkBoxShowIconOnly.Checked);
            }
            command = iconSetCommand;
        }
        if (!this.ExecuteCommand(command))
        {
            this.ReloadValues();
        }
    }

    internal IFormatCondition GetFormatCondition()
    {
        return this.dialog.GetFormatCondition();
    }

    private IIconSetCondition GetIconSetCondition()
    {
        return this.GetFormatCondition().IconSetCondition;
    }

    private IWorksheet GetWorksheet()
    {
        // Without a worksheet this returns null, which LoadValues hands to the picker as is.
        if (!base.GetContext().HasWorksheet())
        {
            return null;
        }
        return base.GetContext().GetWorksheet();
    }

    private void UpdateLayout()
    {
        this.tableLayoutPanelMain.SuspendLayout();
        int count = this.GetIconSetCondition().IconCriteria.Count;
        for (int i = 0; i < count; i++)
        {
            IconCriterionControl control = this.criterionControls[i];
            if (!control.Visible)
            {
                control.Visible = true;
            }
            // Criteria are stacked in reverse below the five header rows. With 3 criteria, index 0
            // goes to row 7, index 1 to row 6 and index 2 to row 5, so the last criterion sits on
            // top, and the tab order follows the row.
            int row = 5 + (count - i - 1);
            if (control.TabIndex != row)
            {
                control.TabIndex = row;
            }
            // A control is added, spanning all three columns, only when column 0 of its row is
            // still empty; rows already filled are left as they are.
            if (this.tableLayoutPanelMain.GetControlFromPosition(0, row) == null)
            {
                if (control.Dock != DockStyle.Fill)
                {
                    control.Dock = DockStyle.Fill;
                }
                this.tableLayoutPanelMain.SetColumnSpan(control, 3);
                this.tableLayoutPanelMain.Controls.Add(control, 0, row);
            }
        }
        // Controls past the criterion count are hidden but stay in the list and in the grid.
        for (int i = count; i < this.criterionControls.Count; i++)
        {
            IconCriterionControl control = this.criterionControls[i];
            if (control.Visible)
            {
                control.Visible = false;
            }
        }
        // The reverse-order checkbox is enabled only when the icon set ID, as an int, differs from
        // -1.
        bool canReverse = (int)this.GetIconSetCondition().IconSet.ID != -1;
        if (this.checkBoxReverseOrder.Enabled != canReverse)
        {
            this.checkBoxReverseOrder.Enabled = canReverse;
        }
        this.tableLayoutPanelMain.ResumeLayout();
    }

    private void checkBox_CheckStateChanged(object sender, EventArgs e)
    {
        this.OnValueChanged(sender);
    }

    private void iconSetPickerDropDown_SelectedIconSetChanged(object sender, EventArgs e)
    {
        this.OnValueChanged(sender);
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && this.components != null)
        {
            this.components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Builds a three-column grid. Rows 0 and 3 are 10-pixel spacers, row 1 holds the icon set
    /// label, row 2 the picker and both checkboxes, and row 4 the criteria label. Rows 5 to 9 are
    /// left for the criterion controls.
    /// </summary>
    private void InitializeComponent()
    {
        this.tableLayoutPanelMain = new TableLayoutPanel();
        this.labelIconSet = new Label();
        this.iconSetPickerDropDown = new IconSetPicker();
        this.checkBoxReverseOrder = new DialogCheckBox();
        this.checkBoxShowIconOnly = new DialogCheckBox();
        this.labelCriteria = new Label();
        this.tableLayoutPanelMain.SuspendLayout();
        base.SuspendLayout();
        this.tableLayoutPanelMain.AutoSize = true;
        this.tableLayoutPanelMain.ColumnCount = 3;
        this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelMain.Controls.Add(this.labelIconSet, 0, 1);
        this.tableLayoutPanelMain.Controls.Add(this.iconSetPickerDropDown, 0, 2);
        this.tableLayoutPanelMain.Controls.Add(this.checkBoxReverseOrder, 1, 2);
        this.tableLayoutPanelMain.Controls.Add(this.checkBoxShowIconOnly, 2, 2);
        this.tableLayoutPanelMain.Controls.Add(this.labelCriteria, 0, 4);
        this.tableLayoutPanelMain.Dock = DockStyle.Top;
        this.tableLayoutPanelMain.Location = new Point(0, 0);
        this.tableLayoutPanelMain.Margin = new Padding(0);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.RowCount = 10;
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.Size = new Size(480, 73);
        this.tableLayoutPanelMain.TabIndex = 0;
        this.labelIconSet.Anchor = AnchorStyles.Left;
        this.labelIconSet.AutoSize = true;
        this.labelIconSet.Location = new Point(3, 10);
        this.labelIconSet.Name = "labelIconSet";
        this.labelIconSet.Size = new Size(48, 13);
        this.labelIconSet.TabIndex = 0;
        this.labelIconSet.Text = "Icon &set:";
        this.iconSetPickerDropDown.Location = new Point(3, 26);
        this.iconSetPickerDropDown.Name = "iconSetPickerDropDown";
        this.iconSetPickerDropDown.Size = new Size(120, 21);
        this.iconSetPickerDropDown.TabIndex = 1;
        this.iconSetPickerDropDown.AddSelectedIconSetChanged(new EventHandler(this.iconSetPickerDropDown_SelectedIconSetChanged));
        this.checkBoxReverseOrder.AutoSize = true;
        this.checkBoxReverseOrder.Location = new Point(136, 29);
        this.checkBoxReverseOrder.Margin = new Padding(10, 6, 3, 3);
        this.checkBoxReverseOrder.Name = "checkBoxReverseOrder";
        this.checkBoxReverseOrder.Size = new Size(116, 17);
        this.checkBoxReverseOrder.TabIndex = 2;
        this.checkBoxReverseOrder.Text = "&Reverse icon order";
        this.checkBoxReverseOrder.UseVisualStyleBackColor = true;
        this.checkBoxReverseOrder.CheckStateChanged += new EventHandler(this.checkBox_CheckStateChanged);
        this.checkBoxShowIconOnly.AutoSize = true;
        this.checkBoxShowIconOnly.Location = new Point(265, 29);
        this.checkBoxShowIconOnly.Margin = new Padding(10, 6, 3, 3);
        this.checkBoxShowIconOnly.Name = "checkBoxShowIconOnly";
        this.checkBoxShowIconOnly.Size = new Size(98, 17);
        this.checkBoxShowIconOnly.TabIndex = 3;
        this.checkBoxShowIconOnly.Text = "Sh&ow icon only";
        this.checkBoxShowIconOnly.UseVisualStyleBackColor = true;
        this.checkBoxShowIconOnly.CheckStateChanged += new EventHandler(this.checkBox_CheckStateChanged);
        this.labelCriteria.Anchor = AnchorStyles.Left;
        this.labelCriteria.AutoSize = true;
        this.labelCriteria.Location = new Point(3, 60);
        this.labelCriteria.Name = "labelCriteria";
        this.labelCriteria.Size = new Size(65, 13);
        this.labelCriteria.TabIndex = 4;
        this.labelCriteria.Text = "Icon &criteria:";
        base.AutoScaleDimensions = new SizeF(6f, 13f);
        base.AutoScaleMode = AutoScaleMode.Font;
        base.AutoSize = true;
        base.Controls.Add(this.tableLayoutPanelMain);
        base.Margin = new Padding(0);
        base.Name = "PanelCFIconSets";
        base.Size = new Size(480, 480);
        this.tableLayoutPanelMain.ResumeLayout(false);
        this.tableLayoutPanelMain.PerformLayout();
        base.ResumeLayout(false);
        base.PerformLayout();
    }
}
