/*
 * Converts an engine problem into a ProblemDto. MapSeverity turns the severity into a string, and
 * an "unused" check then overrides it. The location text is read defensively, and the item and
 * section names come from the node the problem points at.
 */
using System;
using FenbeRo;
using BrateLix.Core.Dto;

namespace ModelMaker
{
    public static class ProblemMapper
    {
        public static ProblemDto Map(IProblem problem)
        {
            if (problem == null)
            {
                return null;
            }
            var dto = new ProblemDto
            {
                Severity = MapSeverity(problem.Severity),
                Message = problem.Message,
                Suggestion = null,
                Check = problem.Check,
                LineNumber = null
            };
            if (problem.Check == "unused")
            {
                dto.Severity = "info";
            }
            // FriendlyWhere can throw, as Problem does for a Where that is neither an equation
            // node nor a group node; the problem still maps, with a null Where.
            try
            {
                dto.Where = problem.FriendlyWhere;
            }
            catch (Exception)
            {
                dto.Where = null;
            }
            if (problem.Where is IEquationNode equationNode)
            {
                dto.ItemName = equationNode.Name;
                dto.SectionPath = equationNode.Group != null ? equationNode.Group.FullyQualifiedName : null;
            }
            else if (problem.Where is IGroupNode groupNode)
            {
                dto.SectionPath = groupNode.FullyQualifiedName;
            }

            return dto;
        }

        public static string MapSeverity(Severity severity)
        {
            switch (severity)
            {
                // Both error levels give "error"; every other severity gives "warning".
                case Severity.CriticalError:
                case Severity.RegularError:
                    return "error";
                default:
                    return "warning";
            }
        }
    }
}
