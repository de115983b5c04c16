/*
 * Drives a sheet's filter drop-down button and its menu. The button creates a FilterController for
 * the shape and acts as the controller's view. It forwards item, node, editor and action requests
 * to the menu, which it builds in CreateDropDown. The menu can open outside design mode when the
 * sheet is unprotected or its protection allows filtering. On populate, the menu has the
 * controller prepare and then copies the controller's state. The filter-active glyph is painted
 * only when access succeeds and the controller reports a filter, and an editor's apply event
 * closes the menu and commits the selection.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;

internal class FilterDropDownButton : SheetDropDownButton, FilterController.IView
{
	private readonly FilterController controller;

	private FilterDropDownMenu menu;

	internal FilterDropDownButton(FormControlShape formControlShape, IShape shape)
		: base(formControlShape, shape.Sheet)
	{
		// The view methods below that call GetMenu need CreateDropDown to have run first, because
		// menu stays null until then.
		controller = new FilterController(this);
		controller.SetShape(shape);
	}

	internal FilterController GetController()
	{
		return controller;
	}

	protected FilterDropDownMenu GetMenu()
	{
		return menu;
	}

	protected override bool CanOpen()
	{
		// Returns false in design mode. Otherwise it returns true for an unprotected sheet, or
		// else the protection's AllowFiltering flag.
		if (!((IDesignModeAware)base.GetShape()).IsInDesignMode())
		{
			if (!base.GetWorksheet().ProtectContents)
			{
				return true;
			}
			return base.GetWorksheet().Protection.AllowFiltering;
		}
		return false;
	}

	protected override ToolStripDropDown CreateDropDown()
	{
		return menu = new FilterDropDownMenu(this);
	}

	protected override void ShowDropDown()
	{
		GetMenu().RefreshItems();
		// Anchors at the button's bottom-right corner and opens below-left, so the menu hangs
		// under the button toward its left.
		GetDropDown().Show(this, new Point(Width, Height), ToolStripDropDownDirection.BelowLeft);
	}

	protected override void PaintGlyph(Graphics graphics, Rectangle bounds)
	{
		if (IsFilterActive())
		{
			int x = bounds.X;
			int y = bounds.Y;
			int width = bounds.Width;
			int height = bounds.Height;
			int right = bounds.Right;
			int bottom = bounds.Bottom;
			// The glyph takes 80% of the bounds, offset by 10%; for 20x20 bounds at (0,0),
			// filterRectangle is (5, 6, 16, 16) and menuRectangle is (-2, -2, 16, 16).
			int glyphWidth = width * 80 / 100;
			int glyphHeight = height * 80 / 100;
			int offsetX = width * 10 / 100;
			int offsetY = height * 10 / 100;
			global::System.Drawing.Rectangle filterRectangle = new global::System.Drawing.Rectangle(right - glyphWidth + offsetX - 1, bottom - glyphHeight + offsetX, glyphWidth, glyphHeight);
			global::System.Drawing.Rectangle menuRectangle = new global::System.Drawing.Rectangle(x - offsetX, y - offsetY, glyphWidth, glyphHeight);
			// Coordinates from -0.5 to 0.5, centered on zero, outline a funnel with a narrow stem.
			PointF[] points = new PointF[6]
			{
				new PointF(-0.5f, -0.5f),
				new PointF(0.5f, -0.5f),
				new PointF(0.1f, -0.1f),
				new PointF(0.1f, 0.4f),
				new PointF(-0.1f, 0.4f),
				new PointF(-0.1f, -0.1f)
			};
			PaintHelper.DrawFilterButton(graphics, bounds, filterRectangle, GetButtonState());
			PaintHelper.FillPolygon(graphics, menuRectangle, points);
		}
		else
		{
			base.PaintGlyph(graphics, bounds);
		}
	}

	protected override bool TryBeginAccess()
	{
		// Access counts only when the base grants it and the controller is ready. If the
		// controller is not ready, the access the base opened is ended so that no scope is left
		// open.
		bool result = base.TryBeginAccess();
		if (result && !GetController().IsReady())
		{
			base.EndAccess();
			result = false;
		}
		return result;
	}

	private bool IsFilterActive()
	{
		bool result;
		// A failed access reports no filter, so the base glyph is painted. The finally block ends
		// the access even if IsFiltered throws.
		if (TryBeginAccess())
		{
			try
			{
				result = GetController().IsFiltered();
			}
			finally
			{
				base.EndAccess();
			}
		}
		else
		{
			return false;
		}
		return result;
	}

	void FilterController.IView.SetItems(MenuEntry[] items)
	{
		// Replaces all menu items at once, then lays the menu out again so the sizes match the new
		// items.
		ListHelper.ReplaceAll((IList)GetMenu().Items, items);
		GetMenu().UpdateLayout();
	}

	void FilterController.IView.SetNodes(TreeEntry[] nodes)
	{
		ListHelper.ReplaceAll((IList)GetMenu().GetTree().Nodes, nodes);
	}

	void FilterController.IView.AttachEditor(MenuEntry entry, int itemCount, out int inlineLimit, out IValueFilterEditor editor)
	{
		GetMenu().AttachEditor(entry, itemCount, out inlineLimit, out editor);
	}

	void FilterController.IView.AttachEditor(MenuEntry entry, int itemCount, out int inlineLimit, out IFilterTreeEditor editor)
	{
		GetMenu().AttachEditor(entry, itemCount, out inlineLimit, out editor);
	}

	MenuEntry FilterController.IView.CreateItem(MenuEntryKind kind, MenuEntryOptions options, string text, string name)
	{
		return GetMenu().CreateItem(kind, options, text, name);
	}

	MenuEntry FilterController.IView.CreateSeparator()
	{
		return GetMenu().CreateSeparator();
	}

	TreeEntry FilterController.IView.CreateNode(object value, string text, bool isChecked)
	{
		return GetMenu().CreateNode(value, text, isChecked);
	}

	ShapeAction FilterController.IView.CreateAction(string name)
	{
		return base.GetShape().CreateAction(this, name);
	}

	ShapeAction FilterController.IView.CreateAction(string name, ActivationState state)
	{
		return base.GetShape().CreateAction(this, name, state);
	}

	internal class FilterDropDownMenu : CheckedTreeDropDown, IconPainter.IHost
	{
		private LayoutRect iconBounds;

		internal FilterDropDownMenu(SheetDropDownButton owner)
			: base(owner)
		{
		}

		internal void AttachEditor(MenuEntry entry, int itemCount, out int inlineLimit, out IValueFilterEditor editor)
		{
			// With 5 or fewer values the entry gets no editor and editor stays null. With 6 or
			// more, the entry gets a submenu that hosts a ValueFilterEditor with its own buttons
			// hidden, and applying it goes through OnEditorApplied.
			inlineLimit = 5;
			editor = null;
			if (itemCount <= inlineLimit)
			{
				return;
			}
			ToolStripMenuItem menuItem = entry as ToolStripMenuItem;
			ValueFilterEditor valueEditor = new ValueFilterEditor();
			valueEditor.Initialize(base.GetContext());
			((FilterEditorControl<ValueFilterArgs>)valueEditor).SetShowButtons(false);
			((FilterEditorControl<ValueFilterArgs>)valueEditor).AddApplyHandler(new EventHandler(OnEditorApplied));
			ToolStripControlHost host = new ToolStripControlHost(valueEditor);
			ToolStripDropDown dropDown = new ToolStripDropDown();
			dropDown.Items.Add(host);
			menuItem.DropDown = dropDown;
			editor = valueEditor;
		}

		internal void AttachEditor(MenuEntry entry, int itemCount, out int inlineLimit, out IFilterTreeEditor editor)
		{
			// Same threshold and hosting as the value-editor overload, but with a
			// FilterTreeEditor.
			inlineLimit = 5;
			editor = null;
			if (itemCount <= inlineLimit)
			{
				return;
			}
			ToolStripMenuItem menuItem = entry as ToolStripMenuItem;
			FilterTreeEditor treeEditor = new FilterTreeEditor();
			treeEditor.Initialize(base.GetContext());
			((FilterEditorControl<FilterTreeArgs>)treeEditor).SetShowButtons(false);
			((FilterEditorControl<FilterTreeArgs>)treeEditor).AddApplyHandler(new EventHandler(OnEditorApplied));
			ToolStripControlHost host = new ToolStripControlHost(treeEditor);
			ToolStripDropDown dropDown = new ToolStripDropDown();
			dropDown.Items.Add(host);
			menuItem.DropDown = dropDown;
			editor = treeEditor;
		}

		protected override void OnPopulate()
		{
			// The controller is prepared before its state is read, and that state is set before
			// base population runs.
			GetController().Prepare();
			base.SetState(GetController().GetState());
			base.OnPopulate();
		}

		protected override Task ExecuteCommandAsync(MenuCommand command, object parameter)
		{
			return GetController().ExecuteAsync(command, parameter);
		}

		protected override void OnClosed(ToolStripDropDownClosedEventArgs e)
		{
			// The base close runs first, then the controller is told that the menu has closed.
			base.OnClosed(e);
			GetController().OnMenuClosed();
		}

		protected override void PaintMenuItem(global::System.Drawing.Graphics graphics, ToolStripMenuItem item)
		{
			PaintMetrics metrics = ((PickerMenu)this).GetMetrics();
			Rectangle contentRectangle = item.ContentRectangle;
			string name = item.Name;
			switch (name)
			{
			// The header fill starts one pixel above the content rectangle and is one pixel
			// taller, then the text is drawn in bold.
			case "filterHeaderLabelMenuItem":
			{
				string text = item.Text;
				int x = contentRectangle.X;
				int y = contentRectangle.Y - 1;
				int width = contentRectangle.Width;
				int height = contentRectangle.Height + 1;
				global::System.Drawing.Rectangle rect = new global::System.Drawing.Rectangle(x, y, width, height);
				PaintHelper.FillHeader(graphics, rect);
				PaintHelper.DrawText(graphics, metrics, System.Drawing.FontStyle.Bold, contentRectangle, text, true, -1);
				break;
			}
			case "filterCellColorMenuItem":
			case "filterFontColorMenuItem":
			{
				// The item's Tag must be a ColorFilterItem. The swatch is drawn inside a scoped
				// renderer, and its border is drawn after that renderer is disposed.
				LayoutRect swatchBounds = GetSwatchBounds(contentRectangle);
				using (ScopedRenderer renderer = metrics.CreateScopedRenderer(graphics, base.GetContext()))
				{
					ColorFilterEditor colorEditor = new ColorFilterEditor();
					ColorFilterItem colorItem = (ColorFilterItem)item.Tag;
					colorEditor.SetColor(colorItem.GetColor(), ref swatchBounds);
					((Drawable)colorEditor).Draw((Renderer)renderer);
				}
				graphics.DrawRectangle(SystemPens.ControlDark, RectConverter.ToRectangle(swatchBounds));
				break;
			}
			case "filterCellIconMenuItem":
			{
				using (ScopedRenderer renderer = metrics.CreateScopedRenderer(graphics, base.GetContext()))
				{
					LayoutRect bounds = GetSwatchBounds(contentRectangle);
					IconPainter painter = new IconPainter(this);
					IconFilterItem iconItem = (IconFilterItem)item.Tag;
					// The icon's top sits 24 scaled units below the swatch top. The bounds are
					// stored before Prepare because the painter reads them back through
					// IHost.GetBounds.
					int top = bounds.GetTop() + ((Renderer)renderer).GetScaling().Scale(24);
					SetIconBounds(bounds);
					((Drawable)painter).Prepare();
					painter.SetIcon((Renderer)renderer, iconItem.GetIcon(), top);
					((Drawable)painter).Draw((Renderer)renderer);
					// Breaking inside the using block still disposes the scoped renderer.
					break;
				}
			}
			default:
				base.PaintMenuItem(graphics, item);
				break;
			}
		}

		private LayoutRect GetSwatchBounds(Rectangle bounds)
		{
			int x = bounds.X;
			int y = bounds.Y;
			int width = bounds.Width;
			int height = bounds.Height;
			// The swatch is 50% of the width and 75% of the height, centered; a 40x20 rectangle at
			// (0,0) gives 20x15 at (10, 2), with integer division dropping the half pixel.
			int swatchWidth = (int)((double)width * 50.0 / 100.0);
			int swatchHeight = (int)((double)height * 75.0 / 100.0);
			int left = x + (width - swatchWidth) / 2;
			int top = y + (height - swatchHeight) / 2;
			return new LayoutRect(left, top, swatchWidth, swatchHeight);
		}

		private LayoutRect GetIconBounds()
		{
			return iconBounds;
		}

		private void SetIconBounds(LayoutRect value)
		{
			iconBounds = value;
		}

		/// <summary>
		/// These answers give the icon painter a normal size, centered alignment and the bounds
		/// last stored by SetIconBounds.
		/// </summary>
		IconPainter.SizeMode IconPainter.IHost.GetSizeMode()
		{
			return IconPainter.SizeMode.Normal;
		}

		LayoutRect IconPainter.IHost.GetBounds()
		{
			return GetIconBounds();
		}

		HAlign IconPainter.IHost.GetHorizontalAlignment()
		{
			return HAlign.Center;
		}

		VAlign IconPainter.IHost.GetVerticalAlignment()
		{
			return VAlign.Center;
		}

		private FilterDropDownButton GetOwnerButton()
		{
			// The owner must be a FilterDropDownButton, or this cast throws.
			return (FilterDropDownButton)base.GetOwner();
		}

		private FilterController GetController()
		{
			return GetOwnerButton().GetController();
		}

		private void OnEditorApplied(object sender, EventArgs e)
		{
			// Does nothing while the menu is already closing. Otherwise it closes the menu first
			// and then commits the selection, passing the applying editor as sender.
			if (!((PickerMenu)this).IsClosing())
			{
				((PickerMenu)this).CloseMenu();
				base.CommitSelection(sender);
			}
		}
	}
}
