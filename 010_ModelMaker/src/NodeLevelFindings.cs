using System.Collections.Generic;
using System.Linq;
using FenbeRo;

namespace ModelMaker
{
    /// <summary>
    /// Appends node-level problems (equation-parse failures and invalid units) for a
    /// <see cref="IProject"/>. Pure: no UI; caller supplies the target list.
    /// </summary>
    public static class NodeLevelFindings
    {
        /// <summary>
        /// Walks every equation node and adds a <see cref="Severity.RegularError"/> entry when its
        /// compiled equation no longer parses, and a <see cref="Severity.Warning"/> entry when
        /// its units are invalid and no units entry exists yet for that node.
        /// </summary>
        /// <param name="project">The model to inspect. A <c>null</c> project adds nothing.</param>
        /// <param name="problems">The list to append to. A <c>null</c> list adds nothing.</param>
        public static void Append(IProject project, List<IProblem> problems)
        {
            if (project == null || problems == null)
            {
                return;
            }
            foreach (var node in project.EquationNodes())
            {
                // Nodes with multiple input values are left out of the parse check, even when
                // their equation is marked invalid.
                if (!node.EquationValid && !node.HasMultipleInputValues())
                {
                    problems.Add(new Problem(
                        Severity.RegularError,
                        node,
                        "Equation does not parse: " + node.EquationOBXInternal,
                        "syntax"));
                }
                // A units warning is added only when the list holds no "units" entry for this same
                // node object. Entries the caller added beforehand count too, so each node gets at
                // most one units warning.
                if (!node.UnitsValid && !problems.Any(p => ReferenceEquals(p.Where, node) && p.Check == "units"))
                {
                    problems.Add(new Problem(Severity.Warning, node, UnitsMessage(node), check: "units"));
                }
            }
        }

        /// <summary>
        /// Builds the units problem message. The engine message (from
        /// <see cref="IEquationNode.UnitsErrorMessage"/>) is preferred when present; a default
        /// message is used when the engine has nothing to offer.
        /// </summary>
        /// <param name="node">The node to describe.</param>
        /// <returns>A non-empty problem message.</returns>
        public static string UnitsMessage(IEquationNode node)
        {
            // A null or empty engine message falls back to the default, so the result is never
            // empty.
            if (!string.IsNullOrEmpty(node.UnitsErrorMessage))
            {
                return node.UnitsErrorMessage;
            }
            return "Units are invalid";
        }
    }
}
