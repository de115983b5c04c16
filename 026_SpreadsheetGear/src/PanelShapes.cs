using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Runtime;

/// <summary>
/// Debug-only page that holds whatever shapes it was last given.
/// </summary>
class PanelShapes : PanelShapeBase
{
	private IShapes shapes;
	private IContainer components;
	public PanelShapes() : this(null) {}
	internal PanelShapes(PanelShapeRuntime runtime) : base(runtime)
	{
		InitializeComponent();
	}
	/// <summary>
	/// The shapes are stored before the base refresh so that the refresh sees the new collection.
	/// </summary>
	internal void SelectShapes(IShapes shapes)
	{
		this.shapes = shapes;
		base.OnPeeUpdate();
	}
	/// <summary>
	/// Left empty so the base class's pane handling does not run for this page.
	/// </summary>
	internal override void OnPaneReflection()
	{}
	internal override void OnPaneSelection(object selection)
	{}
	internal override string TitleText
	{
		get { return "Shapes (Debug Build Only)"; }
	}

	/// <summary> 
	/// Clean up any resisources being used.
	/// </summary>
	protected override void Dispose( bool disposing )
	{
		if( disposing && (components != null) )
			components.Dispose();
		base.Dispose( disposing );
	}

	#region Component Designer generated code
	/// <summary> 
	/// Required method for Designer support - do not modify 
	/// the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{
		this.SuspendLayout();
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.AutoScroll = true;
		this.Name = "PanelShapes";
		this.Size = new System.Drawing.Size(324, 307);
		this.ResumeLayout(false);
	}
	#endregion
}
