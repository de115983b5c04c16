/*
 * Unfolds a recursive LAMBDA held by a mocked project into numbered helper variables and checks
 * each resulting formula. The mocked node factory adds each variable it creates to the project's
 * node list, so the node count after unfolding shows how many helpers were made.
 */
using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using LambdaProcessor.Converters;
using Moq;
using Xunit;

namespace LambdaProcessor.Tests
{
    public class UnfoldTests
    {
        /// <summary>
        /// SetupAllProperties makes the mock's properties keep what is assigned, so parent, name
        /// and equation read back as set.
        /// </summary>
        private static IEquationNode variable(IProject project, string name, string equation)
        {
            var node = new Mock<IEquationNode>().SetupAllProperties().Object;
            node.Parent = project;
            node.Name = name;
            node.EquationOBXInternal = equation;
            return node;
        }

        [Fact]
        public void RecursiveLambdaUnfoldsIntoNumberedVariables()
        {
            var nodes = new List<INode>();
            var project = new Mock<IProject>();
            project.Setup(p => p.Nodes).Returns(nodes);
            var factory = new Mock<INodeFactory>();
            factory.Setup(f => f.VariableNode(It.IsAny<IProject>())).Returns(() =>
            {
                var added = variable(project.Object, null, null);
                nodes.Add(added);
                return added;
            });
            // References are formatted by wrapping the name in square brackets, which matches the
            // bracketed names in the equations below.
            factory.Setup(f => f.varNameInternalFormat(It.IsAny<string>())).Returns<string>(n => "[" + n + "]");
            project.Setup(p => p.NodeFactory).Returns(factory.Object);
            var fact = variable(project.Object, "Fact", "LAMBDA([n],IF([n]<=1,1,[n]*RECURSE([n]-1)))");
            var plain = variable(project.Object, "Twice", "LAMBDA([x],[x]*2)");
            nodes.AddRange(new[] { fact, plain });

            Assert.Same(project.Object, UnfoldOBXVariable.Unfold(project.Object, 3, false));

            var byName = nodes.OfType<IEquationNode>().ToDictionary(n => n.Name, n => n.EquationOBXInternal);
            Assert.Equal("LAMBDA([n],IF([n]<=1,1,[n]*[Fact_1]))", byName["Fact"]);
            Assert.Equal("IF([n_1]<=1,1,[n_1]*[Fact_2])", byName["Fact_1"]);
            Assert.Equal("[n]-1", byName["n_1"]);
            // Past the unfold depth the recursion ends in NA().
            Assert.Equal("NA()", byName["Fact_2"]);
            Assert.Equal("NA()", byName["n_2"]);
            Assert.Equal("LAMBDA([x],[x]*2)", byName["Twice"]);
            // Two starting nodes plus the four helpers Fact_1, Fact_2, n_1 and n_2 asserted above;
            // the non-recursive Twice gets none.
            Assert.Equal(6, nodes.Count);
        }
    }
}
