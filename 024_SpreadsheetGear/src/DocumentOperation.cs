/// <summary>
/// Binds an operation to a DocumentSource set at construction. Transform first translates the item
/// through the source, then passes the result to the source's operations object. CanHandle asks
/// that object about the untranslated item, and Resolve delegates to the source.
/// </summary>
abstract class DocumentOperation : OperationBase {
    private DocumentSource source;
    internal DocumentOperation(OperationContext A_0,DocumentSource A_1) : base (A_0) {
        source=A_1;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal DocumentSource GetSource() {
        return source;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal IDocumentOperations GetOperations() {
        return this.GetSource().GetOperations();
    }
    internal override Item Transform(Item A_0) {
        return this.GetOperations().Transform(this.GetSource().Translate(A_0));
    }
    internal override bool CanHandle(Item A_0) {
        return this.GetOperations().CanHandle(A_0);
    }
    internal ResolvedItem Resolve(RequestContext A_0) {
        return this.GetSource().Resolve(A_0);
    }
}
