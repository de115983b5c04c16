/*
 * Wraps WPF menu items behind the IMenuItem interface so callers can build menus without touching
 * WPF types directly. Explicit interface members forward to the inherited WPF properties, except
 * that Tag and Text setters go through the virtual TagEx and TextEx. The nested subclasses
 * override those two hooks to replace the plain text header with drawn content: a colour swatch,
 * an icon canvas, or a centred heading. HeaderMenuItem and InactiveMenuItem also swallow clicks,
 * mouse-enter and keyboard focus so they act as inert rows inside a menu.
 */
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;

namespace RENNOTIA.Windows.Xaml
{
	internal class MenuItem : System.Windows.Controls.MenuItem, IMenuItem
	{
		internal virtual object TagEx
		{
			set
			{
				Tag = value;
			}
		}

		internal virtual string TextEx
		{
			set
			{
				// Every ampersand is dropped rather than turned into an access key, so "&Sort"
				// shows as "Sort".
				string header = value.Replace("&", "");
				Header = header;
			}
		}

		object IMenuItem.Icon
		{
			get
			{
				return Icon;
			}
			set
			{
				Icon = value;
			}
		}
		bool IMenuItem.IsChecked
		{
			get
			{
				return IsChecked;
			}
			set
			{
				// The WPF property is written only when the requested value differs from the
				// current one.
				if (IsChecked != value)
					IsChecked = value;
			}
		}
		bool IMenuItem.IsEnabled
		{
			get
			{
				return IsEnabled;
			}
			set
			{
				if (IsEnabled != value)
					IsEnabled = value;
			}
		}
		bool IMenuItem.IsVisible
		{
			get
			{
				return WpfHelper.GetIsVisible(this);
			}
			set
			{
				WpfHelper.SetIsVisible(this, value);
			}
		}
		string IMenuItem.Name
		{
			get
			{
				return Name;
			}
			set
			{
				Name = value;
			}
		}
		object IMenuItem.Tag
		{
			get
			{
				return Tag;
			}
			set
			{
				TagEx = value;
			}
		}
		string IMenuItem.Text
		{
			get
			{
				// The header is not read back as text, so callers get null here whatever was last
				// assigned.
				return null;
			}
			set
			{
				TextEx = value;
			}
		}
		void IMenuItem.AddItems(IMenuItem[] items)
		{ 
			System.Windows.Controls.ItemCollection subitems = Items;

			// Existing children are cleared first, so repeated calls replace the submenu instead
			// of appending to it.
			subitems.Clear();
			ItemsHelper.AddRange(subitems, items);

			// The parent's check mark comes from the new children through ItemsHelper rather than
			// from the caller.
			IsChecked = ItemsHelper.IsChecked(items);
		}
		/// <summary>
		/// The item holds nothing that needs releasing, so disposal does nothing.
		/// </summary>
		void IMenuItem.Dispose()
		{
		}

		/// <summary>
		/// Shows a colour swatch instead of text; the swatch is rendered from the ColorFilterValue
		/// passed in as the tag, so the tag must be set for anything to appear.
		/// </summary>
		internal class SwatchMenuItem : MenuItem
		{
            Rectangle r;

            internal SwatchMenuItem()
            {
				r = new Rectangle();
				Header = r;
			}

            internal override object TagEx
            {
                set
                {
                    base.TagEx = value;

                    // The swatch's colours come from the range info that this filter value
                    // supplies.
                    ColorFilterValue filterValue = value as ColorFilterValue;

                    using (WpfGraphics graphics = new WpfGraphics())
                    {
                        RangeInfo range = filterValue.GetRangeInfo();
                        RangeRenderer renderer = new RangeRenderer();
                        // Measuring starts from a 68 by 16 pixel box; Measure takes it by ref, and
                        // the rectangle then takes whatever size it returns.
                        PixelRect bounds = new PixelRect(0, 0, 68, 16);
                        renderer.Measure(range, ref bounds);
                        RenderedImage image = renderer.Render(graphics);
                        r.Width = bounds.Width;
                        r.Height = bounds.Height;
                        r.Fill = WpfHelper.CreateBrush(image);
                        // The rendered image becomes the fill, and a one-pixel system dark border
                        // outlines the swatch.
                        r.Stroke = System.Windows.SystemColors.ControlDarkBrush;
                        r.StrokeThickness = 1;
                    }
                }
            }

            internal override string TextEx
            {
                set
                {
                }
            }
		}

