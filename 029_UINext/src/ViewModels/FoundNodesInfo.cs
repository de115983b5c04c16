/*
 * Pairs an equation group name with an equation name; both are set in the constructor and can be
 * changed afterward.
 */
namespace UINext.ViewModels
{
    public class FoundNodesInfo
    {
        public string EquationGroupName { get; set; }
        public string EquationName { get; set; }

        public FoundNodesInfo(string equationGroupName, string equationName)
        {
            EquationGroupName = equationGroupName;
            EquationName = equationName;
        }
    }
}
