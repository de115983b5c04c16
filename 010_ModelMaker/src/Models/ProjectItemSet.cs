/*
 * Keeps a project's items in an observable list, each owned by the project given at construction.
 * Inserting an item makes that project its parent and reports telemetry when it was parented by
 * another project. The optional added and removed callbacks run after an insert, before each
 * removal and for every item before a clear.
 */
using System;
using System.Collections.ObjectModel;
using Newtonsoft.Json;
using FenbeRo;

namespace ModelMaker.Models
{
    public class ProjectItemSet<T> : ObservableCollection<T>
        where T : IProjectItem
    {

        [JsonIgnore]
        internal Action<T> ItemAddedAction;

        [JsonIgnore]
        internal Action<T> ItemRemovedAction;

        public IProject Project { get; private set; }

        internal ProjectItemSet(IProject project)
        {
            if(project == null) { throw new ArgumentNullException(nameof(project)); }

            Project = project;
        }

        /// <summary>
        /// The removed callback runs for each item while all are still in the list, before the base
        /// clear empties it.
        /// </summary>
        protected override void ClearItems()
        {
            if (ItemRemovedAction != null)
            {
                foreach (var item in this)
                {
                    ItemRemovedAction(item);
                }
            }

            base.ClearItems();
        }

        protected override void InsertItem(int index, T item)
        {
            if (UIGlobals.PauseUpdates && item == null)
            {
                return;
            }

            if (item.Parent == null)
            {
                item.Parent = Project;
            }
            else if (item.Parent != Project)
            {
                Telemetry.SubmitIssue("Found item already parented by another project. Correcting", item);
                item.Parent = Project;
            }

            // The item is inserted before the added callback runs, so the callback already finds
            // it in the list.
            base.InsertItem(index, item);
            if (ItemAddedAction!= null)
            {
                ItemAddedAction(item);
            }
        }

        protected override void RemoveItem(int index)
        {
            // Removal and the removed callback happen only for a non-null entry; the callback runs
            // before the base removal.
            var item = Items[index];
            if (item != null)
            {
                if (ItemRemovedAction != null)
                {
                    ItemRemovedAction(item);
                }

                base.RemoveItem(index);
            }
        }
    }
}
