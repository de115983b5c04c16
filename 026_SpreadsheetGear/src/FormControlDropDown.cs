/*
 * An abstract drop-down button for a form control shape on a worksheet, plus the popup types that
 * subclasses return from CreateDropDown: a list popup, a menu popup and a checked-tree menu popup.
 * Enter, Up or Down opens the popup through the subclass's ShowDropDown. A mouse press opens it
 * too, but only once the button has painted since the last close. The popups report opening and
 * closing back through the owner's IsDroppedDown, which repaints the button. Popups reach the
 * context, worksheet, command manager, lock and scale metrics through their owner.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Commands;

internal abstract class FormControlDropDown : Control
{
    #region Private Members

    private IContainer components;
    private ToolStripDropDown dropDown;
    private readonly WorkbookSetContext context;
    private readonly IWorksheet worksheet;
    private FormControlShape formControl;
    /// <summary>
    /// Set by every paint and cleared when the popup closes; OnMouseDown opens the popup only while
    /// it is true.
    /// </summary>
    private bool readyToOpen;
    private bool droppedDown;
    private ScaleMetrics metrics;

    #endregion

    #region Abstract Members

    /// <summary>
    /// Only mouse presses consult this; keyboard opening in OnKeyDown goes to SetDroppedDown
    /// without it.
    /// </summary>
    protected abstract bool CanDropDown { get; }

    protected abstract ToolStripDropDown CreateDropDown();

    protected abstract void ShowDropDown();

    #endregion

    #region Constructor

    internal FormControlDropDown(FormControlShape formControl, ISheet sheet)
    {
        this.formControl = formControl;
        // The as cast leaves worksheet null for a sheet that is not an IWorksheet.
        this.worksheet = sheet as IWorksheet;
        this.context = WorkbookSetContext.Get(sheet.WorkbookSet);
        this.components = new Container();
        // CreateDropDown runs inside this base constructor, before any subclass constructor body,
        // so an override must not rely on subclass fields set there.
        this.dropDown = this.CreateDropDown();
        this.droppedDown = false;
        this.DoubleBuffered = true;
        this.SetStyle(ControlStyles.AllPaintingInWmPaint, true);
        this.SetStyle(ControlStyles.UserPaint, true);
        this.SetStyle(ControlStyles.ResizeRedraw, true);
        this.SetStyle(ControlStyles.FixedHeight, true);
    }

    #endregion

    #region Internal Members

    internal ToolStripDropDown DropDown
    {
        get { return this.dropDown; }
    }

    internal void SetDroppedDown(bool value)
    {
        // Does nothing when the popup is already in the requested state. Opening is left to the
        // subclass. Closing returns focus to this control first, then closes with the ItemClicked
        // reason. The popups' OnOpened and OnClosed handlers, not this method, update
        // IsDroppedDown.
        if (this.IsDroppedDown != value)
        {
            if (value)
            {
                this.ShowDropDown();
                return;
            }
            this.Focus();
            this.dropDown.Close(ToolStripDropDownCloseReason.ItemClicked);
        }
    }

    #endregion

    #region Protected Properties

    protected CommandManager CommandManager
    {
        get { return this.Context.GetCommandManager(); }
    }

    protected bool IsDroppedDown
    {
        get
        {
            return this.droppedDown;
        }
        set
        {
            if (this.droppedDown != value)
            {
                this.droppedDown = value;
                // Closing clears readyToOpen, so a mouse press cannot reopen the popup until the
                // button has repainted. Any change also invalidates to redraw the button's open
                // state.
                if (!this.droppedDown)
                    this.readyToOpen = false;
                this.Invalidate();
            }
        }
    }

    protected FormControlShape FormControl
    {
        get { return this.formControl; }
    }

    protected FormControlHost Host
    {
        // The shape is cast to HostAccess on each read; the host decides worksheet access in
        // TryLock and runs item actions in RunItemAction.
        get { return ((HostAccess)this.FormControl).GetHost(); }
    }

    protected IWorksheet Worksheet
    {
        get { return this.worksheet; }
    }

    protected WorkbookSetContext Context
    {
        get { return this.context; }
    }

    #endregion

    #region Protected Members

    protected override void Dispose(bool disposing)
    {
        if (disposing && (this.components != null))
            this.components.Dispose();
        base.Dispose(disposing);
    }

    protected virtual bool TryLock()
    {
        // Takes the workbook set lock only when the worksheet is not disposed and the host can
        // access it. Each true result must be paired with one Unlock, as PickerMenu.UpdateItems
        // does in its finally block.
        if (!this.Worksheet.IsDisposed && this.Host.CanAccess(this.Worksheet))
        {
            ((IWorkbookSetAccess)this.Context).Lock();
            return true;
        }
        return false;
    }

    protected void Unlock()
    {
        ((IWorkbookSetAccess)this.Context).Unlock();
    }

    protected override bool IsInputKey(Keys key)
    {
        // Modifiers are masked off first, so Shift+Down also counts. Claiming these keys as input
        // keys lets them reach OnKeyDown.
        Keys keyCode = key & Keys.KeyCode;
        if (keyCode == Keys.Return || keyCode == Keys.Up || keyCode == Keys.Down)
            return true;
        return base.IsInputKey(key);
    }

    protected override void OnKeyDown(KeyEventArgs e)
    {
        base.OnKeyDown(e);
        if (this.Enabled)
        {
            Keys keyCode = e.KeyCode;
            if (keyCode == Keys.Return || keyCode == Keys.Up || keyCode == Keys.Down)
            {
                e.Handled = true;
                this.SetDroppedDown(true);
                return;
            }
        }
        // Any other key, or any key while disabled, is marked unhandled, even if a KeyDown handler
        // set Handled.
        e.Handled = false;
    }

    protected override void OnMouseDown(MouseEventArgs e)
    {
        base.OnMouseDown(e);
        // A press that comes before a repaint following the last close is ignored.
        if (this.Enabled && this.CanDropDown && this.readyToOpen)
            this.SetDroppedDown(true);
    }

    protected override void OnPaint(PaintEventArgs e)
    {
        Graphics graphics = e.Graphics;
        Rectangle bounds = this.ClientRectangle;
        this.PaintControl(graphics, bounds);
        this.readyToOpen = true;
    }

    /// <summary>
    /// Left empty so nothing is erased before PaintControl; painting relies on PaintControl
    /// covering the client area.
    /// </summary>
    protected override void OnPaintBackground(PaintEventArgs pevent)
    {
    }

    protected virtual void PaintControl(Graphics graphics, Rectangle bounds)
    {
        // Passes IsDroppedDown so the button is drawn in its open state while the popup shows.
        UIHelper.DrawDropDownButton(graphics, bounds, bounds, this.IsDroppedDown);
    }

    protected ScaleMetrics GetMetrics()
    {
        // The cache lives in the metrics field and is passed by ref, so ScaleMetrics.Get can fill
        // or refresh it.
        return ScaleMetrics.Get(this, ref this.metrics);
    }

    #endregion

    #region CheckedTreeDropDown

    /// <summary>
    /// A menu popup holding a checkbox TreeView and an OK/Cancel panel. Checking a node cascades to
    /// its descendants and ancestors. OK closes the popup and runs the item action with the OK
    /// button as the item.
    /// </summary>
    internal abstract class CheckedTreeDropDown : PickerMenu
    {
        private TreeView treeView;
        private DialogButton okButton;
        private DialogButton cancelButton;
        private UserControl buttonPanel;
        private bool showMarginImage;
        /// <summary>
        /// suppressCheck and expandChanged make a click on a node toggle its check box, while a
        /// click that expands or collapses the node leaves the check alone. The press sets
        /// suppressCheck so BeforeCheck cancels the tree's own toggle, and NodeMouseClick toggles
        /// by hand unless an expand or collapse happened in between.
        /// </summary>
        private bool suppressCheck;
        private bool expandChanged;
        /// <summary>
        /// Guards OnTreeAfterCheck from re-entry, since setting Checked on other nodes during the
        /// cascade raises AfterCheck again.
        /// </summary>
        private bool updatingChecks;

        internal CheckedTreeDropDown(FormControlDropDown owner)
            : base(owner)
        {
        }

        protected bool ShowMarginImage
        {
            get { return this.showMarginImage; }
            set { this.showMarginImage = value; }
        }

        internal TreeView TreeView
        {
            get { return this.treeView; }
        }

        internal virtual void AddItems()
        {
            // Appends rather than replaces, so items added before the call stay above the tree.
            this.Items.Add(new ToolStripSeparator());
            this.Items.Add(new ToolStripControlHost(this.treeView));
            this.Items.Add(new ToolStripSeparator());
            this.Items.Add(new ToolStripControlHost(this.buttonPanel));
        }

        internal CheckableTreeNode CreateNode(object tag, string text, bool isChecked)
        {
            // Name and Text both take the display text, so a node can be found by its text through
            // the Nodes key lookup; Tag carries the caller's value.
            return new ValueTreeNode() { Checked = isChecked, Name = text, Text = text, Tag = tag };
        }

        protected override void InitializeStyle()
        {
            // Runs from the PickerMenu constructor, before this class's constructor body, so every
            // control used later is created here. base.InitializeStyle runs last to set the back
            // colour and renderer.
            this.treeView = new TreeView();
            this.buttonPanel = new UserControl();
            this.okButton = new DialogButton();
            this.cancelButton = new DialogButton();
            this.treeView.BorderStyle = BorderStyle.None;
            this.treeView.CheckBoxes = true;
            this.treeView.AfterCheck += new TreeViewEventHandler(this.OnTreeAfterCheck);
            this.treeView.BeforeCheck += new TreeViewCancelEventHandler(this.OnTreeBeforeCheck);
            this.treeView.MouseDown += new MouseEventHandler(this.OnTreeMouseDown);
            this.treeView.NodeMouseClick += new TreeNodeMouseClickEventHandler(this.OnTreeNodeMouseClick);
            this.treeView.AfterCollapse += new TreeViewEventHandler(this.OnTreeAfterCollapse);
            this.treeView.AfterExpand += new TreeViewEventHandler(this.OnTreeAfterExpand);
            this.okButton.Name = "buttonOK";
            this.okButton.Text = "OK";
            this.okButton.Click += new EventHandler(this.OnOkClick);
            this.cancelButton.Text = "Cancel";
            this.cancelButton.Click += new EventHandler(this.OnCancelClick);
            this.buttonPanel.Controls.Add(this.okButton);
            this.buttonPanel.Controls.Add(this.cancelButton);
            base.InitializeStyle();
        }

        protected override void Populate()
        {
            ScaleMetrics metrics = base.GetMetrics();
            int spacing = metrics.Scale(5);
            int treeWidth = metrics.Scale(200);
            int treeHeight = metrics.Scale(200);
            int buttonWidth = metrics.Scale(75);
            int buttonHeight = metrics.Scale(23);
            int buttonsWidth = buttonWidth * 2 + spacing;
            int panelWidth = Math.Max(buttonsWidth, treeWidth);
            this.treeView.Font = this.Font;
            this.treeView.Width = treeWidth;
            this.treeView.Height = treeHeight;
            this.okButton.Width = buttonWidth;
            this.okButton.Height = buttonHeight;
            this.cancelButton.Width = buttonWidth;
            this.cancelButton.Height = buttonHeight;
            this.buttonPanel.Width = panelWidth;
            this.buttonPanel.Height = buttonHeight;
            // Example with Scale taken as identity: the buttons need 75*2+5 = 155 and the panel is
            // max(155, 200) = 200 wide. OK then sits at 45 and Cancel at 125, right-aligned with a
            // 5-pixel gap between them.
            this.okButton.Left = panelWidth - buttonsWidth;
            this.cancelButton.Left = panelWidth - buttonWidth;
            base.Populate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics graphics = e.Graphics;
            // Draws two vertical lines along the tree's height, each 2 pixels left of the button
            // panel's left and right edges.
            int left = this.buttonPanel.Left - 2;
            int right = this.buttonPanel.Right - 2;
            int top = this.treeView.Top;
            int bottom = this.treeView.Bottom;
            graphics.DrawLine(SystemPens.ControlDark, left, top, left, bottom);
            graphics.DrawLine(SystemPens.ControlDark, right, top, right, bottom);
            if (this.ShowMarginImage)
            {
                // The cast relies on PickerMenu.InitializeStyle having set a DropDownRenderer; the
                // margin rectangle is moved to start at the tree's top.
                Rectangle bounds = ((DropDownRenderer)this.Renderer).GetImageMarginBounds();
                bounds.Y = top;
                UIHelper.DrawMarginImage(graphics, base.GetMetrics(), bounds);
            }
        }

        protected override bool ProcessDialogKey(Keys keyData)
        {
            bool handled = false;
            // Enter acts as OK when OK or the tree has focus, and as Cancel when Cancel has focus.
            // Any other key, and Enter elsewhere, goes to the base.
            if (keyData == Keys.Return)
            {
                if (this.okButton.Focused || this.treeView.Focused)
                {
                    this.OnOkClick(this.okButton, EventArgs.Empty);
                    handled = true;
                }
                if (this.cancelButton.Focused)
                {
                    this.OnCancelClick(this.cancelButton, EventArgs.Empty);
                    handled = true;
                }
            }
            return handled || base.ProcessDialogKey(keyData);
        }

        private void OnOkClick(object sender, EventArgs e)
        {
            // Closes the popup before starting the action; the OK button is passed as the item to
            // ExecuteItemAsync.
            base.CloseDropDown();
            this.RunItemAction(sender);
        }

        private void OnCancelClick(object sender, EventArgs e)
        {
            base.CloseDropDown();
        }

        private void OnTreeAfterCheck(object sender, TreeViewEventArgs e)
        {
            // Skipped while PickerMenu.UpdateItems is filling the tree, so loaded check states
            // stay as given, and while this handler is itself cascading.
            if (base.IsUpdating || this.updatingChecks)
                return;
            this.updatingChecks = true;
            CheckableTreeNode node = e.Node as CheckableTreeNode;
            ControlHelper.CheckDescendants(node);
            ControlHelper.UpdateAncestors(node);
            this.updatingChecks = false;
        }

        private void OnTreeAfterCollapse(object sender, TreeViewEventArgs e)
        {
            // Marks that the click being tracked expanded or collapsed a node, so
            // OnTreeNodeMouseClick leaves the check alone.
            if (this.suppressCheck)
                this.expandChanged = true;
        }

        private void OnTreeAfterExpand(object sender, TreeViewEventArgs e)
        {
            if (this.suppressCheck)
                this.expandChanged = true;
        }

        private void OnTreeBeforeCheck(object sender, TreeViewCancelEventArgs e)
        {
            // Cancels the tree's built-in toggle during a tracked click; OnTreeNodeMouseClick
            // clears the flag just before toggling by hand.
            if (this.suppressCheck)
                e.Cancel = true;
        }

        private void OnTreeMouseDown(object sender, MouseEventArgs e)
        {
            // Each press starts a fresh click: built-in toggles are blocked and the expand marker
            // is reset.
            this.suppressCheck = true;
            this.expandChanged = false;
        }

        private void OnTreeNodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            // If AfterExpand or AfterCollapse fired since the press, only the selection moves.
            // Otherwise Checked flips once and OnTreeAfterCheck cascades the change. Either way
            // the clicked node becomes selected.
            if (!this.expandChanged)
            {
                this.suppressCheck = false;
                e.Node.Checked = !e.Node.Checked;
            }
            if (this.TreeView.SelectedNode != e.Node)
                this.TreeView.SelectedNode = e.Node;
            this.expandChanged = false;
        }
    }

    #endregion

    #region ListDropDown

    /// <summary>
    /// A popup that hosts one borderless DropDownListBox. Its items are rebuilt at construction and
    /// before each opening, and opening and closing are reported to the owner's IsDroppedDown.
    /// </summary>
    internal abstract class ListDropDown : ToolStripDropDown
    {
        private FormControlDropDown owner;
        private DropDownListBox list;

        internal ListDropDown(FormControlDropDown owner)
        {
            this.owner = owner;
            this.SuspendLayout();
            this.RebuildItems();
            this.ResumeLayout();
        }

        internal FormControlDropDown Owner
        {
            get { return this.owner; }
        }

        internal DropDownListBox List
        {
            get { return this.list; }
        }

        protected void CloseDropDown()
        {
            this.Owner.SetDroppedDown(false);
        }

        protected void RebuildItems()
        {
            // Removes every hosted item from the end. The list box itself is kept and wrapped in a
            // new ToolStripControlHost, so its items and cached size carry over between openings.
            while (this.Items.Count > 0)
                this.Items.RemoveAt(this.Items.Count - 1);
            this.BackColor = ProfessionalColors.ToolStripDropDownBackground;
            this.Padding = new Padding(1);
            if (this.list == null)
            {
                this.list = new DropDownListBox(this);
                this.list.BorderStyle = BorderStyle.None;
            }
            // The font follows the owner on each rebuild, so an owner font change shows at the
            // next opening.
            this.list.Font = this.Owner.Font;
            ToolStripControlHost host = new ToolStripControlHost(this.list);
            host.Margin = new Padding(0);
            host.Padding = new Padding(0);
            this.Items.Add(host);
        }

        protected override void OnClosed(ToolStripDropDownClosedEventArgs e)
        {
            base.OnClosed(e);
            this.Owner.IsDroppedDown = false;
        }

        protected override void OnOpened(EventArgs e)
        {
            base.OnOpened(e);
            // Focus goes to the list, so arrow keys and Enter act on it at once.
            this.list.Focus();
            this.Owner.IsDroppedDown = true;
        }

        protected override void OnOpening(CancelEventArgs e)
        {
            // Rebuilt before base.OnOpening raises Opening, so Opening handlers see the fresh
            // host.
            this.RebuildItems();
            base.OnOpening(e);
        }

        protected override bool ProcessDialogKey(Keys keyData)
        {
            bool alt = (Control.ModifierKeys & Keys.Alt) != 0;
            Keys keyCode = keyData & Keys.KeyCode;
            // Up or Down reaching here closes the popup. While Alt is held the key counts as
            // handled and base processing is skipped.
            if (keyCode == Keys.Up || keyCode == Keys.Down)
                this.CloseDropDown();
            return alt || base.ProcessDialogKey(keyData);
        }

        internal ScaleMetrics GetMetrics()
        {
            return this.Owner.GetMetrics();
        }

        /// <summary>
        /// A ListBox that measures its preferred size from its item texts and caches it until the
        /// items, MinimumWidth or MaxVisibleItems change.
        /// </summary>
        internal class DropDownListBox : ListBox
        {
            private const int MinimumListWidth = 64;

            private ListDropDown owner;
            private int maxVisibleItems;
            private int minimumWidth;
            private Size preferredSize;

            internal DropDownListBox(ListDropDown owner)
            {
                this.owner = owner;
                // Lists longer than 8 rows get a scroll bar's width added and are capped at 8 rows
                // tall.
                this.maxVisibleItems = 8;
                this.ResetPreferredSize();
            }

            internal int MinimumWidth
            {
                get
                {
                    return this.minimumWidth;
                }
                set
                {
                    if (this.minimumWidth != value)
                    {
                        this.minimumWidth = value;
                        this.ResetPreferredSize();
                    }
                }
            }

            internal int MaxVisibleItems
            {
                get
                {
                    return this.maxVisibleItems;
                }
                set
                {
                    if (this.maxVisibleItems != value)
                    {
                        this.maxVisibleItems = value;
                        this.ResetPreferredSize();
                    }
                }
            }

            internal void SetItems(string[] values)
            {
                ListBox.ObjectCollection items = this.Items;
                // Skips the clear and refill when ControlHelper.ItemsEqual finds the items
                // unchanged, so the cached size stays valid.
                if (!ControlHelper.ItemsEqual(values, items))
                {
                    this.BeginUpdate();
                    items.Clear();
                    items.AddRange(values);
                    this.ResetPreferredSize();
                    this.EndUpdate();
                }
            }

            public override Size GetPreferredSize(Size proposedSize)
            {
                if (this.NeedsMeasure)
                {
                    using (Graphics graphics = this.CreateGraphics())
                    {
                        ScaleMetrics metrics = this.owner.GetMetrics();
                        List<string> texts = new List<string>();
                        ListBox.ObjectCollection items = this.Items;
                        int count = items.Count;
                        for (int i = 0; i < count; i++)
                            texts.Add(items[i].ToString());
                        int textWidth = UIHelper.MeasureMaxWidth(graphics, this.Font, texts, count);
                        textWidth += metrics.ItemPadding();
                        // Example: 12 items with MaxVisibleItems 8 get a scroll bar's width added
                        // and a height of 8*ItemHeight; an empty list still gets 1*ItemHeight.
                        if (count > this.MaxVisibleItems)
                            textWidth += metrics.ScrollBarWidth();
                        // The width is capped at MaxDropDownWidth and then raised to at least
                        // MinimumWidth-2 and Scale(64), so these minimums win over the cap.
                        int width = Math.Min(textWidth, metrics.MaxDropDownWidth());
                        width = Math.Max(this.minimumWidth - 2, width);
                        width = Math.Max(width, metrics.Scale(MinimumListWidth));
                        int height = Math.Max(Math.Min(count, this.MaxVisibleItems), 1) * this.ItemHeight;
                        this.preferredSize = new Size(width, height);
                    }
                }
                return this.preferredSize;
            }

            protected override void OnKeyDown(KeyEventArgs e)
            {
                base.OnKeyDown(e);
                if (e.KeyCode == Keys.Return)
                    this.owner.CloseDropDown();
            }

            protected override void OnMouseUp(MouseEventArgs e)
            {
                // Any button release in the list closes the popup, keeping the selection made by
                // the press.
                this.owner.CloseDropDown();
            }

            private bool NeedsMeasure
            {
                // Size.Empty marks the cache invalid; a measured size never matches it, because
                // its width is raised to at least Scale(64).
                get { return this.preferredSize.IsEmpty; }
            }

            private void ResetPreferredSize()
            {
                this.preferredSize = Size.Empty;
            }
        }
    }

    #endregion

    #region PickerMenu

    /// <summary>
    /// Base for menu-style popups. Subclasses hook InitializeStyle (run once in the constructor),
    /// Populate (run under the workbook lock by UpdateItems), PaintItem (owner-drawn entries) and
    /// ExecuteItemAsync (clicked entries).
    /// </summary>
    internal abstract class PickerMenu : ToolStripDropDownMenu
    {
        private FormControlDropDown owner;
        private bool isUpdating;

        internal PickerMenu(FormControlDropDown owner)
        {
            // The owner must be stored before InitializeStyle, which reads Owner to build the
            // renderer.
            this.owner = owner;
            this.SuspendLayout();
            this.InitializeStyle();
            this.ResumeLayout();
        }

        internal FormControlDropDown Owner
        {
            get { return this.owner; }
        }

        internal void UpdateItems()
        {
            // isUpdating is raised first so handlers such as CheckedTreeDropDown's AfterCheck
            // ignore changes made while populating. Populate is skipped when the lock cannot be
            // taken, and exceptions go to the context instead of propagating. The finally block
            // clears the flag, unlocks only when locked and resumes layout.
            this.isUpdating = true;
            this.SuspendLayout();
            bool locked = this.TryLock();
            try
            {
                if (locked)
                    this.Populate();
            }
            catch (Exception ex)
            {
                this.Context.ReportException(ex);
            }
            finally
            {
                this.isUpdating = false;
                if (locked)
                    this.Unlock();
                this.ResumeLayout();
            }
        }

        internal MenuEntry CreateItem(MenuEntryKind kind, MenuEntryOptions options, string name, string text)
        {
            MenuEntryItem item = new MenuEntryItem();
            item.Name = name;
            item.Text = text;
            // Headings are disabled and owner-drawn, and OwnerDraw and OwnerDrawChecked are
            // owner-drawn. Any kind gets a click handler only with the Clickable option.
            // Owner-drawn entries paint through PaintItem and clicks run through RunItemAction.
            bool clickable = (options & MenuEntryOptions.Clickable) != 0;
            bool ownerDraw = false;
            if (kind == MenuEntryKind.OwnerDraw || kind == MenuEntryKind.OwnerDrawChecked)
            {
                ownerDraw = true;
            }
            else if (kind == MenuEntryKind.Heading)
            {
                item.Enabled = false;
                ownerDraw = true;
            }
            if (clickable)
                item.Click += new EventHandler(this.OnItemClick);
            if (ownerDraw)
                item.Paint += new PaintEventHandler(this.OnItemPaint);
            return item;
        }

        internal MenuEntry CreateSeparator()
        {
            return new MenuEntrySeparator();
        }

        protected CommandManager CommandManager
        {
            get { return this.Owner.CommandManager; }
        }

        protected bool IsUpdating
        {
            get { return this.isUpdating; }
        }

        protected WorkbookSetContext Context
        {
            get { return this.Owner.Context; }
        }

        protected IWorkbookSet WorkbookSet
        {
            get { return ((IWorkbookSetAccess)this.Context).WorkbookSet; }
        }

        protected IWorksheet Worksheet
        {
            get { return this.Owner.Worksheet; }
        }

        protected bool Execute(Command command)
        {
            return this.CommandManager.Execute(command);
        }

        protected bool TryLock()
        {
            return this.Owner.TryLock();
        }

        protected void Unlock()
        {
            this.Owner.Unlock();
        }

        protected void CloseDropDown()
        {
            this.Owner.SetDroppedDown(false);
        }

        protected virtual void InitializeStyle()
        {
            this.BackColor = ProfessionalColors.ToolStripDropDownBackground;
            // The renderer is built with the owner, so it can reach the owner's state.
            this.Renderer = new DropDownRenderer(this.Owner);
        }

        protected virtual void Populate()
        {
        }

        protected bool AnyChecked(ToolStripItem[] items)
        {
            // Entries that are not ToolStripMenuItems, such as separators, are skipped; an empty
            // array gives false.
            for (int i = 0; i < items.Length; i++)
            {
                ToolStripMenuItem item = items[i] as ToolStripMenuItem;
                if (item != null && item.Checked)
                    return true;
            }
            return false;
        }

        protected void OnItemClick(object sender, EventArgs e)
        {
            this.RunItemAction(sender);
        }

        protected void OnItemPaint(object sender, PaintEventArgs e)
        {
            this.PaintItem(e.Graphics, sender as ToolStripMenuItem);
        }

        protected override void OnClosed(ToolStripDropDownClosedEventArgs e)
        {
            base.OnClosed(e);
            // Reporting the close clears the owner's readyToOpen and repaints its button.
            this.Owner.IsDroppedDown = false;
        }

        protected override void OnOpened(EventArgs e)
        {
            base.OnOpened(e);
            this.Owner.IsDroppedDown = true;
        }

        protected virtual void PaintItem(Graphics graphics, ToolStripMenuItem item)
        {
        }

        protected void RunItemAction(object item)
        {
            // Runs ExecuteItemAsync through the context on the owner's host as a FormControl
            // action; the returned task is handed to AsyncHelper.Forget instead of being awaited,
            // so this returns before the action finishes.
            AsyncHelper.Forget(this.Context.RunAction(this.Owner.Host, ActionContext.ActionKind.FormControl, actionContext => this.ExecuteItemAsync(actionContext, item)));
        }

        protected virtual Task ExecuteItemAsync(ActionContext actionContext, object item)
        {
            // The default does nothing and completes at once.
            return CompletedTask.Instance;
        }

        protected ScaleMetrics GetMetrics()
        {
            return this.Owner.GetMetrics();
        }
    }

    #endregion
}
