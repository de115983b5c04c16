using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using Newtonsoft.Json;

namespace ModelMaker
{
	/// <summary>
	/// The meaning of an item (its standard description): a name in a tree of meanings, so that
	/// "Cost of goods sold" is one of the "Expenses". The ribbon's Set meaning chooses one from
	/// Root, where the user may add a meaning of their own.
	/// </summary>
	public class NodeMeaning : INodeMeaning
	{
		/// <summary>The meanings offered to the user.</summary>
		public static NodeMeaning Root { get; } = standardMeanings();

		private static NodeMeaning standardMeanings()
		{
			var root = new NodeMeaning("Meanings", null, true);
			root.AddSubMeaning("Revenue");
			root.AddSubMeaning("Expenses", true).AddSubMeaning("Cost of goods sold");
			root.AddSubMeaning("Assets");
			root.AddSubMeaning("Liabilities");
			root.AddSubMeaning("Equity");
			return root;
		}

		public NodeMeaning() { }

		private NodeMeaning(string name, INodeMeaning parent, bool isAbstract)
		{
			Name = name;
			Parent = parent;
			IsAbstract = isAbstract;
		}

		[JsonProperty] public string Name { get; private set; }
		[JsonProperty] public INodeMeaning Parent { get; private set; }
		[JsonProperty] public bool IsAbstract { get; private set; }
		[JsonProperty] public List<INodeMeaning> SubMeanings { get; private set; } = new List<INodeMeaning>();

		[JsonIgnore]
		public string FullName => Parent == null || Parent.Parent == null ? Name : Parent.FullName + " / " + Name;

		/// <summary>True when this meaning is the one given or one of its kind (a sub-meaning of it).</summary>
		public bool Matches(INodeMeaning possibleMatch)
		{
			for (INodeMeaning m = this; m != null; m = m.Parent)
			{
				if (possibleMatch != null && m.FullName == possibleMatch.FullName) { return true; }
			}
			return false;
		}

		public INodeMeaning AddSubMeaning(string name, bool isAbstract)
		{
			var existing = SubMeanings.FirstOrDefault(x => x.Name == name);
			if (existing != null) { return existing; }
			var sub = new NodeMeaning(name, this, isAbstract);
			SubMeanings.Add(sub);
			return sub;
		}

		public INodeMeaning AddSubMeaning(string name) => AddSubMeaning(name, false);

		public override string ToString() => FullName;
	}
}
