using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using FenbeRo;
namespace MelviLio
{
    [DesignerGenerated()]
internal class ManageDimensionsForTable : Form
    {
        private readonly MMDimensions dimensions;
        private IContainer components;
        private Button btnOK;
        private ListView _ListViewDimensions;
        internal ColumnHeader Dimension;
        private Button btnCancel;
        private Button btnTime;
        private ToolTip toolTip1;

        public ManageDimensionsForTable(MMDimensions allDimensionsInModel, IGroupNode groupNode, bool RepeatSheetForElems) : base()
        {
            InitializeComponent();
            ListViewDimensions.CheckBoxes = true;
            ListViewDimensions.Columns[0].Width = ListViewDimensions.Width - 5;
            _ListViewDimensions.Name = nameof(ListViewDimensions);
            dimensions = allDimensionsInModel;
            if (RepeatSheetForElems)
            {
                SelectedDimensions = groupNode.DimensionsAcross;
                AddDimensionsToListIfAllItemsInGroupHaveThem(allDimensionsInModel, groupNode.OneSheetPerElem, groupNode.ChildrenEqnNodesIncludingSubGroups());
                btnTime.Text = "Don't repeat";
            }
            else
            {
                SelectedDimensions = groupNode.DimensionsAcross;
                AddDimensionsToList(allDimensionsInModel);
                IGroupNode parent = lookForParentWithDimensionsAcross(groupNode);
                if (parent != null)
                {
                    btnTime.Enabled = false;
                    toolTip1.SetToolTip(btnTime, "Cannot use time because it is contained in " + parent.Name + " which does not use time.");
                }
                else
                    btnTime.Enabled = true;
            }
        }

        public MMDimensions SelectedDimensions { get; private set; }

