/*
 * Hosts native Windows Forms controls for spreadsheet form-control shapes on a WorkbookView.
 * Create picks a subclass from the shape's FormControlType, and CreateCustomControlShape wraps a
 * control supplied by the view's site. Attach puts each control inside its own TransparentPanel,
 * adds the panel to the view and routes the mouse events of both to shared handlers; Detach
 * removes and disposes both. ApplyBounds maps model pixel bounds to view coordinates, and
 * SetControlBounds clips the control through the panel. Subclasses copy model state into their
 * control in OnShapeChanged and turn user input into RunOperation calls that write the linked cell
 * and fire shape actions.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Windows.Forms;
using ContentAlignment = System.Drawing.ContentAlignment;

/// <summary>
/// Base for every hosted form control. It owns the TransparentPanel that clips the control and
/// takes the control itself from the subclass's GetControl. The virtual Get and Handles members let
/// subclasses pin a size, change z-order, and keep mouse input for themselves instead of forwarding
/// it to the view.
/// </summary>
internal abstract class FormControlShape : HostAccess
{
    /// <summary>
    /// Created in the constructor and set to null by Detach, which is how a second Detach becomes a
    /// no-op.
    /// </summary>
    private Control panel;

    //----------------------------------------------------------------------------------------------------
    internal FormControlShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
        : base(viewHost, parent, order)
    {
        // The panel exists from construction, before any control is attached, so GetPanel is
        // non-null until Detach runs.
        panel = new TransparentPanel();
    }

    //----------------------------------------------------------------------------------------------------
    internal static FormControlShape CreateCustomControlShape(ViewHost viewHost, ShapeHost.Parent parent, IShape shape, int order)
    {
        // A custom control is requested only when there is a view host, the shape is not a cell
        // drop-down, and the site's UI manager is a UIManager. In every other case the method
        // returns null.
        if (viewHost != null &&
            !DropDownHelper.IsCellDropDown(shape) &&
            viewHost.GetSite().GetUIManager() is UIManager)
        {
            // The site returns an object. The explicit cast throws InvalidCastException for a
            // non-null result that is not a Control, while a null result falls through to return
            // null.
            Control control = (Control)viewHost.GetSite().CreateCustomControl(shape);
            if (control != null)
                return new CustomControlShape(viewHost, parent, control, order);
        }
        return null;
    }

    //----------------------------------------------------------------------------------------------------
    internal static FormControlShape Create(ViewHost viewHost, ShapeHost.Parent parent, IShape shape, int order)
    {
        // Maps the shape's FormControlType to a subclass. Any type not listed below yields null.
        switch (shape.FormControlType)
        {
            case FormControlType.Button: return new ButtonShape(viewHost, parent, order);
            case FormControlType.CheckBox: return new CheckBoxShape(viewHost, parent, order);
            case FormControlType.DropDown:
                // Drop-downs split three ways. Cell drop-downs of kind AutoFilter get the filter
                // button, those of kind Validation get the list button, and any other drop-down,
                // cell or not, gets a plain ComboBox.
                if (DropDownHelper.IsCellDropDown(shape))
                {
                    switch (DropDownHelper.GetKind(shape))
                    {
                        case CellDropDown.Kind.AutoFilter: return new DropDownShape(viewHost, parent, order);
                        case CellDropDown.Kind.Validation: return new ComboListShape(viewHost, parent, order);
                    }
                }
                // Reached both for ordinary drop-downs and for cell drop-downs whose kind matched
                // neither case above.
                return new ComboBoxShape(viewHost, parent, order);
            case FormControlType.GroupBox: return new GroupBoxShape(viewHost, parent, order);
            case FormControlType.Label: return new LabelShape(viewHost, parent, order);
            case FormControlType.ListBox: return new ListBoxShape(viewHost, parent, order);
            case FormControlType.OptionButton: return new OptionButtonShape(viewHost, parent, order);
            case FormControlType.ScrollBar: return new ScrollBarShape(viewHost, parent, order);
            case FormControlType.Spinner: return new SpinnerShape(viewHost, parent, order);
        }
        return null;
    }

    //----------------------------------------------------------------------------------------------------
    internal virtual int GetChildIndex() { return 0; }

    //----------------------------------------------------------------------------------------------------
    internal virtual int GetFixedHeight() { return -1; }

    //----------------------------------------------------------------------------------------------------
    internal virtual int GetFixedWidth() { return -1; }

    //----------------------------------------------------------------------------------------------------
    internal override void SetCursor(CursorKind kind)
    {
        // The same cursor is applied to the control and to the panel around it, so the pointer
        // looks the same whichever one receives it. Each property is written only when it differs.
        Cursor cursor = ControlHelper.GetCursor(kind);
        if (GetControl().Cursor != cursor)
            GetControl().Cursor = cursor;
        if (GetPanel().Cursor != cursor)
            GetPanel().Cursor = cursor;
    }

    //----------------------------------------------------------------------------------------------------
    internal virtual bool HandlesMouseDown() { return true; }

    //----------------------------------------------------------------------------------------------------
    internal virtual bool HandlesMouseMove() { return true; }

    //----------------------------------------------------------------------------------------------------
    internal virtual bool HandlesMouseWheel() { return false; }

    //----------------------------------------------------------------------------------------------------
    internal override void Detach()
    {
        // The view is read before base.Detach runs, and the removals below use this saved
        // reference rather than asking for the view again after detaching.
        WorkbookView workbookView = GetWorkbookView();
        base.Detach();
        // A null panel means Detach already ran, so repeated calls do nothing.
        if (GetPanel() != null)
        {
            // Without a view, the controls are only disposed, not removed from any collection.
            if (workbookView != null)
            {
                GetPanel().Controls.Remove(GetControl());
                workbookView.Controls.Remove(GetPanel());
            }
            // The control is disposed even for CustomControlShape, whose control came from the
            // site, so this shape disposes whatever control it hosts.
            GetControl().Dispose();
            GetPanel().Dispose();
            panel = null;
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal virtual void FireShapeAction(ShapeActionType actionType)
    {
        // The native control is passed as the third argument alongside the shape and the action
        // type.
        GetWorkbookView().FireShapeAction(GetShape(), actionType, GetControl());
    }

    //----------------------------------------------------------------------------------------------------
    internal override void Attach(IShape shape)
    {
        // Subclasses that build their control in Attach must create it before calling this,
        // because GetControl is read here to add the control to the panel.
        base.Attach(shape);
        // If base.Attach leaves the shape detached, nothing is added and no handlers are wired.
        if (IsAttached())
        {
            GetPanel().Controls.Add(GetControl());
            GetWorkbookView().Controls.Add(GetPanel());
            // Index 0 is the front of the view's child z-order. GetChildIndex lets a subclass such
            // as GroupBoxShape sit further back.
            GetWorkbookView().Controls.SetChildIndex(GetPanel(), GetChildIndex());

            // Mouse events from the control and from the panel go to the same handlers, so a press
            // on either is treated the same; the handlers then decide whether the view should see
            // it.
            GetControl().MouseDown += OnControlMouseDown;
            GetControl().MouseMove += OnControlMouseMove;
            GetControl().MouseUp += OnControlMouseUp;
            GetControl().MouseWheel += OnControlMouseWheel;

            GetPanel().MouseDown += OnControlMouseDown;
            GetPanel().MouseMove += OnControlMouseMove;
            GetPanel().MouseUp += OnControlMouseUp;
            GetPanel().MouseWheel += OnControlMouseWheel;
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
    {
        base.OnShapeChanged(context, changes);
    }

    //----------------------------------------------------------------------------------------------------
    internal override void OnCellsChanged(UpdateContext context)
    { }

    //----------------------------------------------------------------------------------------------------
    internal override void OnCellsCleared(UpdateContext context)
    { }

    //----------------------------------------------------------------------------------------------------
    internal override void ApplyBounds(PixelBounds bounds)
    {
        // The base call runs before the transform. Only then are the bounds moved into view
        // coordinates and handed to SetControlBounds, which subclasses may override.
        base.ApplyBounds(bounds);
        TransformBounds(ref bounds);

        SetControlBounds(bounds);
    }

    //----------------------------------------------------------------------------------------------------
    protected virtual void SetControlBounds(PixelBounds bounds)
    {
        // The full shape rectangle, moved into view coordinates, is the outer limit. The passed
        // bounds give the target corner where the control should start.
        PixelBounds shapeBounds = GetModel().GetBounds(BoundsKind.Shape);
        TransformBounds(ref shapeBounds);

        int l = shapeBounds.Left();
        int t = shapeBounds.Top();
        int r = shapeBounds.Right();
        int b = shapeBounds.Bottom();

        int lTarget = bounds.Left();
        int tTarget = bounds.Top();

        // The panel's left and top are the larger of the shape's corner and the target's corner,
        // so the panel never starts before the shape.
        int shFmWidth  = Math.Max(l, lTarget);
        int shFmHeight = Math.Max(t, tTarget);

        // Control size rule: a subclass's fixed size wins. With the -1 sentinel, the size is the
        // shape's pixel width or height plus one, and with a non-positive pixel size it is zero.
        // Example: fixed -1 and pixel width 50 give 51; fixed 16 gives 16.
        int leadPad   = GetFixedWidth();
        int trailPad  = GetPixelWidth() > 0 ? leadPad == -1 ? (GetPixelWidth() + 1) : leadPad : 0;
        // The panel's right edge is the smaller of the shape's right edge and the target left plus
        // the control width.
        int newR      = Math.Min(r, lTarget + trailPad);

        int topPad    = GetFixedHeight();
        int bottomPad = GetPixelHeight() > 0 ? topPad == -1 ? (GetPixelHeight() + 1) : topPad : 0;
        int newB      = Math.Min(b, tTarget + bottomPad);

        // shFmRight and shFmBottom are the panel's width and height as passed to SetBounds below;
        // shFmWidth and shFmHeight are its left and top.
        int shFmRight  = newR - shFmWidth;
        int shFmBottom = newB - shFmHeight;

        // When the target starts before the shape's left or top, the control gets a negative
        // offset inside the panel, so its leading part is cut off. Example: shape left 100, shape
        // right 150, target left 90, control width 51. Then the panel has x 100 and width 41, and
        // the control has x -10 and width 51, which hides its first 10 pixels.
        int neghYDiff  = Math.Min(0, lTarget - l);
        int neghXDiff  = Math.Min(0, tTarget - t);

        // Control coordinates are relative to the panel, and panel coordinates are relative to the
        // view.
        GetControl().SetBounds(neghYDiff, neghXDiff, trailPad, bottomPad);
        GetPanel().SetBounds(shFmWidth, shFmHeight, shFmRight, shFmBottom);
    }

    //----------------------------------------------------------------------------------------------------
    private void TransformPoint(ref int x, ref int y)
    {
        // Delegates to the shape's window, which converts the point in place using this host and
        // its current scale.
        GetShapeObject().GetWindow().ToViewPoint(this, GetScale(), ref x, ref y);
    }

    //----------------------------------------------------------------------------------------------------
    private void TransformBounds(ref PixelBounds bounds)
    {
        // Only the left and top corner passes through the point transform and is written back into
        // the bounds.
        int l = bounds.Left();
        int t = bounds.Top();

        TransformPoint(ref l, ref t);

        bounds.SetLeft(l);
        bounds.SetTop(t);
    }

    //----------------------------------------------------------------------------------------------------
    /// <summary>
    /// Copies from the given Shape's TextFrame and sets -- if passed true --, the Forms Text,
    /// Font, and ForeColor, respectively.
    /// </summary>
    protected void ApplyText(bool setText, bool setFont, bool setColor)
    {
        // All three parts come from the shape's TextFrame characters. Each flag skips its part, so
        // subclasses that show no caption pass false for text.
        ICharacters source = GetShape().TextFrame.Characters;

        if (setText)
            GetControl().Text = source.Text;

        if (setFont)
        {
            // The font is read through a CharactersImpl cast, which throws InvalidCastException
            // for any other ICharacters implementation.
            ImplFont font = ((CharactersImpl)source).GetFont();

            // The conversion to a System.Drawing font runs while the workbook set is locked. The
            // finally block releases the lock even if the conversion throws.
            WorkbookSetLock setLock = GetModel().LockWorkbookSet();
            WorkbookSetImpl wbs = setLock.GetWorkbookSet();
            try
            {
                Font pft = GdiFontHelper.ToDrawingFont(wbs, font);
                // A clone is assigned, so the control holds its own Font instance rather than the
                // one returned by the helper.
                GetControl().Font = pft.Clone() as Font;
            }
            finally { setLock.Release(); }
        }

        if (setColor)
        {
            IFont ftr = source.Font;
            // The font color is read through ColorHelper and then converted to a System.Drawing
            // color for ForeColor.
            GetControl().ForeColor = SpreadsheetGear.Drawing.Color.GetDrawingColor(ColorHelper.GetFontColor(ftr));
        }
    }

    //----------------------------------------------------------------------------------------------------
    private void OnControlMouseDown(object sender, MouseEventArgs e)
    {
        // Runs as a MouseDown operation. Pending edits are committed first, and if CommitEdits
        // reports false the press is dropped entirely.
        RunOperation(Operation.Kind.MouseDown, op =>
        {
            if (!SyncTask.Wait<bool>(op, CommitEdits(op)))
                return;

            // While the shape is being edited, the press is not forwarded.
            if (!((IShapeEditor)this).IsEditing())
            {
                // The view also gets the press when the control does not handle presses, when the
                // shape is already selected, or on any right-button press. Example: a left press
                // on an unselected ButtonShape is not forwarded, but the same press on a selected
                // one is also handed to the view.
                if (!HandlesMouseDown() || ((IShapeSelection)this).IsSelected() || e.Button == MouseButtons.Right)
                {
                    // Coordinates are converted from control space to view space before
                    // forwarding. The view then captures the mouse so that later moves and the
                    // release reach it, and it takes focus.
                    e = ToViewMouseEventArgs(e);
                    GetWorkbookView().Capture = true;
                    GetWorkbookView().HandleMouseDown(op, e);
                    GetWorkbookView().Focus();
                }
            }
        });
    }

    //----------------------------------------------------------------------------------------------------
    private void OnControlMouseMove(object sender, MouseEventArgs e)
    {
        IsBusy();

        // Controls that handle moves keep them. For the others, such as GroupBoxShape, the move
        // goes to the view's current mouse target in view coordinates.
        if (!HandlesMouseMove())
        {
            RunOperation(Operation.Kind.MouseMove, op =>
            {
                e = ToViewMouseEventArgs(e);
                MouseTarget target = GetViewControl().GetMouseTarget(op);
                SyncTask.Wait(op, target.HandleMouseMove(op, ControlHelper.ToMouseInfo(e)));
            });
        }
    }

    //----------------------------------------------------------------------------------------------------
    private void OnControlMouseUp(object sender, MouseEventArgs e)
    {
    }

    //----------------------------------------------------------------------------------------------------
    private void OnControlMouseWheel(object sender, MouseEventArgs e)
    {
        // Unless the subclass wants the wheel, the view scrolls instead and the event is marked
        // handled so the control does not also act on it. The cast relies on MouseWheel arriving
        // as HandledMouseEventArgs and throws otherwise.
        if (!HandlesMouseWheel())
        {
            GetWorkbookView().HandleMouseWheel(e);
            ((HandledMouseEventArgs)e).Handled = true;
        }
    }

    //----------------------------------------------------------------------------------------------------
    private MouseEventArgs ToViewMouseEventArgs(MouseEventArgs e)
    {
        // Adds this host's offsets, then applies the same window transform as TransformBounds.
        // Example: e.X of 5 with an offset of 20 becomes 25 before the transform. Button, clicks
        // and delta are copied unchanged.
        int l = e.X + GetOffsetX();
        int t = e.Y + GetOffsetY();
        TransformPoint(ref l, ref t);

        return new MouseEventArgs(e.Button, e.Clicks, l, t, e.Delta);
    }

    //----------------------------------------------------------------------------------------------------
    private Control GetPanel() { return panel; }

    //----------------------------------------------------------------------------------------------------
    private WorkbookView GetWorkbookView() { return (WorkbookView)GetViewControl(); }

    //----------------------------------------------------------------------------------------------------
    private void RestoreViewFocus()
    {
        // Hands focus back to the view only when no operation is busy, the shape is still
        // attached, and the hosted control itself has focus, so focus held elsewhere is left
        // alone.
        if (!IsBusy() && IsAttached() && GetControl().Focused)
            GetWorkbookView().Focus();
    }

    //----------------------------------------------------------------------------------------------------
    internal class TransparentPanel : Control
    {
        //----------------------------------------------------------------------------------------------------
        // 1) Set the form control's background color to transparent. 
        // 2) Enable double buffering.
        internal TransparentPanel()
        {
            // SupportsTransparentBackColor must be on before Color.Transparent is assigned,
            // because Control rejects a transparent BackColor otherwise.
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            BackColor = System.Drawing.Color.Transparent;
            DoubleBuffered = true;
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class DropDownShape : FormControlShape
    {
        /// <summary>
        /// Created in Attach, so it is null until then and GetControl returns null before
        /// attaching.
        /// </summary>
        private FilterDropDownButton button;
        /// <summary>
        /// Written by SetControlBounds through GetDropDownBounds, and read by GetFixedWidth and
        /// GetFixedHeight when the base sizes the control.
        /// </summary>
        private int buttonSize;

        //----------------------------------------------------------------------------------------------------
        internal DropDownShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
        }

        //----------------------------------------------------------------------------------------------------
        internal FilterDropDownButton GetButton() { return button; }

        //----------------------------------------------------------------------------------------------------
        internal FilterMenu GetFilterMenu() { return GetButton().GetMenu(); }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return button; }

        //----------------------------------------------------------------------------------------------------
        internal override int GetFixedHeight() { return buttonSize; }

        //----------------------------------------------------------------------------------------------------
        internal override int GetFixedWidth() { return buttonSize; }

        //----------------------------------------------------------------------------------------------------
        internal override bool IsOpaque() { return false; }

        //----------------------------------------------------------------------------------------------------
        internal override void Attach(IShape shape)
        {
            // The button must exist before base.Attach adds GetControl() to the panel. Its popup's
            // Closed event returns focus to the view.
            button = new FilterDropDownButton(this, shape);
            button.GetPopup().Closed += OnPopupClosed;

            base.Attach(shape);
        }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);

            // A Value change refreshes the filter menu's contents, while an Appearance change only
            // repaints the button.
            if ((changes & ShapeChanges.Value) != 0)
                RefreshMenu();

            if ((changes & ShapeChanges.Appearance) != 0)
                button.Invalidate();
        }

        //----------------------------------------------------------------------------------------------------
        private void RefreshMenu()
        {
            // Skips the refresh when it arrives before Attach has created the button.
            if (button != null)
                GetFilterMenu().Refresh();
        }

        //----------------------------------------------------------------------------------------------------
        protected override void SetControlBounds(PixelBounds bounds)
        {
            // GetDropDownBounds sets buttonSize before base.SetControlBounds reads it through
            // GetFixedWidth and GetFixedHeight. Swapping these steps would size the control from
            // the previous value.
            PixelBounds tfBntFm = GetDropDownBounds(true, out buttonSize);

            int leadPad   = buttonSize;
            int trailPad  = buttonSize;

            // The button hugs the right and bottom edges of the drop-down area but never starts
            // before its left or top. Example: with left 200, right 260 and size 16, the left is
            // 243; with left 250, it stays at 250.
            int fmLeft = Math.Max(
                tfBntFm.Left(),
                tfBntFm.Right() - leadPad - 1
                );
            int fmTop  = Math.Max(
                tfBntFm.Top(),
                tfBntFm.Bottom() - trailPad - 1
                );

            // The incoming bounds are ignored. The base receives the box computed here, with
            // buttonSize for both remaining arguments.
            base.SetControlBounds(new PixelBounds(fmLeft, fmTop, leadPad, trailPad));
        }

        //----------------------------------------------------------------------------------------------------
        private void OnPopupClosed(object sender, EventArgs e)
        {
            RestoreViewFocus();
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class ButtonShape : FormControlShape
    {
        private Button button;

        //----------------------------------------------------------------------------------------------------
        internal ButtonShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
            // AutoSize is off so that only SetControlBounds decides the size. System colors give
            // the button the standard control look.
            button = new Button();
            button.AutoSize = false;
            button.BackColor = SystemColors.Control;
            button.ForeColor = SystemColors.ControlText;

            // Click is wired at construction, because a button has no initial state that could
            // trigger it.
            button.Click += OnButtonClick;
        }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return button; }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);

            if ((changes & ShapeChanges.Appearance) != 0)
            {
                // Caption, font and color are all copied from the shape, and then the text
                // alignment follows the shape's alignment.
                ApplyText(true, true, true);

                button.TextAlign = GetContentAlignment(GetShapeObject());
            }
        }

        //----------------------------------------------------------------------------------------------------
        private ContentAlignment GetContentAlignment(ITextFrame textFrame)
        {
            // Vertical alignment picks the row and horizontal alignment picks the column. Anything
            // other than Top or Bottom is middle, and anything other than Left or Right is center.
            // Example: VAlign.Top with HAlign.Right gives TopRight; any other vertical value with
            // HAlign.Left gives MiddleLeft.
            HAlign hAlign = textFrame.HorizontalAlignment;
            switch (textFrame.VerticalAlignment)
            {
                case VAlign.Top:
                    switch (hAlign)
                    {
                        case HAlign.Left: return ContentAlignment.TopLeft;
                        case HAlign.Right: return ContentAlignment.TopRight;
                        default: return ContentAlignment.TopCenter;
                    }
                case VAlign.Bottom:
                    switch (hAlign)
                    {
                        case HAlign.Left: return ContentAlignment.BottomLeft;
                        case HAlign.Right: return ContentAlignment.BottomRight;
                        default: return ContentAlignment.BottomCenter;
                    }
                default:
                    switch (hAlign)
                    {
                        case HAlign.Left: return ContentAlignment.MiddleLeft;
                        case HAlign.Right: return ContentAlignment.MiddleRight;
                        default: return ContentAlignment.MiddleCenter;
                    }
            }
        }

        //----------------------------------------------------------------------------------------------------
        private void OnButtonClick(object sender, EventArgs e)
        {
            RunOperation(Operation.Kind.Click, OnClick);
        }

        //----------------------------------------------------------------------------------------------------
        private void OnClick(Operation op)
        {
            // The click action fires before focus moves back to the view.
            FireShapeAction(ShapeActionType.Click);

            RestoreViewFocus();
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class CheckBoxShape : FormControlShape
    {
        private CheckBox checkBox;
        /// <summary>
        /// The last value reported through the shape action: 0 unchecked, 1 checked, 2
        /// indeterminate. A CheckStateChanged action fires only when a user change differs from it.
        /// </summary>
        private int checkValue;

        //----------------------------------------------------------------------------------------------------
        internal CheckBoxShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
            checkBox = new CheckBox();
            // Transparent background and a 5-pixel left padding. OnShapeChanged later replaces the
            // background with the shape's fill color.
            checkBox.AutoSize = false;
            checkBox.BackColor = System.Drawing.Color.Transparent;
            checkBox.Padding = new Padding(5, 0, 0, 0);
        }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return checkBox; }

        //----------------------------------------------------------------------------------------------------
        internal override void Attach(IShape shape)
        {
            base.Attach(shape);

            // The value is truncated to int, and the initial state is set before CheckStateChanged
            // is subscribed, so it does not write back to the model. Only value 2 switches the box
            // to three-state indeterminate, and any value other than 1 leaves Checked false.
            checkValue = (int)GetValue();
            checkBox.Checked = checkValue == 1;
            if (checkValue == 2)
            {
                checkBox.ThreeState = true;
                checkBox.CheckState = CheckState.Indeterminate;
            }

            checkBox.CheckStateChanged += OnCheckStateChanged;
        }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);

            // The fill color is reapplied on every change, whatever flags are set.
            GetControl().BackColor = SpreadsheetGear.Drawing.Color.GetDrawingColor(
                ColorHelper.GetFillColor(GetShape().Fill));
            // Caption and font follow the shape, while ForeColor is left as it is.
            if ((changes & ShapeChanges.Appearance) != 0)
                ApplyText(true, true, false);

            if ((changes & ShapeChanges.Value) != 0)
                UpdateCheckState();
        }

        //----------------------------------------------------------------------------------------------------
        private void UpdateCheckState()
        {
            bool isChecked, isDeterminate;
            // After truncation to int, 1 means checked, 2 means indeterminate, and 0 or anything
            // else means unchecked. Example: 1.9 becomes 1 and shows checked; 3 falls to default
            // and shows unchecked.
            switch ((int)GetValue())
            {
                // Checked...
                case 1:
                    isChecked = true;
                    isDeterminate = true;
                    break;
                // Unchecked...
                case 0:
                default:
                    isChecked = false;
                    isDeterminate = true;
                    break;
                // Indeterminate...
                case 2:
                    isChecked = false;
                    isDeterminate = false;
                    break;
            }

            ControlHelper.SetCheckBoxState(checkBox, isChecked, isDeterminate, true);
        }

        //----------------------------------------------------------------------------------------------------
        private void OnCheckStateChanged(object sender, EventArgs e)
        {
            // Maps the box state back to the 0/1/2 values used by UpdateCheckState. The default
            // case shares the Unchecked branch.
            int value;
            switch (checkBox.CheckState)
            {
                case CheckState.Checked: value = 1; break;
                default:
                case CheckState.Unchecked: value = 0; break;
                case CheckState.Indeterminate: value = 2; break;
            }

            // The linked cell is written on every state change. The action and the focus return
            // happen only when the new value differs from checkValue.
            RunOperation(Operation.Kind.SetCheckValue, op =>
            {
                SyncTask.Wait(op, SetLinkedValue(op, value));

                if (checkValue != value)
                {
                    checkValue = value;
                    FireShapeAction(ShapeActionType.CheckStateChanged);

                    RestoreViewFocus();
                }
            });
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class CustomControlShape : FormControlShape
    {
        /// <summary>
        /// Supplied by the site through CreateCustomControlShape, and disposed by Detach like any
        /// other hosted control.
        /// </summary>
        private Control control;

        //----------------------------------------------------------------------------------------------------
        internal CustomControlShape(ViewHost viewHost, ShapeHost.Parent parent, Control control, int order)
            : base(viewHost, parent, order)
        {
            this.control = control;
        }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return control; }

        //----------------------------------------------------------------------------------------------------
        internal override bool IsOpaque() { return false; }
    }

    //----------------------------------------------------------------------------------------------------
    internal class ComboListShape : FormControlShape
    {
        /// <summary>
        /// Created in Attach, so it is null before attaching.
        /// </summary>
        private ListDropDownButton dropDown;
        /// <summary>
        /// Set by SetControlBounds through GetDropDownBounds and returned as both fixed width and
        /// fixed height.
        /// </summary>
        private int buttonSize;
        /// <summary>
        /// Initialized from the control format's ListIndex in Attach and kept current by
        /// ApplySelectedIndex.
        /// </summary>
        private int selectedIndex;
        /// <summary>
        /// False while UpdateList pushes model data into the list, so the SelectedIndexChanged this
        /// causes does not write back to the linked cell.
        /// </summary>
        private bool propagateChanges;

        //----------------------------------------------------------------------------------------------------
        internal ComboListShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
            propagateChanges = true;
        }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return dropDown; }

        //----------------------------------------------------------------------------------------------------
        internal override int GetFixedHeight() { return buttonSize; }

        //----------------------------------------------------------------------------------------------------
        internal override int GetFixedWidth() { return buttonSize; }

        //----------------------------------------------------------------------------------------------------
        internal ListDropDown.DropDownListBox GetListBox() { return dropDown.GetListBox(); }

        //----------------------------------------------------------------------------------------------------
        internal override bool IsOpaque() { return false; }

        //----------------------------------------------------------------------------------------------------
        internal override void Attach(IShape shape)
        {
            // The starting index is read first. The button and its event hooks must exist before
            // base.Attach adds the control to the panel.
            selectedIndex = ((ShapeImpl)shape).GetControlFormat().ListIndex;
            dropDown = new ListDropDownButton(this, shape);
            dropDown.GetPopup().Closed += OnPopupClosed;
            dropDown.GetListBox().SelectedIndexChanged += OnSelectedIndexChanged;

            base.Attach(shape);
        }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);
            if ((changes & ShapeChanges.Appearance) != 0)
            {
                // Only the font is applied to the button, and it is copied to the popup list so
                // both use the same font.
                ApplyText(false, true, false);
                GetListBox().Font = GetControl().Font;
            }
            if ((changes & ShapeChanges.Value) != 0)
                UpdateList();
        }

        //----------------------------------------------------------------------------------------------------
        private void UpdateList()
        {
            // propagateChanges is off for the whole update and is restored in finally even if a
            // step throws.
            propagateChanges = false;
            try
            {
                ListDropDown.DropDownListBox listBox = GetListBox();
                listBox.SetItems(GetModel().List);
                int lines = GetModel().DropDownLines;
                // The model's line count is kept within 1..100 by Util.Clamp before it reaches the
                // list. Each list property is written only when it differs.
                lines = Util.Clamp(1, lines, 100);
                if (listBox.GetDropDownLines() != lines)
                    listBox.SetDropDownLines(lines);
                int index = GetListIndex();
                if (listBox.SelectedIndex != index)
                    listBox.SelectedIndex = index;
            }
            finally { propagateChanges = true; }
        }

        //----------------------------------------------------------------------------------------------------
        protected override void SetControlBounds(PixelBounds bounds)
        {
            // buttonSize is refreshed here before base.SetControlBounds reads it through the
            // fixed-size overrides.
            PixelBounds tfBntFm = GetDropDownBounds(true, out buttonSize);

            int leadPad  = buttonSize;
            int trailPad = buttonSize;

            // Unlike DropDownShape, the box starts one pixel past the right edge of the drop-down
            // area. Its top hugs the bottom edge without going above the area's top.
            PixelBounds tfBounds = new PixelBounds(
                tfBntFm.Right() + 1,
                Math.Max(tfBntFm.Top(), tfBntFm.Bottom() - trailPad - 1),
                leadPad,
                trailPad
                );

            // The span from the drop-down area's left edge to the box's right edge is handed to
            // the list box, and a negative span becomes 0.
            int shellWidth = Math.Max(tfBounds.Right() - tfBntFm.Left(), 0);
            GetListBox().SetExtraWidth(shellWidth);

            base.SetControlBounds(tfBounds);
        }

        //----------------------------------------------------------------------------------------------------
        internal override bool TryDropDown()
        {
            // Always opens the list and reports success.
            dropDown.ShowDropDown(true);
            return true;
        }

        //----------------------------------------------------------------------------------------------------
        private void OnPopupClosed(object sender, EventArgs e)
        {
            RestoreViewFocus();
        }

        //----------------------------------------------------------------------------------------------------
        private void OnSelectedIndexChanged(object sender, EventArgs e)
        {
            RunOperation(Operation.Kind.SetListIndex, ApplySelectedIndex);
        }

        //----------------------------------------------------------------------------------------------------
        private void ApplySelectedIndex(Operation op)
        {
            // Only user-driven changes reach the linked cell, because changes made by UpdateList
            // are skipped through propagateChanges. No shape action fires here; only the cached
            // index is updated.
            int index = GetListBox().SelectedIndex;

            if (propagateChanges)
                SyncTask.Wait(op, SetLinkedIndex(op, index));

            if (selectedIndex != index)
                selectedIndex = index;
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class ComboBoxShape : FormControlShape
    {
        private ComboBox comboBox;
        /// <summary>
        /// True when the items have changed since the drop-down width was last fitted. It starts
        /// true so that the first opening fits the width.
        /// </summary>
        private bool itemsChanged;
        /// <summary>
        /// False while UpdateList loads model data, so the resulting SelectedIndexChanged does not
        /// write back to the linked cell.
        /// </summary>
        private bool propagateChanges;
        /// <summary>
        /// The last index reported through the SelectedIndexChanged action, seeded from the model
        /// in Attach.
        /// </summary>
        private int selectedIndex;

        //----------------------------------------------------------------------------------------------------
        internal ComboBoxShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
            comboBox = new ComboBox();
            comboBox.AutoSize = false;
            // DropDownList allows picking only, with no typing. IntegralHeight off stops the
            // height from snapping to whole items.
            comboBox.DropDownStyle = ComboBoxStyle.DropDownList;
            comboBox.IntegralHeight = false;

            itemsChanged = true;
            propagateChanges = true;
        }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return comboBox; }

        //----------------------------------------------------------------------------------------------------
        internal override int GetFixedHeight() { return comboBox.PreferredHeight; }

        //----------------------------------------------------------------------------------------------------
        internal override bool HandlesMouseWheel() { return comboBox.ContainsFocus && comboBox.DroppedDown; }

        //----------------------------------------------------------------------------------------------------
        internal override void Attach(IShape shape)
        {
            // Handlers are hooked after base.Attach, and selectedIndex is seeded from the model
            // before any user change can be compared with it.
            base.Attach(shape);

            selectedIndex = GetListIndex();

            comboBox.DropDown += OnDropDown;
            comboBox.DropDownClosed += OnDropDownClosed;
            comboBox.SelectedIndexChanged += OnSelectedIndexChanged;
        }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);

            if ((changes & ShapeChanges.Appearance) != 0)
                ApplyText(false, true, false);

            if ((changes & ShapeChanges.Value) != 0)
                UpdateList();
        }

        //----------------------------------------------------------------------------------------------------
        protected override void SetControlBounds(PixelBounds bounds)
        {
            // Any open list is closed before the control is moved or resized.
            comboBox.DroppedDown = false;
            base.SetControlBounds(bounds);
        }

        //----------------------------------------------------------------------------------------------------
        private void UpdateList()
        {
            propagateChanges = false;
            try
            {
                string[] currItems = GetModel().List;
                // Items are rebuilt only when their contents differ. BeginUpdate and EndUpdate
                // suppress repainting during the clear and refill, and itemsChanged makes the next
                // opening refit the width.
                if (!Util.ItemsEqual(currItems, comboBox.Items))
                {
                    itemsChanged = true;
                    comboBox.BeginUpdate();
                    comboBox.Items.Clear();
                    comboBox.Items.AddRange(currItems);
                    comboBox.EndUpdate();
                }

                int lines = GetModel().DropDownLines;
                // The model's line count is kept within 1..100 by Util.Clamp, and MaxDropDownItems
                // is written only when it differs.
                lines = Util.Clamp(1, lines, 100);
                if (comboBox.MaxDropDownItems != lines)
                    comboBox.MaxDropDownItems = lines;

                int selIndex = GetListIndex();
                if (comboBox.SelectedIndex != selIndex)
                    comboBox.SelectedIndex = selIndex;
            }
            finally { propagateChanges = true; }
        }

        //----------------------------------------------------------------------------------------------------
        private void OnDropDown(object sender, EventArgs e)
        {
            // Fits the drop-down width once per item change rather than on every opening. The null
            // argument is cast to List<string> to select that overload of AdjustDropDownWidth.
            if (itemsChanged)
            {
                ControlHelper.AdjustDropDownWidth(sender as ComboBox, (List<string>)null);
                itemsChanged = false;
            }
        }

        //----------------------------------------------------------------------------------------------------
        private void OnDropDownClosed(object sender, EventArgs e)
        {
            RestoreViewFocus();
        }

        //----------------------------------------------------------------------------------------------------
        private void OnSelectedIndexChanged(object sender, EventArgs e)
        {
            RunOperation(Operation.Kind.SetListIndex, ApplySelectedIndex);
        }

        //----------------------------------------------------------------------------------------------------
        private void ApplySelectedIndex(Operation op)
        {
            // Same write-back guard as ComboListShape, but here a changed index also fires
            // SelectedIndexChanged as a shape action.
            int index = comboBox.SelectedIndex;

            if (propagateChanges)
                SyncTask.Wait(op, SetLinkedIndex(op, index));

            if (selectedIndex != index)
            {
                selectedIndex = index;
                FireShapeAction(ShapeActionType.SelectedIndexChanged);
            }
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class GroupBoxShape : FormControlShape
    {
        /// <summary>
        /// The panel for this shape goes to index shape count minus z-order position instead of the
        /// default 0, so it sits behind controls placed at the front. Example: 5 shapes and
        /// position 2 give index 3.
        /// </summary>
        private GroupBoxControl groupBox;

        //----------------------------------------------------------------------------------------------------
        internal GroupBoxShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
            // HandlesMouseDown and HandlesMouseMove return false, so every press and every move
            // over the frame is forwarded to the view.
            groupBox = new GroupBoxControl();
            groupBox.AutoSize = false;
        }

        //----------------------------------------------------------------------------------------------------
        internal override int GetChildIndex() { return GetModel().GetShapeCount() - GetModel().GetZOrderPosition(); }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return groupBox; }

        //----------------------------------------------------------------------------------------------------
        internal override bool IsOpaque() { return false; }

        //----------------------------------------------------------------------------------------------------
        internal override bool HandlesMouseDown() { return false; }

        //----------------------------------------------------------------------------------------------------
        internal override bool HandlesMouseMove() { return false; }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);

            if ((changes & ShapeChanges.Appearance) != 0)
                ApplyText(true, true, false);
        }

        //----------------------------------------------------------------------------------------------------
        private class GroupBoxControl : GroupBox
        {
            internal GroupBoxControl()
            {
                // User painting with double buffering and ResizeRedraw repaints the whole frame on
                // each resize without flicker. OnPaint below replaces the default GroupBox
                // drawing.
                DoubleBuffered = true;
                SetStyle(ControlStyles.AllPaintingInWmPaint, true);
                SetStyle(ControlStyles.UserPaint, true);
                SetStyle(ControlStyles.ResizeRedraw, true);
            }

            protected override void OnPaint(PaintEventArgs e)
            {
                // Only the frame and the caption are drawn, always in the Normal state, with the
                // current text and font; no background is filled here.
                GroupBoxRenderer.DrawGroupBox(e.Graphics, ClientRectangle, Text, Font, GroupBoxState.Normal);
            }
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class LabelShape : FormControlShape
    {
        private Label label;

        //----------------------------------------------------------------------------------------------------
        internal LabelShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
            label = new Label();
            // AutoSize is off so that the shape's bounds decide the size.
            label.AutoSize = false;

            // Label clicks fire a Click shape action. Unlike ButtonShape, focus is not returned to
            // the view afterwards.
            label.Click += OnLabelClick;
        }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return label; }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);

            if ((changes & ShapeChanges.Appearance) != 0)
                ApplyText(true, true, false);
        }

        //----------------------------------------------------------------------------------------------------
        private void OnLabelClick(object sender, EventArgs e)
        {
            RunOperation(Operation.Kind.Click, OnClick);
        }

        //----------------------------------------------------------------------------------------------------
        private void OnClick(Operation op)
        {
            FireShapeAction(ShapeActionType.Click);
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class ListBoxShape : FormControlShape
    {
        private ListBox listBox;
        private bool propagateChanges;
        private int selectedIndex;

        //----------------------------------------------------------------------------------------------------
        internal ListBoxShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
            listBox = new ListBox();
            listBox.AutoSize = false;
            // IntegralHeight off lets the list fill the shape's height exactly, and the scroll bar
            // stays visible even with few items.
            listBox.IntegralHeight = false;
            listBox.ScrollAlwaysVisible = true;

            propagateChanges = true;
        }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return listBox; }

        //----------------------------------------------------------------------------------------------------
        internal override bool HandlesMouseWheel() { return listBox.ContainsFocus; }

        //----------------------------------------------------------------------------------------------------
        internal override void Attach(IShape shape)
        {
            base.Attach(shape);

            // Seeded from the model before SelectedIndexChanged is hooked, so comparisons in
            // ApplySelectedIndex start from the attached state.
            selectedIndex = GetListIndex();

            listBox.SelectedIndexChanged += OnSelectedIndexChanged;
        }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);

            if ((changes & ShapeChanges.Appearance) != 0)
                ApplyText(false, true, false);

            if ((changes & ShapeChanges.Value) != 0)
                UpdateList();
        }

        //----------------------------------------------------------------------------------------------------
        private void UpdateList()
        {
            propagateChanges = false;
            try
            {
                string[] currItems = GetModel().List;
                // Items are replaced only when they differ, inside BeginUpdate and EndUpdate so
                // the list is not repainted once per item.
                if (!Util.ItemsEqual(currItems, listBox.Items))
                {
                    listBox.BeginUpdate();
                    listBox.Items.Clear();
                    listBox.Items.AddRange(currItems);
                    listBox.EndUpdate();
                }

                int selIndex = GetListIndex();
                if (listBox.SelectedIndex != selIndex)
                    listBox.SelectedIndex = selIndex;
            }
            finally { propagateChanges = true; }
        }

        //----------------------------------------------------------------------------------------------------
        private void OnSelectedIndexChanged(object sender, EventArgs e)
        {
            RunOperation(Operation.Kind.SetListIndex, ApplySelectedIndex);
        }

        //----------------------------------------------------------------------------------------------------
        private void ApplySelectedIndex(Operation op)
        {
            int index = listBox.SelectedIndex;

            if (propagateChanges)
                SyncTask.Wait(op, SetLinkedIndex(op, index));

            // A changed index updates the cache and fires SelectedIndexChanged. Focus is not
            // returned to the view here.
            if (selectedIndex != index)
            {
                selectedIndex = index;
                FireShapeAction(ShapeActionType.SelectedIndexChanged);
            }
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class OptionButtonShape : FormControlShape
    {
        private RadioButton radioButton;
        /// <summary>
        /// The last value reported: 1 when checked, 0 otherwise.
        /// </summary>
        private int checkValue;

        //----------------------------------------------------------------------------------------------------
        internal OptionButtonShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
            radioButton = new RadioButton();
            radioButton.AutoSize = false;
            radioButton.BackColor = System.Drawing.Color.Transparent;
            // Transparent background and a 5-pixel left padding. OnShapeChanged replaces the
            // background with the shape's fill color on every change.
            radioButton.Padding = new Padding(5, 0, 0, 0);
        }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return radioButton; }

        //----------------------------------------------------------------------------------------------------
        internal override void Attach(IShape shape)
        {
            base.Attach(shape);

            checkValue = (int)GetValue();
            // Only value 1 checks the button. The handler is hooked afterwards, so this initial
            // state does not write back.
            radioButton.Checked = checkValue == 1;

            // Each radio button sits alone in its own panel, so Windows Forms' automatic
            // unchecking of sibling radio buttons in one container does not reach other option
            // shapes.
            radioButton.CheckedChanged += OnCheckedChanged;
        }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);

            GetControl().BackColor = SpreadsheetGear.Drawing.Color.GetDrawingColor(
                ColorHelper.GetFillColor(GetShape().Fill));
            if ((changes & ShapeChanges.Appearance) != 0)
                ApplyText(true, true, false);

            if ((changes & ShapeChanges.Value) != 0)
                UpdateCheckState();
        }

        //----------------------------------------------------------------------------------------------------
        private void UpdateCheckState()
        {
            // Any model value other than 1, after truncation to int, shows as unchecked.
            ControlHelper.SetRadioButtonState(radioButton,
                (int)GetValue() == 1,
                true
            );
        }

        //----------------------------------------------------------------------------------------------------
        private void OnCheckedChanged(object sender, EventArgs e)
        {
            // Both checking and unchecking raise CheckedChanged, so the linked cell is written
            // with 1 or 0 each time. The action fires only when that value differs from
            // checkValue.
            int value = radioButton.Checked ? 1 : 0;

            RunOperation(Operation.Kind.SetCheckValue, op =>
            {
                SyncTask.Wait(op, SetLinkedValue(op, value));

                if (checkValue != value)
                {
                    checkValue = value;
                    FireShapeAction(ShapeActionType.CheckStateChanged);
                    RestoreViewFocus();
                }
            });
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class ScrollBarShape : FormControlShape
    {
        private WheelFilteredScrollBar scrollBar;
        /// <summary>
        /// False while UpdateScrollBar loads the model's range and value, so the resulting
        /// ValueChanged does not write back.
        /// </summary>
        private bool propagateChanges;
        /// <summary>
        /// The last value reported through the ValueChanged action, seeded from the model in
        /// Attach.
        /// </summary>
        private double currentValue;
        /// <summary>
        /// An error captured by OnOperationError, held until the scroll ends and then reported by
        /// FinishScroll.
        /// </summary>
        private Exception pendingError;

        //----------------------------------------------------------------------------------------------------
        internal ScrollBarShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
            scrollBar = new WheelFilteredScrollBar();

            propagateChanges = true;
        }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return scrollBar; }

        //----------------------------------------------------------------------------------------------------
        internal override void Attach(IShape shape)
        {
            base.Attach(shape);

            currentValue = GetValue();

            scrollBar.Scroll += OnScroll;
            scrollBar.ValueChanged += OnValueChanged;
        }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);

            if ((changes & ShapeChanges.Value) != 0)
                UpdateScrollBar();
        }

        //----------------------------------------------------------------------------------------------------
        private void UpdateScrollBar()
        {
            propagateChanges = false;
            try
            {
                // The model limits are truncated to int because ScrollBar works in whole numbers.
                // Example: a maximum of 99.9 becomes 99.
                int maximum = (int)GetMaximum();
                int minimum = (int)GetMinimum();
                int smallChange = (int)GetSmallChange();
                int largeChange = (int)GetLargeChange();

                // A Windows Forms scroll bar can only be moved by the user to Maximum -
                // LargeChange + 1, so LargeChange - 1 is added to make the model maximum
                // reachable. Example: maximum 100 and large change 10 give Maximum 109, and the
                // thumb stops at 100.
                maximum += (largeChange - 1);

                if (scrollBar.Maximum != maximum)
                    scrollBar.Maximum = maximum;
                if (scrollBar.Minimum != minimum)
                    scrollBar.Minimum = minimum;
                if (scrollBar.SmallChange != smallChange)
                    scrollBar.SmallChange = smallChange;
                if (scrollBar.LargeChange != largeChange)
                    scrollBar.LargeChange = largeChange;
                // Value is set last, after the range, because ScrollBar.Value throws
                // ArgumentOutOfRangeException outside Minimum..Maximum.
                int value = (int)GetValue();
                if (scrollBar.Value != value)
                    scrollBar.Value = value;
            }
            finally { propagateChanges = true; }
        }

        //----------------------------------------------------------------------------------------------------
        internal override Task OnOperationError(Operation op, Exception exception)
        {
            // Errors from this shape's operations are not reported at once. The latest one is
            // stored, replacing any earlier one, and the completed task ends handling here.
            pendingError = exception;
            return TaskUtil.CompletedTask;
        }

        //----------------------------------------------------------------------------------------------------
        private void OnScroll(object sender, ScrollEventArgs e)
        {
            // Only the final EndScroll event commits edits and reports a pending error, so a drag
            // that writes many values reports at most one error, at its end.
            if (e.Type == ScrollEventType.EndScroll)
                RunOperation(Operation.Kind.EndScroll, FinishScroll);
        }

        //----------------------------------------------------------------------------------------------------
        private void OnValueChanged(object sender, EventArgs e)
        {
            RunOperation(Operation.Kind.SetValue, ApplyValue);
        }

        //----------------------------------------------------------------------------------------------------
        private void FinishScroll(Operation op)
        {
            // The commit result is ignored; the pending error is reported and cleared either way.
            SyncTask.Wait<bool>(op, CommitEdits(op));

            if (pendingError != null)
            {
                SyncTask.Wait(op, ReportError(op, pendingError));
                pendingError = null;
            }
        }

        //----------------------------------------------------------------------------------------------------
        private void ApplyValue(Operation op)
        {
            double value = scrollBar.Value;

            // The linked cell is written only for user changes. ValueChanged fires when the value
            // moved from currentValue, and focus is not restored here.
            if (propagateChanges)
                SyncTask.Wait(op, SetLinkedValue(op, value));

            if (currentValue != value)
            {
                currentValue = value;
                FireShapeAction(ShapeActionType.ValueChanged);
            }
        }

        //----------------------------------------------------------------------------------------------------
        private class WheelFilteredScrollBar : VScrollBar
        {
            //----------------------------------------------------------------------------------------------------
            // This guards against the DotNet Controls wheel handling -- Only DotNet Controls within the control 
            // that this guard is put onto will handle a wheel event.
            protected override void OnMouseWheel(MouseEventArgs e)
            {
                if (ContainsFocus)
                    base.OnMouseWheel(e);
            }
        }
    }

    //----------------------------------------------------------------------------------------------------
    internal class SpinnerShape : FormControlShape
    {
        private NumericUpDown upDown;
        /// <summary>
        /// Defaults to false and is set to true only in UpdateSpinner's finally block, so
        /// OnValueChanged starts no operation until the spinner has been loaded from the model
        /// once.
        /// </summary>
        private bool propagateChanges;
        /// <summary>
        /// The last value reported through the ValueChanged action, seeded from the model in
        /// Attach.
        /// </summary>
        private double currentValue;

        //----------------------------------------------------------------------------------------------------
        internal SpinnerShape(ViewHost viewHost, ShapeHost.Parent parent, int order)
            : base(viewHost, parent, order)
        {
            upDown = new NumericUpDown();
            upDown.AutoSize = false;
        }

        //----------------------------------------------------------------------------------------------------
        internal override Control GetControl() { return upDown; }

        //----------------------------------------------------------------------------------------------------
        internal override int GetFixedHeight() { return upDown.PreferredHeight; }

        //----------------------------------------------------------------------------------------------------
        internal override void Attach(IShape shape)
        {
            base.Attach(shape);

            currentValue = GetValue();

            upDown.ValueChanged += OnValueChanged;
        }

        //----------------------------------------------------------------------------------------------------
        internal override void OnShapeChanged(UpdateContext context, ShapeChanges changes)
        {
            base.OnShapeChanged(context, changes);

            if ((changes & ShapeChanges.Appearance) != 0)
                ApplyText(false, true, false);

            if ((changes & ShapeChanges.Value) != 0)
                UpdateSpinner();
        }

        //----------------------------------------------------------------------------------------------------
        private void UpdateSpinner()
        {
            propagateChanges = false;

            try
            {
                // The double limits are converted to decimal, and that conversion throws
                // OverflowException for NaN, infinity, or values beyond decimal's range.
                decimal maximum = (decimal)GetMaximum();
                if (upDown.Maximum != maximum)
                    upDown.Maximum = maximum;

                decimal minimum = (decimal)GetMinimum();
                if (upDown.Minimum != minimum)
                    upDown.Minimum = minimum;

                decimal increment = (decimal)GetSmallChange();
                if (upDown.Increment != increment)
                    upDown.Increment = increment;

                // Value is set after the limits because NumericUpDown.Value throws
                // ArgumentOutOfRangeException outside Minimum..Maximum.
                decimal value = (decimal)GetValue();
                if (upDown.Value != value)
                    upDown.Value = value;
            }
            finally { propagateChanges = true; }
        }

        //----------------------------------------------------------------------------------------------------
        private void OnValueChanged(object sender, EventArgs e)
        {
            // Unlike the other shapes, the flag is checked before an operation starts, so
            // model-driven updates run no operation at all.
            if (propagateChanges)
                RunOperation(Operation.Kind.SetValue, ApplyValue);
        }

        //----------------------------------------------------------------------------------------------------
        private void ApplyValue(Operation op)
        {
            double value = (double)upDown.Value;

            // The linked cell is written unconditionally here. The action and the focus return
            // happen only when the value differs from currentValue.
            SyncTask.Wait(op, SetLinkedValue(op, value));

            if (currentValue != value)
            {
                currentValue = value;
                FireShapeAction(ShapeActionType.ValueChanged);
                RestoreViewFocus();
            }
        }
    }
}
