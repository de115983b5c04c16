/*
 * These tests drive the UISupport helpers on real WinForms controls. One test calls the SetColors
 * extension on a label and on a menu item. The other two show a form, pump its messages, and draw
 * it to a bitmap. One of them samples a single pixel of a dark-rendered menu strip, and the other
 * puts a custom combo box on the form and a hosted combo box on the menu.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using UISupport;
using Xunit;

// Runs under Xvfb (xvfb-run): the controls are shown on a real form and painted.
public class UISupportTests
{
    [Fact]
    public void SetColorsChangesOnlyTheColoursGiven()
    {
        var label = new Label { ForeColor = Color.Red, BackColor = Color.Blue };
        // Only backColor is named, so the red foreground must stay as it was.
        label.SetColors(backColor: Color.Black);
        Assert.Equal(Color.Red, label.ForeColor);
        Assert.Equal(Color.Black, label.BackColor);
        var item = new ToolStripMenuItem();
        // Both arguments are positional, and the first one is the foreground.
        item.SetColors(Color.White, Color.Black);
        Assert.Equal(Color.White, item.ForeColor);
    }

    [Fact]
    public void DarkMenuStripIsPaintedDarkGrey()
    {
        using (var form = new Form { ShowInTaskbar = false, Width = 300 })
        {
            var menu = new MenuStrip { Renderer = new DarkMenuRenderer(new DarkMenuColorTable()) };
            form.Controls.Add(menu);
            form.Show();
            // DoEvents runs pending window messages so the menu is sized and laid out before it is
            // drawn.
            Application.DoEvents();
            using (var bmp = new Bitmap(menu.Width, menu.Height))
            {
                menu.DrawToBitmap(bmp, new Rectangle(Point.Empty, menu.Size));
                // The pixel 5 from the right edge at mid-height sits where no item is, so it shows
                // the strip background, which is expected to be 64,64,64.
                Assert.Equal(Color.FromArgb(64, 64, 64).ToArgb(), bmp.GetPixel(menu.Width - 5, menu.Height / 2).ToArgb());
            }
        }
    }

    [Fact]
    public void DarkMenuAndCustomComboBoxPaintOnAForm()
    {
        using (var form = new Form { ShowInTaskbar = false })
        {
            var menu = new MenuStrip { Renderer = new DarkMenuRenderer(new DarkMenuColorTable()) };
            var file = new ToolStripMenuItem("File");
            file.DropDownItems.Add(new ToolStripButton("Toggle") { CheckOnClick = true, Checked = true });
            menu.Items.Add(file);
            var host = new ToolStripCustomComboBox();
            host.Items.Add("one");
            menu.Items.Add(host);
            var combo = new CustomComboBox(new Size(120, 24)) { BackColor = Color.DimGray };
            combo.Items.AddRange(new object[] { "a", "b" });
            form.Controls.Add(combo);
            form.Controls.Add(menu);
            string closedBy = null;
            host.DropDownClosed += (s, e) => closedBy = s.GetType().Name;
            form.Show();
            // Opening File paints the checked toggle item through the dark renderer.
            file.ShowDropDown();
            Application.DoEvents();
            using (var bmp = new Bitmap(form.Width, form.Height))
                form.DrawToBitmap(bmp, new Rectangle(Point.Empty, form.Size));
            Assert.Equal(new Size(120, 24).Width, combo.Width);
            // Setting BackColor is expected to carry over into BorderColor.
            Assert.Equal(Color.DimGray, combo.BorderColor);
            // Items added through the menu host must reach the combo box that it wraps.
            Assert.Equal("one", host.CustomComboBox.Items[0]);
            form.Close();
        }
    }
}
