/*
 * Holds one node's tag, size, position and visibility; a new node starts visible at (0, 0), and
 * every property except Tag can change afterwards.
 */
namespace UINext.Diagram.Model {

	public sealed class DiagramNode {

		internal DiagramNode( object tag, double width, double height ) {
			Tag = tag;
			Width = width;
			Height = height;
		}

		public object Tag { get; }

		public double Width { get; set; }

		public double Height { get; set; }

		public double X { get; set; }

		public double Y { get; set; }

		public bool IsVisible { get; set; } = true;

		public override string ToString() => $"{Tag} ({X:0.#}, {Y:0.#}, {Width:0.#} x {Height:0.#})";

	}

}
