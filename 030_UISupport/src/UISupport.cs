/*
 * Provides dark-theme WinForms helpers: optional colour setters for controls and tool-strip items,
 * a combo box that draws its own border, and a dark menu colour table and renderer. The combo box
 * hooks its window procedure: it lets the native control paint first, then draws a border over it,
 * and answers a colour message with a cached GDI brush that it frees on disposal. The colour table
 * supplies the greys that the renderer reads through ColorTable, so the renderer is meant to be
 * built with a DarkMenuColorTable. The tool-strip host wraps the combo box so it can sit in tool,
 * menu and status strips, and it re-raises the combo's DropDownClosed event.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace UISupport
{
    public static class ControlExtensions
    {
        /// <summary>
        /// A null argument leaves that property as it is, so SetColors(backColor: Color.Black)
        /// changes only BackColor.
        /// </summary>
        public static void SetColors(this Control control, Color? foreColor = null, Color? backColor = null)
        {
            if (foreColor.HasValue)
            {
                control.ForeColor = foreColor.Value;
            }
            if (backColor.HasValue)
            {
                control.BackColor = backColor.Value;
            }
        }
        /// <summary>
        /// Same as the Control overload, for ToolStripItem, which does not derive from Control.
        /// </summary>
        public static void SetColors(this ToolStripItem item, Color? foreColor = null, Color? backColor = null)
        {
            if (foreColor.HasValue)
            {
                item.ForeColor = foreColor.Value;
            }
            if (backColor.HasValue)
            {
                item.BackColor = backColor.Value;
            }
        }
    }

    /// <summary>
    /// A ComboBox whose window procedure draws a one-pixel BorderColor frame after each paint and
    /// supplies its own background brush.
    /// </summary>
    public class CustomComboBox : ComboBox
    {
        public CustomComboBox(Size? size = null)
        {
            BorderColor = Color.DimGray;
            if (size != null)
            {
                Size = size.Value;
            }
            // Double buffering and painting only in WM_PAINT cut flicker when the border is drawn
            // over the native paint.
            SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            UpdateStyles();
        }

        [System.ComponentModel.Browsable(true)]
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DefaultValue(typeof(Color), "DimGray")]
        public Color BorderColor { get; set; }

        const int WM_PAINT = 0x000F;

        [DllImport("gdi32.dll")]
        internal static extern IntPtr CreateSolidBrush(int color);

        [DllImport("gdi32.dll")]
        internal static extern int SetBkColor(IntPtr hdc, int color);

        [DllImport("gdi32.dll")]
        internal static extern bool DeleteObject(IntPtr hObject);

        /// <summary>
        /// Read once, when the instance is created; the inner repaint leaves this many pixels on
        /// the right untouched.
        /// </summary>
        private int buttonWidth = SystemInformation.HorizontalScrollBarArrowWidth;

        /// <summary>
        /// Unmanaged GDI brush handle, created lazily in WndProc and owned by this control; Zero
        /// means no brush exists yet.
        /// </summary>
        private IntPtr backBrush = IntPtr.Zero;
        /// <summary>
        /// BackColor at the time backBrush was created, so a change of colour can be detected.
        /// </summary>
        private Color backBrushColor;

        protected override void WndProc(ref Message m)
        {
            // The base runs first so that the native paint is finished before the frame is drawn
            // over it; drawn earlier, the frame would be painted over.
            base.WndProc(ref m);
            switch (m.Msg)
            {
                case WM_PAINT:
                    using (var graphics = Graphics.FromHwnd(Handle))
                    {
                        using (var p = new Pen(BorderColor, 1))
                        {
                            // DrawRectangle covers width+1 by height+1 pixels, hence the -1s to
                            // keep the frame inside the control.
                            graphics.DrawRectangle(p, 0, 0, Width - 1, Height - 1);
                        }
                        using (Pen p = new Pen(BackColor, 2))
                        {
                            // Repaints a 2-pixel BackColor band inside the frame. For example,
                            // Width 120, Height 21 and buttonWidth 17 give a rectangle at (2,2) of
                            // 99 by 17.
                            graphics.DrawRectangle(p, 2, 2, Width - buttonWidth - 4, Height - 4);
                        }
                    }
                    break;
                // For this message, WParam is used as a device context handle, and the brush
                // placed in m.Result is returned to the caller.
                case 0x0138:
                    // - This sets the background colour
                    SetBkColor(m.WParam, ColorTranslator.ToWin32(BackColor));

                    // - This returns the brush used to paint the background.
                    if (backBrush == IntPtr.Zero || backBrushColor != BackColor)
                    {
                        // Only one brush is kept: the old handle is deleted before a new one
                        // replaces it. Otherwise each change of BackColor would leak a GDI object.
                        if (backBrush != IntPtr.Zero)
                        {
                            DeleteObject(backBrush);
                        }
                        backBrush = CreateSolidBrush(ColorTranslator.ToWin32(BackColor));
                        backBrushColor = BackColor;
                    }
                    m.Result = backBrush;
                    break;
            }
        }

        protected override void Dispose(bool disposing)
        {
            // Freed whether or not disposing is true, since the handle is unmanaged. It is reset
            // to Zero so a second Dispose does not delete it again.
            if (backBrush != IntPtr.Zero)
            {
                DeleteObject(backBrush);
                backBrush = IntPtr.Zero;
            }
            base.Dispose(disposing);
        }

    }

    /// <summary>
    /// Fixed dark greys for menus. UseSystemColors is turned off in the constructor, and the
    /// renderer below reads these overrides.
    /// </summary>
    public class DarkMenuColorTable : ProfessionalColorTable
    {
        readonly Color DarkGrey = Color.FromArgb(255, 83, 83, 83);
        readonly Color DarkerGrey = Color.FromArgb(255, 64, 64, 64);

        public DarkMenuColorTable() => UseSystemColors = false;

        public override Color ToolStripDropDownBackground
        {
            get
            {
                return this.DarkerGrey;
            }
        }
        public override Color MenuBorder
        {
            get
            {
                return Color.FromArgb(255, 128, 128, 128);
            }
        }
        public override Color MenuItemBorder
        {
            get
            {
                return Color.FromArgb(255, 128, 128, 128);
            }
        }
        public override Color MenuItemSelected
        {
            get
            {
                return this.DarkGrey;
            }
        }
        public override Color MenuItemSelectedGradientBegin
        {
            get
            {
                return Color.FromArgb(255, 128, 128, 128);
            }
        }
        public override Color MenuItemSelectedGradientEnd
        {
            get
            {
                return Color.FromArgb(255, 128, 128, 128);
            }
        }
        /// <summary>
        /// Gets the starting color of the gradient used in the menu strip.
        /// </summary>
        public override Color MenuStripGradientBegin
        {
            get
            {
                return this.DarkerGrey;
            }
        }
        /// <summary>
        /// Gets the end color of the gradient used in the menu strip.
        /// </summary>
        public override Color MenuStripGradientEnd
        {
            get
            {
                return this.DarkerGrey;
            }
        }
    }

    public class DarkMenuRenderer : ToolStripProfessionalRenderer
    {
        readonly Color DarkGrey = Color.FromArgb(255, 83, 83, 83);
        readonly Color DarkerGrey = Color.FromArgb(255, 64, 64, 64);

        /// <summary>
        /// The table passed in becomes ColorTable. The overrides read ToolStripDropDownBackground,
        /// MenuBorder, MenuItemBorder and MenuItemSelectedGradientBegin from it.
        /// </summary>
        public DarkMenuRenderer(ProfessionalColorTable colorTable) : base(colorTable) { }

        protected override void OnRenderMenuItemBackground(ToolStripItemRenderEventArgs e)
        {
            // Item-local coordinates: e.Graphics is already translated to the item, so the origin
            // is Point.Empty.
            Rectangle itemRect = new Rectangle(Point.Empty, e.Item.Size);
            // Drop-down items get a flat fill: the table background, or DarkGrey when selected.
            // Top-level items get custom drawing only while pressed and otherwise fall back to the
            // base renderer.
            if (e.Item.IsOnDropDown)
            {
                if (!e.Item.Selected)
                {
                    using (SolidBrush brush = new SolidBrush(this.ColorTable.ToolStripDropDownBackground))
                        e.Graphics.FillRectangle(brush, itemRect);
                }
                else
                {
                    using (SolidBrush brush = new SolidBrush(this.DarkGrey))
                        e.Graphics.FillRectangle(brush, itemRect);
                }
            }
            else
            {
                if (e.Item.Pressed == true)
                {
                    using (SolidBrush brush = new SolidBrush(this.ColorTable.ToolStripDropDownBackground))
                    using (Pen pen = new Pen(this.ColorTable.MenuItemBorder))
                    {
                        e.Graphics.FillRectangle(brush, itemRect);
                        // Narrowed by one so the border's right edge, which DrawRectangle draws
                        // one pixel past Width, stays inside the item.
                        itemRect.Width -= 1;
                        e.Graphics.DrawRectangle(pen, itemRect);
                    }
                }
                else
                    base.OnRenderMenuItemBackground(e);
            }
        }
        protected override void OnRenderItemText(ToolStripItemTextRenderEventArgs e)
        {
            base.OnRenderItemText(e);
            e.Item.ForeColor = (e.Item.Selected) ? Color.White : Color.White;
        }
        protected override void OnRenderImageMargin(ToolStripRenderEventArgs e)
        {
            // The base draws first, then the whole margin is filled with the drop-down background,
            // covering the base colours.
            base.OnRenderImageMargin(e);
            Rectangle imgRect = e.AffectedBounds;
            Graphics g = e.Graphics;
            using (SolidBrush brush = new SolidBrush(this.ColorTable.ToolStripDropDownBackground))
                g.FillRectangle(brush, imgRect);
        }
        protected override void OnRenderSeparator(ToolStripSeparatorRenderEventArgs e)
        {
            Rectangle bounds = new Rectangle(Point.Empty, e.Item.Size);
            float padding = 5f; //PADDING FROM LEFT AND RIGHT
            // For an item of 100 by 10, y is 5 and the line runs from (5,5) to (95,5), since
            // bounds.Right equals the width.
            float y = bounds.Height / 2F; //TO ALIGN THE SEPARATOR TO MIDDLE

            Graphics g = e.Graphics;

            using (SolidBrush brush = new SolidBrush(this.ColorTable.ToolStripDropDownBackground))
            using (Pen pen = new Pen(this.ColorTable.MenuBorder))
            {
                g.FillRectangle(brush, bounds);
                Point p1 = new Point((int)padding, (int)y);
                Point p2 = new Point(bounds.Right - (int)padding, (int)y);
                g.DrawLine(pen, p1, p2);
            }
        }
        protected override void OnRenderButtonBackground(ToolStripItemRenderEventArgs e)
        {
            // Only an enabled button that is checked and toggles on click is filled with
            // MenuItemSelectedGradientBegin; all other buttons keep base rendering.
            if ((e.Item is ToolStripButton) && ((ToolStripButton)e.Item).CheckOnClick && ((ToolStripButton)e.Item).Checked && ((ToolStripButton)e.Item).Enabled)
            {
                var bounds = new Rectangle(Point.Empty, e.Item.Size);
                using (SolidBrush brush = new SolidBrush(this.ColorTable.MenuItemSelectedGradientBegin))
                    e.Graphics.FillRectangle(brush, bounds);
            }
            else
                base.OnRenderButtonBackground(e);
        }

    }

    [ToolStripItemDesignerAvailability(
   ToolStripItemDesignerAvailability.ToolStrip
   | ToolStripItemDesignerAvailability.MenuStrip
   | ToolStripItemDesignerAvailability.StatusStrip)]
    public class ToolStripCustomComboBox : ToolStripControlHost
    {
        /// <summary>
        /// Control is the CustomComboBox passed to the base constructor, so the cast yields it.
        /// Items forwards to that combo's own collection.
        /// </summary>
        public CustomComboBox CustomComboBox { get { return Control as CustomComboBox; } }
        public ComboBox.ObjectCollection Items { get { return CustomComboBox.Items; } }

        public ToolStripCustomComboBox() : base(new CustomComboBox()) { }

        /// <summary>
        /// The host calls this pair when it attaches or detaches the control. Removing works with a
        /// new delegate because delegates compare equal by target and method.
        /// </summary>
        protected override void OnSubscribeControlEvents(Control c)
        {
            base.OnSubscribeControlEvents(c);
            ((CustomComboBox)c).DropDownClosed += new EventHandler(OnDropDownClosed);
        }

        protected override void OnUnsubscribeControlEvents(Control c)
        {
            base.OnUnsubscribeControlEvents(c);
            ((CustomComboBox)c).DropDownClosed -= new EventHandler(OnDropDownClosed);
        }

        /// <summary>
        /// Re-raises with the host item as sender, so subscribers see the ToolStripCustomComboBox
        /// rather than the inner combo box.
        /// </summary>
        void OnDropDownClosed(object sender, EventArgs e)
        {
            DropDownClosed?.Invoke(this, e);
        }

        [System.ComponentModel.Category("Behavior")]
        public event EventHandler DropDownClosed;

    }


}
