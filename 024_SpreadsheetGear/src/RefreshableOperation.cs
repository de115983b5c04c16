/// <summary>
/// Routes item work to a RefreshSource's handler and keeps a flag saying whether that source counts
/// as refreshed. Transform and CanHandle fetch the handler from the source on each call. Two paths
/// set the flag. RefreshAsync sets it only after the awaited source refresh and the handler's
/// Commit both return, so if either throws the flag keeps its old value. MarkRefreshed sets it
/// after a synchronous Refresh. Invalidate does nothing while IsCurrent holds; otherwise it clears
/// the flag and forwards its arguments to the source. With a row span of 5, for example, IsCurrent
/// is false, so every Invalidate call reaches the source.
/// </summary>
abstract class RefreshableOperation : OperationBase {
    private RefreshSource refreshSource;
    private bool refreshed;
    private const int MaxCurrentSpan=3;
    internal RefreshableOperation(OperationContext A_0,RefreshSource A_1) : base (A_0) {
        refreshSource=A_1;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal bool IsCurrent() {
        // Current only after MarkRefreshed or RefreshAsync and while both spans are below 3; a
        // span of 3 or more is never current.
        return refreshed&&this.GetRowSpan()<RefreshableOperation.MaxCurrentSpan&&this.GetColumnSpan()<RefreshableOperation.MaxCurrentSpan;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal RefreshSource GetRefreshSource() {
        return refreshSource;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal Clock GetClock() {
        return this.GetRefreshSource().GetClock();
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal ItemHandler GetHandler() {
        return this.GetRefreshSource().GetHandler();
    }
    internal override Item Transform(Item A_0) {
        return this.GetHandler().Transform(A_0);
    }
    internal override bool CanHandle(Item A_0) {
        return this.GetHandler().CanHandle(A_0);
    }
    internal async System.Threading.Tasks.Task RefreshAsync(RequestContext A_0) {
        await TaskHelper.WithContext(A_0,this.GetRefreshSource().RefreshAsync(A_0));
        this.GetHandler().Commit();
        // A successful refresh and commit sets the flag, as MarkRefreshed does.
        refreshed=true;
    }
    internal void MarkRefreshed() {
        this.GetRefreshSource().Refresh();
        refreshed=true;
    }
    internal void Invalidate(int A_0,int A_1,int A_2,int A_3,InvalidationKind A_4) {
        if (this.IsCurrent()) {
            return;
        }
        refreshed=false;
        this.GetRefreshSource().Invalidate(A_0,A_1,A_2,A_3,A_4);
    }
}
