namespace ModelMaker
{
    using System;
    using System.Collections.Concurrent;
    using System.Windows.Threading;

    /// <summary>
    /// Provides a throttle mechanism for WPF dispatcher operations such as
    /// BeginInvoke, running queued work items one at a time.
    /// </summary>
    internal class DispatcherThrottle
    {
        private const string DebugCategory = "DispatcherThrottle";
        private readonly object pumpLocker = new object();
        internal Dispatcher Dispatcher { get; }

        /// <summary>
        /// Gets or sets the pending work items.
        /// </summary>
        ///
        /// <value>
        /// The pending work items.
        /// </value>
        private ConcurrentQueue<WorkItem> PendingWorkItems { get; set; }

        /// <summary>
        /// Gets or sets the current operation.
        /// </summary>
        ///
        /// <value>
        /// The current operation.
        /// </value>
        private DispatcherOperation CurrentOperation { get; set; }

        /// <summary>
        /// Work item.
        /// </summary>
        private class WorkItem
        {
            /// <summary>
            /// Gets or sets the delegate.
            /// </summary>
            ///
            /// <value>
            /// The delegate.
            /// </value>
            internal Delegate Delegate { get; set; }

            /// <summary>
            /// Gets or sets the arguments.
            /// </summary>
            ///
            /// <value>
            /// The arguments.
            /// </value>
            internal object[] Args { get; set; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DispatcherThrottle"/>
        /// class.
        /// </summary>
        ///
        /// <param name="dispatcher">The dispatcher.</param>
        internal DispatcherThrottle(Dispatcher dispatcher)
        {
            // Construction fails at once on a null dispatcher instead of failing later inside
            // Pump.
            Dispatcher = dispatcher ?? throw new NullReferenceException("dispatcher");
            PendingWorkItems = new ConcurrentQueue<WorkItem>();
        }

        /// <summary>
        /// Executes the given delegate asynchronously on the pending work
        /// items.
        /// </summary>
        ///
        /// <param name="method">The method.</param>
        /// <param name="args">   A variable-length parameters list containing
        ///                       arguments.</param>
        public void BeginInvoke(Delegate method, params object[] args)
        {
            var item = new WorkItem
            {
                Delegate = method,
                Args = args,
            };
            PendingWorkItems.Enqueue(item);
            // Pump starts this item only if nothing is currently running. Otherwise it stays
            // queued until the running operation completes or aborts.
            Pump();
        }

        /// <summary>
        /// Executes the current operation completed action.
        /// </summary>
        ///
        /// <param name="sender">Source of the event.</param>
        /// <param name="args">  Event information.</param>
        private void OnCurrentOperationCompleted(object sender, EventArgs args)
        {
            lock (pumpLocker)
            {
                if (sender == CurrentOperation)
                {
                    ReleaseCurrentOperation();
                }
            }
            // The running operation is cleared first, so Pump's busy test passes and the next
            // queued item can start.
            Pump();
        }

        /// <summary>
        /// Executes the current operation aborted action.
        /// </summary>
        ///
        /// <param name="sender">Source of the event.</param>
        /// <param name="args">  Event information.</param>
        private void OnCurrentOperationAborted(object sender, EventArgs args)
        {
            lock (pumpLocker)
            {
                if (sender == CurrentOperation)
                {
                    ReleaseCurrentOperation();
                }
            }
            // An aborted operation releases the queue in the same way as a completed one,
            // otherwise the queue would stall for good.
            Pump();
        }

        /// <summary>
        /// Releases the current operation.
        /// </summary>
        private void ReleaseCurrentOperation()
        {
            if (CurrentOperation != null)
            {
                // The handlers are detached so that a finished operation cannot re-enter Pump or
                // keep this throttle referenced.
                CurrentOperation.Completed -= OnCurrentOperationCompleted;
                CurrentOperation.Aborted -= OnCurrentOperationAborted;
                CurrentOperation = null;
            }
        }

        /// <summary>
        /// Starts the next pending operation if none is currently running.
        /// </summary>
        private void Pump()
        {
            // The lock makes the busy test and the dequeue one step, so concurrent callers cannot
            // both start an item.
            lock (pumpLocker)
            {
                if (CurrentOperation != null)
                {
                    return;
                }

                WorkItem item;
                while (CurrentOperation == null && PendingWorkItems.TryDequeue(out item))
                {
                    CurrentOperation = Dispatcher.BeginInvoke(item.Delegate, item.Args);
                    // A null result leaves CurrentOperation null, so the loop goes on to the
                    // following item.
                    if (CurrentOperation != null)
                    {
                        CurrentOperation.Completed += OnCurrentOperationCompleted;
                        CurrentOperation.Aborted += OnCurrentOperationAborted;
                        if (CurrentOperation.Status == DispatcherOperationStatus.Completed ||
                            CurrentOperation.Status == DispatcherOperationStatus.Aborted)
                        {
                            ReleaseCurrentOperation();
                        }
                    }
                }
            }
        }
    }
}
