using FenbeRo;
using ModelMaker;
using ModelMaker.UDFs;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using ICommand = System.Windows.Input.ICommand;

namespace Commands
{
    /// <summary>
    /// Replaces the formula of the first selected item by a user-defined function (VBA) that
    /// works out the selected items the way the model does, as the circular-reference dialog does
    /// for a loop: the first item calls the function, which holds the formulas of the others.
    /// The change is one undo step.
    /// </summary>
    public class AddUDFCommand : ICommand
    {
        /// <summary>
        /// The iteration limit and tolerance the model's other UDFs are made with.
        /// </summary>
        private const int MaximumIterations = 1000;
        private const double Tolerance = 0.00001;

        public event EventHandler CanExecuteChanged;

        public bool CanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// The parameter is the selected equation nodes, first the one to rewrite.
        /// </summary>
        public void Execute(object parameter)
        {
            var nodes = (parameter as IEnumerable<IEquationNode>)?.Where(n => n != null).ToList();
            if (nodes == null || nodes.Count == 0)
            {
                return;
            }

            var generator = new VBAUDFGenerator(MaximumIterations, Tolerance);
            var code = generator.CodeEquivalent(nodes);
            if (generator.LoopHasNoDependents)
            {
                return;
            }
            if (string.IsNullOrEmpty(code))
            {
                MessageBox.Show("There was an unexpected problem creating the UDF.");
                return;
            }

            var target = nodes[0];
            UndoManager.Instance.PushComposite("AddUDF");
            try
            {
                target.UDFCode = code;
                target.EquationOBXInternal = generator.OBXFormulaUsingUDF();
                if (generator.TargetWasConstant)
                {
                    target.IsConstant = true;
                }
            }
            finally
            {
                UndoManager.Instance.PopComposite();
            }
        }
    }
}
