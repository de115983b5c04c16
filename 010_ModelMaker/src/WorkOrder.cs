using System;
using System.Collections.Concurrent;
using System.Linq;

namespace ModelMaker
{
    /// <summary>
    /// Allow detailed tracking of undo actions.
    /// </summary>
    public class WorkOrder
    {
        #region Lifecycle
        /// <summary>
        /// Used when debugging undo actions.
        /// </summary>
        public const string DebugCategory = nameof(WorkOrder);

        /// <summary>
        /// Used when debugging undo actions.
        /// </summary>
        public static ConcurrentQueue<WorkOrder> StartedOrders { get; } = new ConcurrentQueue<WorkOrder>();

        /// <summary>
        /// WorkOrders are given an immutable id that starts at 1.
        /// </summary>
        public static int NextId { get; private set; } = 1;

        /// <summary>
        /// Creates a work order.
        /// </summary>
        public static WorkOrder CreateWorkOrder(string info = "")
        {
            // Each call takes the next id, so ids are unique and ascending within a process. Every
            // order starts in Created.
            var result = new WorkOrder()
            {
                Id = GenerateId(),
                Info = info,
                State = WorkOrderState.Created
            };
            return result;
        }
        #endregion Lifecycle

        #region Properties
        /// <summary>
        /// WorkOrders have an immutable id which starts at 1.
        /// </summary>
        public int Id { get; private set; }

        /// <summary>
        /// WorkOrders move from the Created state to the Started state,
        /// and then they are Finished.
        /// </summary>
        public WorkOrderState State { get; private set; }

        /// <summary>
        /// This is debug only information about when a work order is started and completed.
        /// </summary>
        public string Info { get; private set; }
        #endregion Properties

        #region Implementation
        /// <summary>
        /// Changes the state from Created to Started.
        /// </summary>
        public void LogStart()
        {
            // Starting is allowed once only. A second call, or a call after finishing, throws.
            if(State != WorkOrderState.Created)
            {
                throw new InvalidOperationException($"Can only call {nameof(LogStart)} in the '{WorkOrderState.Created}' state.");
            }
            State = WorkOrderState.Started;
            return;
        }

        /// <summary>
        /// Changes the state from Started to Finished.
        /// </summary>
        public void LogFinish()
        {
            // Finished is final. Finishing twice, or finishing an order that never started,
            // throws.
            if (State != WorkOrderState.Started)
            {
                throw new InvalidOperationException($"Can only call {nameof(LogFinish)} in the '{WorkOrderState.Started}' state.");
            }
            State = WorkOrderState.Finished;
            return;
        }

        /// <summary>
        /// Returns the current value and then advances it: the first call gives 1 and leaves NextId
        /// at 2.
        /// </summary>
        private static int GenerateId() { int nextId = NextId; ++NextId; return nextId; }
        #endregion Implementation
    }
}
