using System.Linq;
using FenbeRo;

namespace ModelMaker
{
	/// <summary>
	/// The children of a group. An item added here is taken out of the group it was in and gets
	/// this group as its Group; an item removed loses it. Adds and removes are undoable.
	/// </summary>
	public class GroupNodeChildCollection : UndoableCollection<INode>
	{
		private readonly IGroupNode _owner;

		public GroupNodeChildCollection(IGroupNode owner)
		{
			_owner = owner;
		}

		protected override void InsertItem(int index, INode item)
		{
			if (item == null) { return; }
			var oldGroup = item.Group;
			if (oldGroup != null && !ReferenceEquals(oldGroup, _owner) && oldGroup.Children != null && oldGroup.Children.Contains(item))
			{
				oldGroup.Children.Remove(item);
			}
			if (Contains(item))
			{
				int oldIndex = IndexOf(item);
				if (oldIndex != index) { Move(oldIndex, index >= Count ? Count - 1 : index); }
				return;
			}
			base.InsertItem(index, item);
			item.Group = _owner;
		}

		protected override void RemoveItem(int index)
		{
			var item = this[index];
			base.RemoveItem(index);
			if (item != null && ReferenceEquals(item.Group, _owner))
			{
				item.Group = null;
			}
		}
	}
}
