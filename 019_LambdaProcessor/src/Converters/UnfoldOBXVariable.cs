/*
 * Finds equation nodes in a project whose OBX equation mentions LAMBDA, then uses Unfolder to
 * expand those that also call RECURSE into a chain of ordinary variables. The work is done either
 * on the given project or on a clone, over a list of nodes captured before any unfolding starts. A
 * text filter picks the candidates cheaply. Each candidate is then parsed, and only a tree that
 * has both a LAMBDA call and a RECURSE call is unfolded. A false result from any unfold makes the
 * whole call return null.
 */
using System;
using System.Linq;
using FenbeRo;
using Parser;


namespace LambdaProcessor.Converters
{
    public class UnfoldOBXVariable
    {
        /// <summary>
        /// Used by UnfoldProjectLambdas, which also edits the project in place rather than cloning
        /// it.
        /// </summary>
        const int defaultLevelsToUnfold = 100;

        public static IProject UnfoldProjectLambdas(IProject projectToUnfold)
        {
            return Unfold(projectToUnfold, defaultLevelsToUnfold, false);
        }

        public static IProject Unfold(IProject projectToUnfold, int levelsToUnfold, bool cloneProject)
        {
            IProject destinationProject;

            // Without cloning, the caller's project is changed directly.
            if (cloneProject)
                destinationProject = projectToUnfold.Clone();
            else
                destinationProject = projectToUnfold;

            var nodeMaker = projectToUnfold.NodeFactory;
            var equationVariables = destinationProject.Nodes.OfType<IEquationNode>()
                .Where(x => !string.IsNullOrEmpty(x.EquationOBXInternal) && x.EquationOBXInternal.Contains("LAMBDA")).ToList();

            foreach (var item in equationVariables)
            {
                // Items unfolded before a failure keep their changes in the destination project.
                if (!addRecursionNodes(destinationProject, item, levelsToUnfold, nodeMaker))
                    return null;
            }

            return destinationProject;
        }

        private static bool addRecursionNodes(IProject destinationProject, IEquationNode itemToUnfold, int levelsToUnfold, INodeFactory nodeMaker)
        {
            var parsedLambdaFunction = ParserCached.ParserTreeFor(itemToUnfold.EquationOBXInternal);
            if (isRecursiveLambdaFunction(parsedLambdaFunction))
            {
                var unfolder = new Unfolder(levelsToUnfold, nodeMaker, parsedLambdaFunction);

                return unfolder.UnfoldMe(itemToUnfold, parsedLambdaFunction);
            }

            return true;
        }

        private static bool isRecursiveLambdaFunction(ParseTree lambdaToUnfold)
        {
            // The RECURSE call may sit anywhere in the tree, not only inside the LAMBDA.
            return (Unfolder.findLambdaNode(lambdaToUnfold) != null && containsRecurseFunction(lambdaToUnfold));
        }

        private static bool containsRecurseFunction(ParseNode lambdaToUnfold)
        {
            if (Unfolder.ThisNodeIsRecurseFunction(lambdaToUnfold))
                return true;

            // A node with no child list is a leaf, with nothing more to search.
            if (lambdaToUnfold.Nodes == null)
                return false;

            foreach (var node in lambdaToUnfold.Nodes)
            {
                if (containsRecurseFunction(node))
                    return true;
            }

            return false;
        }
    }
}
