namespace UINext.Diagram.Model {

	/// <summary>
	/// The direction in which the diagram's layers follow each other. TopToBottom is the zero value
	/// that LayoutOptions starts at.
	/// </summary>
	public enum DiagramOrientation {
		TopToBottom,
		LeftToRight
	}

}
