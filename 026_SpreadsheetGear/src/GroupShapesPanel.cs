/*
 * Options panel with no child controls that holds an IGroupShapes reference: SetGroupShapes stores
 * the shapes and asks the base class to refresh, while reset and apply do nothing.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear.Shapes;

internal class GroupShapesPanel : OptionsPanel
{
	private IGroupShapes groupShapes;

	private IContainer components;

	public GroupShapesPanel()
		: this(null)
	{
	}

	internal GroupShapesPanel(PanelHost host)
		: base(host)
	{
		InitializeComponent();
	}

	internal void SetGroupShapes(IGroupShapes shapes)
	{
		// The field is assigned before RefreshControls is called, so the refresh runs after the
		// new shapes are stored.
		groupShapes = shapes;
		base.RefreshControls();
	}

	internal override void ResetControls()
	{
	}

	/// <summary>
	/// The target is left unchanged, so applying this panel has no effect.
	/// </summary>
	internal override void ApplyTo(object target)
	{
	}

	internal override string Description
	{
		get
		{
			return "GroupShapes (Debug Build Only)";
		}
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && components != null)
		{
			components.Dispose();
		}
		base.Dispose(disposing);
	}

	private void InitializeComponent()
	{
		this.SuspendLayout();
		this.AutoScaleDimensions = new SizeF(6f, 13f);
		this.AutoScaleMode = AutoScaleMode.Font;
		this.Name = "PanelGroupShapes";
		this.Size = new Size(288, 277);
		this.ResumeLayout(false);
	}
}
