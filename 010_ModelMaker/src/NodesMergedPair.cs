/*
 * Holds two equation nodes, NodeToKeep and NodeToMerge, set once by the constructor and read-only
 * outside the class.
 */
using FenbeRo;

namespace ModelMaker
{
    internal class NodesMergedPair : INodesMergedPair
    {
        public NodesMergedPair(IEquationNode ToKeep, IEquationNode ToMerge)
        {
            NodeToKeep = ToKeep;
            NodeToMerge = ToMerge;
        }

        public IEquationNode NodeToKeep { get; private set; }
        public IEquationNode NodeToMerge { get; private set; }
    }
}
