namespace UINext.Diagram.Model {

	/// <summary>
	/// How the connectors are drawn. Layout, the zero value, keeps the lines that the layered
	/// layout itself places, rerouted between the bands of nodes when flow-side ports are on.
	/// </summary>
	public enum EdgeRouting {
		Layout,
		Spline,
		Rectilinear,
		Straight,
		Bundled
	}

}
