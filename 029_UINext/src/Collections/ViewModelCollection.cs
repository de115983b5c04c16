/*
 * Keeps an observable list of view models in step with an observable list of models, in both
 * directions. Model changes are mirrored by creating or removing view models, and view-model
 * changes are mirrored by inserting or removing the models mapped from them. The shared skipSync
 * flag is raised while one side applies a mirrored change, so the echo event from the other side
 * is ignored instead of looping back. Model changes are received through
 * CollectionChangedEventManager, and Dispose or the finalizer detaches that handler.
 */
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;

namespace UINext.Collections
{
    /// <summary>
    /// A collection of view models along with a pointer to a collection of the underlying models
    /// </summary>
    /// <typeparam name="TViewModel">The type of view model</typeparam>
    /// <typeparam name="TModel">The type of the representative model</typeparam>
    public class ViewModelCollection<TViewModel, TModel> : ObservableCollection<TViewModel>, IDisposable where TViewModel : IDisposable
    {
        /// <summary>
        /// True while one list is being updated to match the other; both handlers return early
        /// while it is set.
        /// </summary>
        private bool skipSync;
        private ObservableCollection<TModel> Models { get; set; }

        public Func<TModel, TViewModel> CreateViewModelFunc { get; private set; }
        public Func<TViewModel, TModel> GetModelFromViewModelFunc { get; private set; }

        /// <summary>
        /// The base constructor creates one view model per model in order, so index i here matches
        /// index i of models from the start. Because it runs first, a null models list makes Select
        /// throw before the null check below.
        /// </summary>
        public ViewModelCollection(ObservableCollection<TModel> models, Func<TModel, TViewModel> createViewModelFunc, Func<TViewModel, TModel> getModelFromViewModelFunc)
            : base(models.Select(model => createViewModelFunc(model)))
        {
            Models = models ?? throw new ArgumentNullException(nameof(models));
            CreateViewModelFunc = createViewModelFunc ?? throw new ArgumentNullException(nameof(createViewModelFunc));
            GetModelFromViewModelFunc = getModelFromViewModelFunc ?? throw new ArgumentNullException(nameof(getModelFromViewModelFunc));

            // The weak-event manager subscribes without the model list holding a strong reference
            // to this collection through the handler.
            CollectionChangedEventManager.AddHandler(Models, Models_CollectionChanged);
        }

        ~ViewModelCollection()
        {
            CollectionChangedEventManager.RemoveHandler(Models, Models_CollectionChanged);
        }

        public override string ToString()
        {
            return string.Format("ViewModelCollection ({0} items)", this.Count);
        }

        private void Models_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Set when the change came from OnCollectionChanged mirroring a view-model change, so
            // it isn't mirrored back.
            if (skipSync) return;
            skipSync = true;

            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    // New view models keep the models' indexes; two models added at index 3 become
                    // Inserts at 3 and then 4.
                    for (int i = 0; i < e.NewItems.Count; ++i)
                        // Because we've skipped the synchronisation, we need to do it manually
                        // here - no other handler's going to do it for us.
                        Insert(e.NewStartingIndex + i, CreateViewModelFunc((TModel)e.NewItems[i]));
                    break;
                case NotifyCollectionChangedAction.Move:
                    // A multi-item move copies the block first, then removes it and reinserts it.
                    // Each RemoveAt at OldStartingIndex shifts the next moved item into that
                    // index.
                    if (e.OldItems.Count == 1)
                        Move(e.OldStartingIndex, e.NewStartingIndex);
                    else
                    {
                        List<TViewModel> items = Enumerable.Skip(this, e.OldStartingIndex).Take(e.OldItems.Count).ToList();
                        for (int i = 0; i < e.OldItems.Count; ++i)
                            RemoveAt(e.OldStartingIndex);
                        for (int j = 0; j < items.Count; ++j)
                            Insert(e.NewStartingIndex + j, items[j]);
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    for (int i = 0; i < e.OldItems.Count; ++i)
                    {
                        // If the index is out of range, an issue is reported to Telemetry and
                        // nothing is removed.
                        if (e.OldStartingIndex < Count)
                        {
                            // The removed view model is disposed when the using block ends, after
                            // it has left the list.
                            using (TViewModel removed = this[e.OldStartingIndex])
                            {
                                RemoveAt(e.OldStartingIndex);
                            }
                        }
                        else
                        {
                            Telemetry.SubmitIssue("Problem trying to remove a MODEL from beyond the end of a section", null);
                        }
                    }
                    break;
                case NotifyCollectionChangedAction.Replace:
                    // Replace removes the old view models, then reuses the Add branch to insert
                    // new ones at NewStartingIndex.
                    for (int i = 0; i < e.OldItems.Count; ++i)
                        RemoveAt(e.OldStartingIndex);
                    goto case NotifyCollectionChangedAction.Add;
                case NotifyCollectionChangedAction.Reset:
                    Clear();
                    // Reset is rebuilt from NewItems only when the event carries them; otherwise
                    // the list stays empty.
                    if (e.NewItems != null)
                        for (int i = 0; i < e.NewItems.Count; ++i)
                            Add(CreateViewModelFunc((TModel)e.NewItems[i]));
                    break;
                default:
                    throw new InvalidOperationException("Unknown or unsupported action type.");
            }

