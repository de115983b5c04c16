/// <summary>
/// Answers PrepareAsync with TaskHelper.FromResult(true) for any context and item, without
/// examining either.
/// </summary>
abstract class SynchronousOperation : OperationBase {
    internal SynchronousOperation(OperationContext A_0) : base (A_0) {}
    internal override System.Threading.Tasks.Task<bool> PrepareAsync(RequestContext A_0,Item A_1) {
        return TaskHelper.FromResult(true);
    }
}