		/// <summary>
		/// Shows a conditional-format icon drawn onto a Canvas header, with this item acting as the
		/// IconRenderer's host that supplies bounds, style and centred alignment.
		/// </summary>
		internal class IconMenuItem : MenuItem, IconRenderer.IHost
		{ 
			Canvas c;
			PixelRect rect;
			
			internal IconMenuItem()
			{
				c = new Canvas();
				Header = c;
			}
			
			internal override object TagEx
			{
				set
				{
					base.TagEx = value;

					IconFilterValue icons = value as IconFilterValue;
				
					using (WpfGraphics graphics = new WpfGraphics())
					{
						int left = 0;
						int top = 0;
						int width = 68;
						int height = 15;
				    
						SpreadsheetGear.Icon icon = icons.GetIcon();
						IconRenderer renderer = new IconRenderer(this);
						// The indent passed to DrawIcon equals the row height, here 15.
						int indent = height;
						// The field must be assigned before drawing, because the renderer reads it
						// back through IHost.Bounds.
						rect = new PixelRect(left, top, width, height);
						WpfHelper.SetBounds(c, rect);
						// Drawing is bracketed by Begin and End on the canvas, with the render
						// state saved before and restored after the renderer's Prepare, DrawIcon
						// and Complete steps.
						graphics.Begin(c);
						RendererBase.IState state = new RenderState();
						state.Initialize(graphics);
						state.Save(graphics, true);
						renderer.Prepare();
						renderer.DrawIcon(graphics, icon, indent);
						renderer.Complete(graphics);
						state.Restore(graphics, true);
						graphics.End();
					}
				}
			}
			IconRenderer.Style IconRenderer.IHost.Style
			{
				get
				{
					return IconRenderer.Style.Normal;
				}
			}
			PixelRect IconRenderer.IHost.Bounds
			{
				get
				{
					return rect;
				}
			}
			SpreadsheetGear.HAlign IconRenderer.IHost.HAlign
			{
				get
				{
					return SpreadsheetGear.HAlign.Center;
				}
			}
			SpreadsheetGear.VAlign IconRenderer.IHost.VAlign
			{
				get
				{
					return SpreadsheetGear.VAlign.Center;
				}
			}
			internal override string TextEx
			{
				set
				{
				}
			}
		}
		/// <summary>
		/// A non-selectable section heading, tinted with the menu highlight colour and kept open
		/// when clicked.
		/// </summary>
		internal class HeaderMenuItem : MenuItem
		{ 
			internal HeaderMenuItem()
			{
				System.Windows.Media.Color color = System.Windows.SystemColors.MenuHighlightColor;
				// In high contrast the full system highlight brush is used; otherwise the
				// highlight colour is drawn at alpha 48 of 255, roughly 19 percent opacity.
				Brush brush = WpfHelper.IsHighContrast() ?
					System.Windows.SystemColors.MenuHighlightBrush :
					new SolidColorBrush(System.Windows.Media.Color.FromArgb(48, color.R, color.G, color.B)); 
					
				Background = brush;
				StaysOpenOnClick = true;
			}
			protected override void OnClick()
			{
			}
			protected override void OnMouseEnter(MouseEventArgs e)
			{
			}
			/// <summary>
			/// Marking the focus event handled before the base call keeps keyboard navigation from
			/// settling on the heading.
			/// </summary>
			protected override void OnPreviewGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
			{
				e.Handled = true;
				base.OnPreviewGotKeyboardFocus(e);
			}
			internal override string TextEx
			{
				set
				{
					System.Windows.Controls.TextBlock header = new System.Windows.Controls.TextBlock();
					header.Text = value;
					header.TextAlignment = System.Windows.TextAlignment.Center;
					// These three captions get the same 68-pixel width used by the swatch and icon
					// rows below them; any other caption is 200 wide.
					if (value == "Cell Icons" || value == "Cell Colors" || value == "Font Colors") 
						header.Width = 68;
					else
						header.Width = 200;
				
					Header = header;
				}
			}
		}
        /// <summary>
        /// A plain menu row that ignores clicks, mouse hover and keyboard focus, without the
        /// heading's styling.
        /// </summary>
        internal class InactiveMenuItem : MenuItem
        {
			protected override void OnClick()
			{
			}
			protected override void OnMouseEnter(MouseEventArgs e)
			{
			}
			protected override void OnPreviewGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
			{
				e.Handled = true;
				base.OnPreviewGotKeyboardFocus(e);
			}
        }
	}
}
