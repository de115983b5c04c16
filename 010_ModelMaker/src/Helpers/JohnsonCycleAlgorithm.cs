using System.Collections.Generic;
using System.Linq;
using FenbeRo;

namespace ModelMaker
{
	/// <summary>
	/// Finds the circular references among items: every elementary cycle of the graph in which
	/// each item points at its precedents (Johnson's algorithm, over the strongly connected parts
	/// found with Tarjan's). Each cycle lists its items in the order the references run,
	/// starting from the item met first in the input.
	/// </summary>
	public class JohnsonCycleAlgorithm
	{
		private List<IEquationNode> _nodes;
		private Dictionary<IEquationNode, int> _index;
		private List<int>[] _edges;

		private HashSet<int> _blocked;
		private Dictionary<int, HashSet<int>> _blockedBy;
		private Stack<int> _stack;
		private List<List<IEquationNode>> _cycles;

		/// <summary>All elementary cycles among the nodes (references to other nodes are ignored).</summary>
		public List<List<IEquationNode>> Cycles(IEnumerable<IEquationNode> nodes)
		{
			_nodes = nodes.Where(n => n != null).Distinct().ToList();
			_index = new Dictionary<IEquationNode, int>();
			for (int i = 0; i < _nodes.Count; i++) { _index[_nodes[i]] = i; }
			_edges = new List<int>[_nodes.Count];
			for (int i = 0; i < _nodes.Count; i++)
			{
				_edges[i] = (_nodes[i].Precedents ?? new List<IEquationNode>())
					.Where(p => p != null && _index.ContainsKey(p))
					.Select(p => _index[p]).Distinct().ToList();
			}

			_cycles = new List<List<IEquationNode>>();
			int start = 0;
			while (start < _nodes.Count)
			{
				// The strongly connected part holding the lowest-numbered node from start on.
				var component = lowestComponent(start);
				if (component == null) { break; }
				int s = component.Min();
				_blocked = new HashSet<int>();
				_blockedBy = new Dictionary<int, HashSet<int>>();
				_stack = new Stack<int>();
				circuit(s, s, component);
				start = s + 1;
			}
			return _cycles;
		}

		private bool circuit(int v, int s, HashSet<int> component)
		{
			bool found = false;
			_stack.Push(v);
			_blocked.Add(v);
			foreach (int w in _edges[v].Where(component.Contains))
			{
				if (w == s)
				{
					_cycles.Add(_stack.Reverse().Select(i => _nodes[i]).ToList());
					found = true;
				}
				else if (!_blocked.Contains(w) && circuit(w, s, component))
				{
					found = true;
				}
			}
			if (found)
			{
				unblock(v);
			}
			else
			{
				foreach (int w in _edges[v].Where(component.Contains))
				{
					if (!_blockedBy.TryGetValue(w, out var set)) { _blockedBy[w] = set = new HashSet<int>(); }
					set.Add(v);
				}
			}
			_stack.Pop();
			return found;
		}

		private void unblock(int u)
		{
			_blocked.Remove(u);
			if (_blockedBy.TryGetValue(u, out var set))
			{
				_blockedBy.Remove(u);
				foreach (int w in set.ToList())
				{
					if (_blocked.Contains(w)) { unblock(w); }
				}
			}
		}

		/// <summary>
		/// Among the nodes numbered from start on, the strongly connected part (with a cycle in
		/// it) that holds the lowest number; null when there is none.
		/// </summary>
		private HashSet<int> lowestComponent(int start)
		{
			var components = new Tarjan(_edges, start).Components;
			HashSet<int> best = null;
			foreach (var c in components)
			{
				bool cyclic = c.Count > 1 || _edges[c.First()].Contains(c.First());
				if (!cyclic) { continue; }
				if (best == null || c.Min() < best.Min()) { best = c; }
			}
			return best;
		}

		private sealed class Tarjan
		{
			private readonly List<int>[] _edges;
			private readonly int _start;
			private readonly int[] _index;
			private readonly int[] _low;
			private readonly bool[] _onStack;
			private readonly Stack<int> _stack = new Stack<int>();
			private int _counter;
			public readonly List<HashSet<int>> Components = new List<HashSet<int>>();

			public Tarjan(List<int>[] edges, int start)
			{
				_edges = edges;
				_start = start;
				_index = Enumerable.Repeat(-1, edges.Length).ToArray();
				_low = new int[edges.Length];
				_onStack = new bool[edges.Length];
				for (int v = start; v < edges.Length; v++)
				{
					if (_index[v] < 0) { visit(v); }
				}
			}

			private void visit(int v)
			{
				// Iterative depth-first search, so long reference chains do not overflow the stack.
				var work = new Stack<(int node, int next)>();
				work.Push((v, 0));
				_index[v] = _low[v] = _counter++;
				_stack.Push(v);
				_onStack[v] = true;
				while (work.Count > 0)
				{
					var (node, next) = work.Pop();
					var edges = _edges[node];
					if (next < edges.Count)
					{
						work.Push((node, next + 1));
						int w = edges[next];
						if (w < _start) { continue; }
						if (_index[w] < 0)
						{
							_index[w] = _low[w] = _counter++;
							_stack.Push(w);
							_onStack[w] = true;
							work.Push((w, 0));
						}
						else if (_onStack[w])
						{
							_low[node] = System.Math.Min(_low[node], _index[w]);
						}
						continue;
					}
					if (_low[node] == _index[node])
					{
						var component = new HashSet<int>();
						int w;
						do
						{
							w = _stack.Pop();
							_onStack[w] = false;
							component.Add(w);
						} while (w != node);
						Components.Add(component);
					}
					if (work.Count > 0)
					{
						int parent = work.Peek().node;
						_low[parent] = System.Math.Min(_low[parent], _low[node]);
					}
				}
			}
		}
	}
}
