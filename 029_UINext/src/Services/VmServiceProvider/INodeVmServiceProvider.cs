using FenbeRo;

namespace UINext.Services.VmServiceProvider
{
    /// <summary>
    /// Methods exposed to other viewmodels without having to know about the subclass
    /// viewmodels of NodeViewModel.
    /// </summary>
    public interface INodeVmServiceProvider
    {
        /// <summary>
        /// Returns the topmost ancestor, which for a top level node is the node itself.
        /// </summary>
        INode GetRootNode();

        INode GetNode();

        string GetName();
    }
}
