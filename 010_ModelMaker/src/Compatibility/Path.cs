using System.Collections.Generic;
using FenbeRo;

namespace ModelMaker.Compatibility {
	/// <summary>
	/// A mixed list of Nodes and Links - representing a path from a start node to an end node
	/// </summary>
	internal class Path:List<object> {
		/// <summary>
		/// These properties are never set by the code here, so they stay null; the path's contents
		/// are held in the list itself.
		/// </summary>
		private IList<INode> _nodes = null;
		public IList<INode> Nodes { get => _nodes; private set => _nodes = value; }

		private IList<IMMLink> _links = null;
		public IList<IMMLink> Links { get => _links; private set => _links = value; }
	}
}
