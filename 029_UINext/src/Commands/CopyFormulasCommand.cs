/*
 * Serializes a project into a tagged plain-text model and puts it on the clipboard. Execute calls
 * GenerateText, which joins the formula text with the report text. The formula text is the
 * dimension declarations followed by each top-level group, recursing through nested groups and
 * equation nodes. The report text lists each report's lines, marking totals and subtotals. The
 * result is kept in LastModel before copying. executeOld and copyFormulasOfNodesToClipboard form a
 * separate path that copies name=formula pairs for a selection of nodes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Input;
using FenbeRo;


namespace Commands
{
    public class CopyFormulasCommand : ICommand
    {
        /// <summary>
        /// The single project every GenerateText call reads; it is assigned once, by the
        /// constructor.
        /// </summary>
        private readonly IProject proj;


        public CopyFormulasCommand(IProject project)
        {
            this.proj = project;
        }

        public event EventHandler CanExecuteChanged;

        /// <summary>
        /// The command is always enabled, whatever the parameter.
        /// </summary>
        public bool CanExecute(object parameter)
        {
            return true;
        }

        public string LastModel { get; set; }

        public string GenerateText()
        {
            // Formulas come before reports; each part ends with its own line breaks, so plain
            // concatenation keeps the sections apart.
            return formulaText(this.proj) + reportText(proj);
        }

        public void Execute(object parameter)
        {
            // Stored before the clipboard call, so LastModel holds the new text even if copying
            // fails.
            this.LastModel = GenerateText();
            System.Windows.Forms.Clipboard.SetText(this.LastModel);
            MessageBox.Show("Model pasted to clipboard", "Calmeto", MessageBoxButton.OK);
        }

        private string reportText(IProject proj)
        {
            StringBuilder sb = new StringBuilder();
            foreach (var report in proj.Reports)
            {
                // reportText(IReport) already ends with a blank line, so AppendLine leaves a
                // further empty line between report blocks.
                sb.AppendLine(reportText(report));
            }
            return sb.ToString();
        }

        private string reportText(IReport report)
        {
            StringBuilder sb = new StringBuilder();
            // A report titled Income with a total line Profit produces "<s>Income</s>", "<r>",
            // "<t>Profit</t>", "</r>", then a blank line.
            sb.AppendLine("<s>" + report.Title + "</s>");
            sb.AppendLine("<r>");
            for (int i = 0; i < report.ReportLines.Count; i++)
            {
                var rli = report.ReportLines[i];
                // The format names are matched exactly and case-sensitively; any other format
                // gives an untagged line.
                if (rli.ReportFormatName == "ReportTotal")
                {
                    sb.AppendLine("<t>" + rli.UnNegatedName + "</t>");
                }
                else if (rli.ReportFormatName == "ReportSubTotal")
                {
                    sb.AppendLine("<st>" + rli.UnNegatedName + "</st>");
                }
                else
                {
                    sb.AppendLine(rli.UnNegatedName);
                }
            }
            sb.AppendLine("</r>");
            sb.AppendLine();
            return sb.ToString();
        }


        private string formulaText(IProject proj)
        {
            StringBuilder sb = new StringBuilder();
            // Dimension declarations always precede every group section in the output.
            sb.Append(dimensionDeclarationsText(proj));
            foreach (var topLevelNode in proj.TopLevelGroups)
            {
                // Childless groups are skipped here, and formulaText(IGroupNode) repeats the same
                // check.
                if (topLevelNode.HasChildren)
                {
                    sb.Append(formulaText(topLevelNode));
                }
            }
            return sb.ToString();
        }

        private string dimensionDeclarationsText(IProject proj)
        {
            // A null or empty dimension list contributes nothing, not even a line break.
            if (proj.Dimensions == null || proj.Dimensions.Count == 0)
            {
                return "";
            }
            StringBuilder sb = new StringBuilder();
            // Names are deduplicated ignoring case, so "Region" followed by "region" writes only
            // the first.
            HashSet<string> writtenNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < proj.Dimensions.Count; i++)
            {
                var dim = proj.Dimensions[i];
                // Null or unnamed entries are skipped before the set is touched, so they never
                // block a later name.
                if (dim == null || string.IsNullOrEmpty(dim.Name))
                {
                    continue;
                }
                if (!writtenNames.Add(dim.Name))
                {
                    continue;
                }
                // A dimension Region with elements North and South treated as alternatives becomes
                // "<d>Region<e>North, South</e><t>alternatives</t></d>".
                string alternativesTag = dim.AlternativesOrSegments == SubscriptTreatmentType.Alternatives
                    ? "<t>alternatives</t>"
                    : "";
                sb.AppendLine("<d>" + dim.Name + "<e>" + elementNamesJoined(dim.Elements) + "</e>"
                    + alternativesTag + "</d>");
            }
            return sb.ToString();
        }

        private string elementNamesJoined(MMElements elements)
        {
            var names = new List<string>();
            // A null element collection yields an empty "<e></e>".
            if (elements != null)
            {
                foreach (MMElement el in elements)
                {
                    names.Add(el.Name);
                }
            }
            return string.Join(", ", names);
        }

        private string formulaText(IGroupNode groupNode)
        {
            // An empty group emits nothing at all, not even its heading.
            if (!groupNode.HasChildren)
            {
                return "";
            }
            StringBuilder sb = new StringBuilder();
            sb.AppendLine();
            sb.AppendLine("<s>" + groupNode.FullyQualifiedName + tableAxisTag(groupNode) + "</s>");
            // The cast assumes the group also implements IProjectItem; its Parent supplies the
            // time nodes.
            if (groupNode.IsTimeAndFlagsGroup)
            {
                sb.Append(timeParameters(((IProjectItem)groupNode).Parent));
            }
            foreach (INode node in groupNode.Children)
            {
                // The two type checks are independent, so a node implementing both interfaces
                // would be written twice.
                if (node is IEquationNode enode)
                {
                    // Equation lines get their own line break; nested groups use Append because
                    // their text already starts and ends with a blank line.
                    sb.AppendLine(formulaText(enode));
                }
                if (node is IGroupNode gnode)
                {
                    sb.Append(formulaText(gnode));
                }
            }
            sb.AppendLine();
            return sb.ToString();
        }

        private string tableAxisTag(IGroupNode groupNode)
        {
            // The axis tag appears only when the group permits dimensions across and has at least
            // one.
            if (!groupNode.CanHaveDimensionsAcross || groupNode.DimensionsAcross == null
                || !groupNode.DimensionsAcross.Any())
            {
                return "";
            }
            var dimNames = new List<string>();
            foreach (MMDimension dim in groupNode.DimensionsAcross)
            {
                dimNames.Add(dim.Name);
            }
            return "<ax>" + string.Join(", ", dimNames) + "</ax>";
        }

        private string timeParameters(IProject parent)
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendLine("<s>Time.Parameters</s>");
            // The primary axis is read without a check, while the secondary axis is guarded by
            // ContainsKey.
            var primaryTimeNode = parent.TimeNodes[TimeAxis.Primary];
            sb.AppendLine(formulaText("DURATION", primaryTimeNode.NumberOfPeriods.ToString(), "{}"));
            sb.AppendLine(formulaText("TIME PERIOD", primaryTimeNode.TimeStep.ToString(), "{}"));
            // The start date is written as an OLE Automation day serial; the int cast drops the
            // time-of-day fraction.
            sb.AppendLine(formulaText("START DATE", ((int)primaryTimeNode.StartDate.ToOADate()).ToString(CultureInfo.InvariantCulture), "{DATE}"));
            if (parent.TimeNodes.ContainsKey(TimeAxis.Secondary))
            {
                var secondaryTimeNode = parent.TimeNodes[TimeAxis.Secondary];
                sb.AppendLine(formulaText("SECONDARY DURATION", secondaryTimeNode.NumberOfPeriods.ToString(), "{}"));
                sb.AppendLine(formulaText("SECONDARY TIME PERIOD", secondaryTimeNode.TimeStep.ToString(), "{}"));
            }
            if (parent.UseHybridTimeline)
            {
                // The hybrid flag line is written only when it is set; otherwise it is absent.
                sb.AppendLine(formulaText("USE HYBRID TIMELINE", "1", "{}"));
            }
            return sb.ToString();
        }

        private string formulaText(IEquationNode equationNode)
        {
            // Inputs and placeholders become "<i>" lines; every other node becomes an "<f>" line.
            if (equationNode.IsInput || equationNode.IsPlaceholder)
            {
                if (equationNode.HasDimensions && equationNode.HasMultipleInputValues())
                {
                    return dimensionedMultiValueText(equationNode);
                }
                // An input Rate with empty percent units and equation "0.05" becomes "<i> [Rate] =
                // 5 {%} </i>"; a constant adds "constant" right after the units' trailing space.
                return "<i> [" + equationNode.Name + "] = " + scalarPercentForm(equationNode, trimCurlyBracketsForMultiValue(equationNode)) + this.unitsOfNode(equationNode) + flagIfConstant(equationNode) + "</i>";
            }
            else
            {
                return "<f> [" + equationNode.Name + "]" + applicableDimsTag(equationNode) + " = " + trimCurlyBracketsForMultiValue(equationNode) + this.unitsOfNode(equationNode) + "</f>";
            }

        }
        /// <summary>
        /// Used for the time parameters, whose units are passed already braced and without the
        /// spaces unitsOfNode adds.
        /// </summary>
        string formulaText(string name, string formula, string units)
        {
            return "<f> [" + name + "] = " + formula + units + "</f>";
        }

        private string applicableDimsTag(IEquationNode equationNode)
        {
            // Undimensioned equations get no "<a>" tag.
            if (!equationNode.HasDimensions)
            {
                return "";
            }
            var dimNames = new List<string>();
            for (int i = 0; i < equationNode.Dimensions.Count; i++)
            {
                dimNames.Add(equationNode.Dimensions[i].Name);
            }
            return "<a>" + string.Join(", ", dimNames) + "</a>";
        }

        /// <summary>
        /// One input line per subscript combination of a multi-valued dimensioned input.
        /// </summary>
        private string dimensionedMultiValueText(IEquationNode equationNode)
        {
            MMDimensions dims = equationNode.Dimensions;
            var dimNames = new List<string>();
            for (int i = 0; i < dims.Count; i++)
            {
                dimNames.Add(dims[i].Name);
            }
            // The dimension list is the same for every combination line.
            string aTag = string.Join(", ", dimNames);

            var sb = new StringBuilder();
            bool first = true;
            foreach (MMElements combination in dims.AllCombinations())
            {
                // Combinations without values are skipped; the first flag puts line breaks only
                // between emitted lines, and the caller's AppendLine ends the last one.
                if (!equationNode.HasMultipleInputValues(combination))
                {
                    continue;
                }
                object[] values = equationNode.GetMultipleInputValues(combination);
                string valuesText = string.Join(",",
                    values.Select(formatArrayValue));
                var elementNames = new List<string>();
                foreach (MMElement el in combination)
                {
                    elementNames.Add(el.Name);
                }
                string eTag = string.Join(", ", elementNames);
                if (!first)
                {
                    sb.AppendLine();
                }
                sb.Append("<i> [" + equationNode.Name + "]<a>" + aTag + "</a><e>"
                    + eTag + "</e> = " + valuesText + this.unitsOfNode(equationNode)
                    + flagIfConstant(equationNode) + "</i>");
                first = false;
            }
            return sb.ToString();
        }

        private static string formatArrayValue(object v)
        {
            if (v == null)
            {
                return "";
            }
            // Doubles use the invariant culture, while other values use their own ToString.
            if (v is double d)
            {
                return d.ToString(CultureInfo.InvariantCulture);
            }
            return v.ToString();
        }

        private string scalarPercentForm(IEquationNode equationNode, string value)
        {
            // Only scalar percent inputs are rescaled; text that fails to parse, such as a
            // formula, is returned unchanged.
            if (!equationNode.HasUnits || !equationNode.Units.IsPercent || equationNode.HasMultipleInputValues())
            {
                return value;
            }
            if (double.TryParse(value, System.Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, out double scalar))
            {
                // Using G15 hides binary rounding: 0.07 * 100 is 7.000000000000001 as a double,
                // but it prints as "7".
                return (scalar * 100.0).ToString("G15", CultureInfo.InvariantCulture);
            }
            return value;
        }

        private string trimCurlyBracketsForMultiValue(IEquationNode equationNode)
        {
            // Only inputs lose their braces; a multi-valued placeholder keeps them.
            if (equationNode.IsInput && equationNode.HasMultipleInputValues())
            {
                // Every brace anywhere in the text is removed, so "{1,2,3}" becomes "1,2,3".
                return equationNode.EquationOBXInternal.Replace("{", "").Replace("}", "");
            }
            return equationNode.EquationOBXInternal;
        }

        private string flagIfConstant(IEquationNode equationNode)
        {
            if (equationNode.IsConstant)
            {
                return "constant";
            }
            else
            {
                return "";
            }
        }

        private string unitsOfNode(IEquationNode equationNode)
        {
            if (equationNode.HasUnits)
            {
                var units = equationNode.Units.ToString();
                // Percent units with no text of their own are shown as "%".
                if (String.IsNullOrEmpty(units) && equationNode.Units.IsPercent)
                {
                    units = "%";
                }
                // Braced units are padded with a space on each side, and no units gives " {} ".
                return " {" + units + "} ";
            }
            else
            {
                return " {} ";

            }
        }

        private void executeOld(object parameter)
        {
            Selection selection = parameter as Selection;
            List<IEquationNode> equationNodes = new List<IEquationNode>();

            // Include any selected non-input, non-placeholder equation nodes directly.
            equationNodes.AddRange(
                selection.OfType<IEquationNode>()
                    .Where(x => !x.IsInput && !x.IsPlaceholder));
            // For selected group nodes, include meaningful equation nodes within them.
            foreach (IGroupNode gn in selection.OfType<IGroupNode>())
            {
                // A node selected directly and also inside a selected group is added twice.
                equationNodes.AddRange(
                    gn.ChildrenEqnNodesIncludingSubGroups()
                        .Where(x => !x.IsInput && !x.IsPlaceholder));
            }

            copyFormulasOfNodesToClipboard(equationNodes);
        }


        private void copyFormulasOfNodesToClipboard(List<IEquationNode> eNodes)
        {
            // Each line reads VarNameInEquationFormat=EquationLocal, and the lines are joined with
            // the platform newline.
            var strings = eNodes.Select(
                x => $"{x.VarNameInEquationFormat}={x.EquationLocal}")
                .ToList();
            System.Windows.Forms.Clipboard.SetText(String.Join(Environment.NewLine, strings));

        }
    }
}
