/*
 * Adapts WPF TreeViewItem to ITreeViewItem. Interface members route through the virtual IsChecked
 * and Text so subclasses can redefine them. The base item keeps its text in Header and has no
 * check state. CheckBoxTreeViewItem places a CheckBox in the header instead and keeps both its
 * check state and its text on that CheckBox.
 */
using System.Windows;
using System.Windows.Controls;

namespace RENNOTIA.Windows.Xaml
{
	internal class TreeViewItem : System.Windows.Controls.TreeViewItem, ITreeViewItem
	{
		internal virtual bool IsChecked
		{
			get
			{
				// A plain item cannot be checked, so reads give false and writes are ignored.
				return false;
			}
			set
			{
			}
		}
		
		internal virtual string Text
		{
			get
			{
				// A header that is not a string reads back as null.
				return Header as string;
			}
			set
			{
				Header = value;
			}
		}

		bool ITreeViewItem.IsChecked
		{
			get
			{
				return IsChecked;
			}
			set
			{
				if (IsChecked != value)
					IsChecked = value;
			}
		}
		bool ITreeViewItem.IsExpanded
		{
			get
			{
				return IsExpanded;
			}
			set
			{
				if (IsExpanded != value)
					IsExpanded = value;
			}
		}
		int ITreeViewItem.ItemsCount
		{
			get
			{
				return Items.Count;
			}
		}
        ITreeViewItem ITreeViewItem.Parent
		{
			get
			{
				// An item directly under the TreeView has a parent that is not an ITreeViewItem,
				// so it reads as null.
				return Parent as ITreeViewItem;
			}
		}
		object ITreeViewItem.Tag
		{
			get
			{
				return Tag;
			}
			set
			{
				Tag = value;
			}
		}
		string ITreeViewItem.Text
		{
			get
			{
				return Text;
			}
			set
			{
				Text = value;
			}
		}
        void ITreeViewItem.Add(ITreeViewItem item)
        {
			Items.Add(item);
        }
        ITreeViewItem ITreeViewItem.GetItem(int index)
        {
			// An index outside the collection throws, and an entry that is not an ITreeViewItem
			// comes back as null.
			return Items[index] as ITreeViewItem;
		}

		internal class CheckBoxTreeViewItem : TreeViewItem
        {
			CheckBox c;

            internal CheckBoxTreeViewItem()
            {
                c = new CheckBox();
                // Pointing the CheckBox's Tag back at this item lets Checked and Unchecked
                // handlers find the tree item from the sender.
                c.Tag = this;
                Header = c;
            }
            internal CheckBox CheckBox
            {
                get
                {
                    return c;
                }
                set
                {
                    c = value;
                }
            }
            internal override bool IsChecked
            {
                get
                {
                    // Reading through Value assumes the nullable check state is set, that is, a
                    // two-state box.
                    return CheckBox.IsChecked.Value;
                }
                set
                {
                    CheckBox.IsChecked = value;
                }
            }
            internal override string Text
            {
                get
                {
                    // Text is converted through DisplayText in both directions, so the content
                    // stored on the CheckBox may differ from the text passed in.
                    return DisplayText.FromContent(CheckBox.Content as string);
                }
                set
                {
                    CheckBox.Content = DisplayText.ToContent(value);
                }
            }
        }
	}
}