        internal ListView ListViewDimensions
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return _ListViewDimensions;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_ListViewDimensions != null)
                {
                    _ListViewDimensions.DrawColumnHeader -= ListViewDimensions_DrawColumnHeader;
                    _ListViewDimensions.DrawItem -= ListViewDimensions_DrawItem;
                    _ListViewDimensions.ColumnWidthChanging -= ListViewDimensions_ColumnWidthChanging;
                }
                _ListViewDimensions = value;
                if (_ListViewDimensions != null)
                {
                    _ListViewDimensions.DrawColumnHeader += ListViewDimensions_DrawColumnHeader;
                    _ListViewDimensions.DrawItem += ListViewDimensions_DrawItem;
                    _ListViewDimensions.ColumnWidthChanging += ListViewDimensions_ColumnWidthChanging;
                }
            }
        }

        void AddDimensionsToListIfAllItemsInGroupHaveThem(MMDimensions allDimensionsInModel, MMDimensions dimsAlreadyRepeating,
            IList<IEquationNode> equationNodes)
        {
            try
            {
                ListViewDimensions.Items.Clear();
                foreach (var dimension in allDimensionsInModel)
                {
                    bool ShowThisDimension = !equationNodes.Where(x => !x.HasDimensions || !x.Dimensions.Contains(dimension)).Any();
                    if (ShowThisDimension)
                    {
                        ListViewItem item = ListViewDimensions.Items.Add(dimension.Name);
                        if (dimsAlreadyRepeating != null && dimsAlreadyRepeating.Contains(dimension))
                            item.Checked = true;
                    }
                }
            }
            catch (Exception exc)
            {
                Telemetry.SubmitException(exc);
            }
        }
        private IGroupNode lookForParentWithDimensionsAcross(IGroupNode groupNode)
        {
            var parent = groupNode.Group;
            if (parent == null)
                return null;
            if (parent.DimensionsAcross.Count > 0)
                return parent;
            return lookForParentWithDimensionsAcross(parent);
        }

        private void AddDimensionsToList(MMDimensions pDimensions)
        {
            try
            {
                ListViewDimensions.Items.Clear();
                foreach (var dimension in pDimensions)
                {
                    ListViewItem item = ListViewDimensions.Items.Add(dimension.Name);
                    if (SelectedDimensions.Contains(dimension))
                        item.Checked = true;
                }
            }
            catch (Exception exc)
            {
                Telemetry.SubmitException(exc);
            }
        }

        private MMDimensions GetSelectedDimensions()
        {
            MMDimensions mmdimensions = new MMDimensions();
            int loopTo = ListViewDimensions.Items.Count - 1;
            for (int i = 0; i <= loopTo; i++)
            {
                if (ListViewDimensions.Items[i].Checked)
                {
                    MMDimension dimension = dimensions.Where(x => x.Name == ListViewDimensions.Items[i].Text).First();
                    mmdimensions.Add(dimension);
                }
            }

            return mmdimensions;
        }
        private void ListViewDimensions_DrawColumnHeader(object sender, DrawListViewColumnHeaderEventArgs e)
        {
            using (var headerBackgroundBrush = new SolidBrush(BackColor))
            {
                e.Graphics.FillRectangle(headerBackgroundBrush, e.Bounds);
            }

            using (SolidBrush headerForegroundBrush = new SolidBrush(ForeColor))
            {
                e.Graphics.DrawString(e.Header.Text, e.Font, headerForegroundBrush, e.Bounds);
            }

        }

        private void ListViewDimensions_DrawItem(object sender, DrawListViewItemEventArgs e)
        {
            e.DrawDefault = true;
        }

        private void ListViewDimensions_ColumnWidthChanging(object sender, ColumnWidthChangingEventArgs e)
        {
            e.Cancel = true;
            e.NewWidth = ListViewDimensions.Columns[e.ColumnIndex].Width;
        }

        private void btnTime_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.No;
            Hide();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Hide();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            SelectedDimensions = GetSelectedDimensions();
            DialogResult = DialogResult.OK;
            Hide();
        }

        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                    components.Dispose();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            components = new Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(ManageDimensionsForTable));
            btnOK = new Button();
            _ListViewDimensions = new ListView();
            Dimension = new ColumnHeader();
            btnCancel = new Button();
            btnTime = new Button();
            toolTip1 = new ToolTip(components);
            SuspendLayout();
            //
            // btnOK
            //
            btnOK.Location = new Point(11, 254);
            btnOK.Margin = new Padding(2);
            btnOK.Name = "btnOK";
            btnOK.Size = new Size(79, 27);
            btnOK.TabIndex = 8;
            btnOK.Text = "OK";
            btnOK.UseVisualStyleBackColor = true;
            btnOK.Click += btnOK_Click;
            //
            // _ListViewDimensions
            //
            _ListViewDimensions.Columns.AddRange(new ColumnHeader[] { Dimension });
            _ListViewDimensions.FullRowSelect = true;
            _ListViewDimensions.HeaderStyle = ColumnHeaderStyle.Nonclickable;
            _ListViewDimensions.HideSelection = false;
            _ListViewDimensions.Location = new Point(10, 11);
            _ListViewDimensions.MultiSelect = false;
            _ListViewDimensions.Name = "_ListViewDimensions";
            _ListViewDimensions.OwnerDraw = true;
            _ListViewDimensions.ShowGroups = false;
            _ListViewDimensions.Size = new Size(478, 212);
            _ListViewDimensions.TabIndex = 10;
            _ListViewDimensions.UseCompatibleStateImageBehavior = false;
            _ListViewDimensions.View = View.Details;
            _ListViewDimensions.ColumnWidthChanging += ListViewDimensions_ColumnWidthChanging;
            _ListViewDimensions.DrawColumnHeader += ListViewDimensions_DrawColumnHeader;
            _ListViewDimensions.DrawItem += ListViewDimensions_DrawItem;
            //
            // Dimension
            //
            Dimension.Text = "Array name";
            Dimension.Width = 223;
            //
            // btnCancel
            //
            btnCancel.Location = new Point(105, 254);
            btnCancel.Margin = new Padding(2);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(79, 27);
            btnCancel.TabIndex = 11;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            btnCancel.Click += btnCancel_Click;
            //
            // btnTime
            //
            btnTime.Location = new Point(203, 254);
            btnTime.Margin = new Padding(2);
            btnTime.Name = "btnTime";
            btnTime.Size = new Size(79, 27);
            btnTime.TabIndex = 12;
            btnTime.Text = "Use time";
            btnTime.UseVisualStyleBackColor = true;
            btnTime.Click += btnTime_Click;
            //
            // ManageDimensionsForTable
            //
            AutoScaleDimensions = new SizeF(6f, 13f);
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = SystemColors.Window;
            ClientSize = new Size(500, 299);
            Controls.Add(btnTime);
            Controls.Add(btnCancel);
            Controls.Add(_ListViewDimensions);
            Controls.Add(btnOK);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            Icon = (Icon)resources.GetObject("$this.Icon");
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "ManageDimensionsForTable";
            StartPosition = FormStartPosition.CenterParent;
            Text = "Manage what goes across the top of the tables on this sheet or section";
            ResumeLayout(false);
        }
    }
}
