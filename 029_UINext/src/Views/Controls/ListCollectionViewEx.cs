using System;
using System.Collections;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Data;

namespace UINext.Views.Controls
{
    /// <summary>
    /// ListCollectionView that receives CollectionChanged events
    /// from the source list through a weak event listener.
    /// </summary>
    public class ListCollectionViewEx : ListCollectionView, IWeakEventListener
    {
        public ListCollectionViewEx(IList list) : base(list)
        {
            var changed = list as INotifyCollectionChanged;

            // Lists without change notification get no subscription of either kind.
            if (changed != null)
            {
                // 1. Detach the direct handler from the source list.
                changed.CollectionChanged -= OnCollectionChanged;

                // 2. Subscribe through the weak event manager so that the source
                // list does not keep this view alive; events arrive in ReceiveWeakEvent.
                CollectionChangedEventManager.AddListener(changed, this);
            }
        }

        /// <summary>
        /// This is called by CollectionChangedEventManager and hands collection changes to the base
        /// view's handler. Any other event args are reported as not handled by returning false.
        /// </summary>
        public bool ReceiveWeakEvent(Type managerType, object sender, EventArgs e)
        {
            if (!(e is NotifyCollectionChangedEventArgs ce))
                return false;

            OnCollectionChanged(sender, ce);
            return true;
        }           
    }
}
