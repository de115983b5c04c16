using System;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Windows.Threading;

namespace Amy
{
    internal static class DispatcherExtensions
    {
        /// <summary>
        /// Runs the action on the dispatcher's thread and waits for it, as Dispatcher.Invoke(Action) does: at once on
        /// that thread, else at Send priority, with the action's exception thrown to the caller. Mono's WindowsBase has
        /// no Invoke(Action), its other Invoke overloads never return and DispatcherOperation.Wait is not implemented
        /// there; BeginInvoke works on both.
        /// </summary>
        internal static void InvokeAndWait(this Dispatcher dispatcher, Action action)
        {
            if (dispatcher.CheckAccess()) { action(); return; }
            Exception error = null;
            using (var done = new ManualResetEventSlim())
            {
                dispatcher.BeginInvoke(DispatcherPriority.Send, new Action(() => { try { action(); } catch (Exception e) { error = e; } finally { done.Set(); } }));
                done.Wait();
            }
            if (error != null) { ExceptionDispatchInfo.Capture(error).Throw(); }
        }
    }
}