            // Lowered again so that later, independent changes are mirrored.
            skipSync = false;
        }

        protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
        {
            // Listeners are notified first, even for mirrored changes; only then is the change
            // copied to the models.
            base.OnCollectionChanged(e);
            if (skipSync) return;
            skipSync = true;

            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    for (int i = 0; i < e.NewItems.Count; ++i)
                        // Because we've skipped the synchronisation, we need to do it manually
                        // here - no other handler's going to do it for us.
                        Models.Insert(e.NewStartingIndex + i, GetModelFromViewModelFunc((TViewModel)e.NewItems[i]));
                    break;
                case NotifyCollectionChangedAction.Move:
                    if (e.OldItems.Count == 1)
                        Models.Move(e.OldStartingIndex, e.NewStartingIndex);
                    else
                    {
                        List<TModel> items = Enumerable.Skip(Models, e.OldStartingIndex).Take(e.OldItems.Count).ToList();
                        for (int i = 0; i < e.OldItems.Count; ++i)
                            Models.RemoveAt(e.OldStartingIndex);
                        for (int j = 0; j < items.Count; ++j)
                            Models.Insert(e.NewStartingIndex + j, items[j]);
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    for (int i = 0; i < e.OldItems.Count; ++i)
                    {
                        // Checked against Models.Count, because the two lists can differ in length
                        // if a mirrored removal went out of range.
                        if (e.OldStartingIndex < Models.Count)
                            Models.RemoveAt(e.OldStartingIndex);
                        else
                        {
                            Telemetry.SubmitIssue("Problem trying to remove a VM from beyond the end of a section", null);
                        }
                    }
                    break;
                case NotifyCollectionChangedAction.Replace:
                    for (int i = 0; i < e.OldItems.Count; ++i)
                        Models.RemoveAt(e.OldStartingIndex);
                    goto case NotifyCollectionChangedAction.Add;
                case NotifyCollectionChangedAction.Reset:
                    // Clearing this collection raises Reset, so the models are cleared too.
                    Models.Clear();
                    if (e.NewItems != null)
                        for (int i = 0; i < e.NewItems.Count; ++i)
                            Models.Add(GetModelFromViewModelFunc((TViewModel)e.NewItems[i]));
                    break;
                default:
                    throw new InvalidOperationException("Unknown or unsupported action type.");
            }

            skipSync = false;
        }

        public void Dispose()
        {
            // After this, model changes no longer reach this collection, but changes made here
            // still go to Models through OnCollectionChanged.
            CollectionChangedEventManager.RemoveHandler(Models, Models_CollectionChanged);
        }
    }
}
