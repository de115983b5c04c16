using System;
using System.Linq;
using FenbeRo;
using ModelMaker;
using System.Windows.Input;
using UINext.Compatibility;


namespace UINext.Command
{
    class CmdSplit : ICommand
    {
        public IEquationNode _splitNode; //the newly created node 
        public IDiagramValidator _validator;

        public IEquationNode SplitNode { get { return _splitNode; } }

        //Current meaning of this SplitNode method is that it will always add one node into the equation and inheret the the precedent of the node being split.
        //example: (B1 made up of A1= split) If B1(=A1^2) was being split , then A1 will be the Precedent of B1.
        public CmdSplit(IDiagramValidator validator)
        {
            _validator = validator ?? throw new ArgumentNullException("validator");
        }

        //check if you can split Node, check if you are being execute on a node
        public bool CanExecute(object parameter)
        {
            if (!(parameter is IEquationNode targetNode)) return false; // check if its not a equation node, iff so return false
            if (targetNode.IsBuiltInTimeNode) return false; //don't allow you to Split Built in time node e.g year 2022
            return true;
        }

        //check if the node has a precendent
        public void Execute(object parameter)
        {
            if (!(parameter is IEquationNode targetNode)) throw new ArgumentNullException(); //if there is nothing being passed show exception.

            UndoManager.Instance.PushComposite("SplitNode"); //wraps the move process into one undo/redo step
            try //checks if there is a precendent, iff so split it into the precedent tree
            {
                if (targetNode.HasPrecedents) 
                    splitNodeWithPrecs(targetNode);
                else //else split the node into just a rectangle places a precendent into that placeholder.
                    splitPlaceholder(targetNode); 
            }
            finally
            {
                UndoManager.Instance.PopComposite(false);
            }
        }

        //when you make a placeholder and then split it
        private void splitPlaceholder(IEquationNode nodeToSplit)
        {
            var project = nodeToSplit.Parent;
            if (project==null)
            {
                Telemetry.SubmitIssue("Found a node with no parent",nodeToSplit);
                return;
            }

            var oldModelName = nodeToSplit.Name;
            var addedPrecedent = nodeToSplit.AddPrecedents(1,false).FirstOrDefault();

            if (addedPrecedent==null)
            {
                Telemetry.SubmitIssue("Couldn't add a precedent for this item",nodeToSplit);
                return;
            }

            // hide this link so that it doesnt cover the parent node from user view
            foreach (var tLink in addedPrecedent.GetAllLinks())
                tLink.Visible = false;
            
            nodeToSplit.Name = project.UnusedName(true,oldModelName);
            addedPrecedent.Name = oldModelName;

            _splitNode = addedPrecedent;
        }
#pragma warning restore CA1511 // Use ArgumentException throw helper
        private void splitNodeWithPrecs(IEquationNode nodeToSplit)
        {
            //add the node as newly formed parent
            var newSplitNode = new NodeSplitter(_validator);

            _splitNode = newSplitNode.SplitNode(nodeToSplit);

            foreach (var tLink in _splitNode.GetAllLinks())
                tLink.Visible = false;
        }
#pragma warning restore CA1511 // Use ArgumentException throw helper
        #region ICommand Members

        public event EventHandler CanExecuteChanged;

        #endregion
    }
}
