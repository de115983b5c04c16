/*
 * Builds a tagged plain-text rendering of the project model and, on Execute, stores it in
 * LastModel, puts it on the clipboard and shows a confirmation box. GenerateText emits the formula
 * part first: dimension declarations, then each top-level group with children, recursing through
 * subgroups down to one tagged line per equation node. The report part follows, with each report's
 * lines wrapped in section and report tags. ItemText and ReportText render one equation node or
 * one report on its own, with line ends normalized to LF and trailing newlines removed. The only
 * state is the project given at construction and the last generated text.
 */
#nullable enable

using FenbeRo;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Forms;
using Clipboard=System.Windows.Forms.Clipboard;
using MessageBox=System.Windows.MessageBox;
using ICommand=System.Windows.Input.ICommand;

namespace Commands
{
    public class CopyFormulasCommand : ICommand
    {
        /// <summary>
        /// Captured once at construction; every text method reads it at call time, so the output
        /// reflects the project's state when GenerateText runs.
        /// </summary>
        private IProject proj;

        public CopyFormulasCommand(IProject project)
        {
            proj = project;
        }

        #region ICommand Members

        public event EventHandler CanExecuteChanged;

        public bool CanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Set only by Execute; calling GenerateText directly leaves it unchanged.
        /// </summary>
        public string LastModel { get; set; }

        /// <summary>
        /// Formulas always come before reports. The two parts are joined directly, relying on the
        /// blank lines each part already ends with.
        /// </summary>
        public string GenerateText()
        {
            return formulaText(proj) + reportText(proj);
        }

        public string ItemText(IEquationNode equationNode)
        {
            // Converting CRLF to LF and then trimming LF removes any trailing line break, so the
            // result ends at the closing tag.
            var msg = formulaText(equationNode).Replace("\r\n", "\n").TrimEnd(new char[] { '\n' }); ;
            return msg;
        }

        public string ReportText(IReport report)
        {
            // reportText ends with "</r>" plus a blank line; the trim removes both, so the result
            // ends at "</r>".
            var msg = reportText(report).Replace("\r\n", "\n").TrimEnd(new char[] { '\n' }); ;
            return msg;
        }

        public void Execute(object parameter)
        {
            // The text is stored before the clipboard call, so LastModel holds it even if setting
            // the clipboard throws.
            LastModel = GenerateText();
            Clipboard.SetText(LastModel);
            MessageBox.Show("Model pasted to clipboard", "Openbox", MessageBoxButton.OK);
        }

        #region reportText

        /// <summary>
        /// Each report block already ends with a blank line, and AppendLine adds one more line
        /// break after it.
        /// </summary>
        private string reportText(IProject proj)
        {
            StringBuilder sb = new StringBuilder();
            foreach (var report in proj.Reports)
            {
                sb.AppendLine(reportText(report));
            }
            return sb.ToString();
        }

        /// <summary>
        /// Each line is classified in a fixed order: header, then sum-of-above, then the two format
        /// names, then plain label. A sum-of-above line whose format name is ReportTotal therefore
        /// takes the sum-of-above tag choice, not the format-name branch.
        /// </summary>
        private string reportText(IReport report)
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendLine("<s>" + report.Title + "</s>");
            sb.AppendLine("<r>");
            for (int i = 0; i < report.ReportLines.Count; i++)
            {
                var line = report.ReportLines[i];

                if (line is IReportHeader)
                {
                    // Levels of 0 or below give the top heading tag: level 0 gives "<h>Name</h>",
                    // level 1 gives "<sh>Name</sh>". Headers use Name, not the bracketed label.
                    var tag = line.HeadingLevel <= 0 ? "h" : "sh";
                    sb.AppendLine("<" + tag + ">" + line.Name + "</" + tag + ">");
                }
                else if (line.IsSumOfAbove)
                {
                    var outputText = lineLabel(line);
                    // A sum that includes the previous total is tagged like a total (t); any other
                    // sum is tagged like a subtotal (st).
                    var tag = line.SumOfAboveIncludesPreviousTotal ? "t" : "st";
                    sb.AppendLine("<" + tag + ">" + outputText + "</" + tag + ">");
                }
                else if (line.ReportFormatName == "ReportTotal")   //hardcoding the format name to avoid making the engine depend on the proto.
                {
                    var outputText = lineLabel(line);
                    sb.AppendLine("<t>" + outputText + "</t>");
                }
                else if (line.ReportFormatName == "ReportSubTotal")  //hardcoding the format name to avoid making the engine depend on the proto.
                {
                    var outputText = lineLabel(line);
                    sb.AppendLine("<st>" + outputText + "</st>");
                }
                else
                {
                    sb.AppendLine(lineLabel(line));
                }
            }
            sb.AppendLine("</r>");
            sb.AppendLine();
            return sb.ToString();
        }

        private static string lineLabel(IReportLine rLine)
        {
            // A switched sign is shown by brackets only. For example, UnNegatedName "Costs" with
            // SwitchSignForReport gives "(Costs)".
            return rLine.SwitchSignForReport ? "(" + rLine.UnNegatedName + ")" : rLine.UnNegatedName;
        }

        #endregion

        #region formulaText (full project)

        private string formulaText(IProject proj)
        {
            StringBuilder sb = new StringBuilder();
            //Dimensions must be declared before any <a> references them, so they
            //are emitted up front, ahead of the formulas themselves.
            sb.Append(dimensionDeclarationsText(proj));
            foreach (IGroupNode g in proj.TopLevelGroups)
            {
                // Childless top-level groups are skipped here. formulaText(group) would also
                // return an empty string for them.
                if (g.HasChildren)
                {
                    sb.Append(formulaText(g));
                }
            }
            return sb.ToString();
        }

        //Emits one <d> line per distinct dimension of the project, with its
        //ordered element names, and <t>alternatives</t> when the dimension is declared as
        //alternatives rather than segments.
        private string dimensionDeclarationsText(IProject proj)
        {
            // With no dimensions the formula text starts directly with the first group.
            if (proj.Dimensions == null || proj.Dimensions.Count == 0) return "";

            var sb = new StringBuilder();
            // Names are compared case-insensitively and the first occurrence wins, so "Region"
            // followed by "region" emits only the first.
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < proj.Dimensions.Count; i++)
            {
                var d = proj.Dimensions[i];
                if (d == null || string.IsNullOrEmpty(d.Name)) continue;
                if (!seen.Add(d.Name)) continue;
                var altTag = (d.AlternativesOrSegments == SubscriptTreatmentType.Alternatives) ? "<t>alternatives</t>" : "";
                // Example: dimension Region with elements North and South treated as alternatives
                // gives "<d>Region<e>North, South</e><t>alternatives</t></d>".
                sb.AppendLine("<d>" + d.Name + "<e>" + elementNamesJoined(d.Elements) + "</e>" + altTag + "</d>");
            }
            return sb.ToString();
        }

        private string elementNamesJoined(MMElements elements)
        {
            var names = new List<string>();
            if (elements != null)
            {
                // A null element collection yields an empty "<e></e>".
                foreach (var e in elements) names.Add(e.Name);
            }
            return string.Join(", ", names);
        }
        #endregion

        #region formulaText (group)

        /// <summary>
        /// Recursive. The output is a blank line, an optional time block, the header, the children
        /// in order, and a closing blank line.
        /// </summary>
        private string formulaText(IGroupNode groupNode)
        {
            if (!groupNode.HasChildren) return "";

            StringBuilder sb = new StringBuilder();
            sb.AppendLine();
            if (groupNode.IsTimeAndFlagsGroup)
            {
                // Time parameters come from the group's parent project and appear before this
                // group's header.
                sb.Append(timeParameters(groupNode.Parent));
                sb.AppendLine();
            }

            //The tag naming the dimensions this group carries across is omitted entirely
            //when the group carries nothing.
            var header = "<s>" + groupNode.FullyQualifiedName + tableAxisTag(groupNode) + "</s>";
            sb.AppendLine(header);

            // True once a non-empty subgroup block has been written since the last equation.
            bool hadNodes = false;
            //supergroups can't contain equations, so this should be fine
            foreach (var child in groupNode.Children)
            {
                if (child is IEquationNode)
                {
                    if (hadNodes)
                    {
                        // Without the repeated header, an equation after a subgroup would read as
                        // part of that subgroup. Example: children E1, S, E2 give header, E1, S's
                        // block, header again, E2.
                        sb.AppendLine(header);  //line describing the whole group breaks the flow
                        hadNodes = false;
                    }
                    sb.AppendLine(formulaText(child as IEquationNode));
                }
                if (child is IGroupNode subGroup)
                {
                    var stuff = formulaText(subGroup);
                    sb.Append(stuff);
                    if (stuff.Length > 0) hadNodes = true;
                }
            }
            sb.AppendLine();
            return sb.ToString();
        }

        //Emits one <ax> tag naming the dimensions this group carries across in table
        //format, or nothing when there are none.
        private string tableAxisTag(IGroupNode groupNode)
        {
            // If CanHaveDimensionsAcross is false, no tag is written even when DimensionsAcross
            // holds items.
            if (!groupNode.CanHaveDimensionsAcross || groupNode.DimensionsAcross == null || !groupNode.DimensionsAcross.Any())
            {
                return "";
            }
            var names = new List<string>();
            foreach (var d in groupNode.DimensionsAcross)
            {
                names.Add(d.Name);
            }
            // Example: dimensions Region and Product across give "<ax>Region, Product</ax>".
            return "<ax>" + string.Join(", ", names) + "</ax>";
        }
        #endregion

        #region formulaText (equation)

        private string timeParameters(IProject parent)
        {
            var sb = new StringBuilder();
            sb.AppendLine("<s>Time.Parameters</s>");
            // The primary time node is indexed directly and must exist. The secondary node is
            // written only when present.
            var primary = parent.TimeNodes[TimeAxis.Primary];
            sb.AppendLine(formulaText("DURATION", primary.NumberOfPeriods.ToString(), "{}"));
            sb.AppendLine(formulaText("TIME PERIOD", primary.TimeStep.ToString(), "{}"));
            // ToOADate counts days from 30 Dec 1899, and the int cast drops the time of day, so a
            // start at noon is written as just its day number.
            sb.AppendLine(formulaText("START DATE", ((int)primary.StartDate.ToOADate()).ToString(CultureInfo.InvariantCulture), "{DATE}"));

            if (parent.TimeNodes.ContainsKey(TimeAxis.Secondary))
            {
                var secondary = parent.TimeNodes[TimeAxis.Secondary];
                sb.AppendLine(formulaText("SECONDARY DURATION", secondary.NumberOfPeriods.ToString(), "{}"));
                sb.AppendLine(formulaText("SECONDARY TIME PERIOD", secondary.TimeStep.ToString(), "{}"));
            }

            // The hybrid-timeline flag is written only when true, always with the value 1.
            if (parent.UseHybridTimeline)
            {
                sb.AppendLine(formulaText("USE HYBRID TIMELINE", "1", "{}"));
            }
            return sb.ToString();
        }

        /// <summary>
        /// Inputs and placeholders become &lt;i&gt; lines and all other nodes become &lt;f&gt;
        /// lines. Dimensioned inputs holding several values expand to one line per element
        /// combination.
        /// </summary>
        private string formulaText(IEquationNode equationNode)
        {
            //Placeholders turn into input-formatted text.
            if (equationNode.IsInput || equationNode.IsPlaceholder)
            {
                if (equationNode.HasDimensions && equationNode.HasMultipleInputValues())
                {
                    var dimensionedText = dimensionedMultiValueText(equationNode);
                    //Fall back to the bare equation if the input values cannot produce any rows.
                    return dimensionedText.Length > 0
                        ? dimensionedText
                        : "<i> [" + equationNode.Name + "]" + applicableDimsTag(equationNode) + " = " + trimCurlyBracketsForMultiValue(equationNode) + unitsOfNode(equationNode) + flagIfConstant(equationNode) + "</i>";
                }
                // Only this scalar path applies the percent conversion, and the constant flag
                // appears only on input lines.
                return "<i> [" + equationNode.Name + "]" + applicableDimsTag(equationNode) + " = " + scalarPercentForm(equationNode, trimCurlyBracketsForMultiValue(equationNode)) + unitsOfNode(equationNode) + flagIfConstant(equationNode) + "</i>";
            }
            //A formula written across several lines must still land on one <f> line.
            return "<f> [" + equationNode.Name + "]" + applicableDimsTag(equationNode) + " = " + trimCurlyBracketsForMultiValue(equationNode) + unitsOfNode(equationNode) + "</f>";
        }

        private string formulaText(string name, string formula, string units)
        {
            // Used for time parameters. Formula and units are concatenated without a space, e.g.
            // "<f> [DURATION] = 60{}</f>".
            return "<f> [" + name + "] = " + formula + units + "</f>";
        }


        //Emits the names of the node's dimensions as an <a> tag.
        private string applicableDimsTag(IEquationNode equationNode)
        {
            // An empty string means no <a> tag at all, not an empty one.
            if (!equationNode.HasDimensions) return "";

            var names = new List<string>();
            for (int i = 0; i < equationNode.Dimensions.Count; i++)
            {
                names.Add(equationNode.Dimensions[i].Name);
            }
            return "<a>" + string.Join(", ", names) + "</a>";
        }

        /// <summary>
        /// Writes one &lt;i&gt; line per element combination that holds values, separated by line
        /// breaks with none after the last. Example: Sales over Region with North holding 1.5 and 2
        /// gives "&lt;i&gt; [Sales]&lt;a&gt;Region&lt;/a&gt;&lt;e&gt;North&lt;/e&gt; = 1.5,2 {…}
        /// &lt;/i&gt;".
        /// </summary>
        private string dimensionedMultiValueText(IEquationNode equationNode)
        {
            var dims = equationNode.Dimensions;
            var dimNames = new List<string>();
            for (int i = 0; i < dims.Count; i++)
            {
                dimNames.Add(dims[i].Name);
            }
            var dimNamesJoined = string.Join(", ", dimNames);

            var sb = new StringBuilder();
            bool first = true;
            foreach (var combo in dims.AllCombinations())
            {
                // Combinations without values are skipped. If every combination is skipped, the
                // empty result triggers the caller's fallback.
                if (!equationNode.HasMultipleInputValues(combo)) continue;

                var values = equationNode.GetMultipleInputValues(combo);
                // Values are joined with a bare comma, while dimension and element names use ", ".
                var valueText = string.Join(",", values.Select(formatArrayValue));

                var elementNames = new List<string>();
                foreach (var elem in combo)
                {
                    elementNames.Add(elem.Name);
                }
                var elementNamesJoined = string.Join(", ", elementNames);

                if (!first) sb.AppendLine();
                sb.Append("<i> [" + equationNode.Name + "]<a>" + dimNamesJoined + "</a><e>" + elementNamesJoined + "</e> = " + valueText + unitsOfNode(equationNode) + flagIfConstant(equationNode) + "</i>");
                first = false;
            }
            return sb.ToString();
        }

        //Culture-independent formatting so the text round-trips on any locale.
        private static string formatArrayValue(object v)
        {
            if (v == null) return "";
            // Doubles use the invariant culture; any other type uses its own ToString.
            if (v is double d) return d.ToString(CultureInfo.InvariantCulture);
            return v.ToString();
        }

        //A scalar percent input is written as its percent representation, e.g. 0.0071 -> 0.71.
        private string scalarPercentForm(IEquationNode equationNode, string value)
        {
            // Applies only to single-valued percent inputs. Text that does not parse as an
            // invariant-culture number is returned unchanged.
            if (equationNode.HasUnits && equationNode.Units.IsPercent && !equationNode.HasMultipleInputValues())
            {
                double d;
                if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out d))
                {
                    // G15 limits the output to 15 significant digits, so binary rounding noise
                    // from the multiplication by 100 is dropped.
                    return (d * 100d).ToString("G15", CultureInfo.InvariantCulture);
                }
            }
            return value;
        }

        //Inputs with multiple values have their curly brackets stripped.
        private string trimCurlyBracketsForMultiValue(IEquationNode equationNode)
        {
            if (equationNode.IsInput && equationNode.HasMultipleInputValues())
            {
                // Every brace in the equation text is removed, not only the outer pair.
                return onOneLine((equationNode.EquationOBXInternal)).Replace("{", "").Replace("}", "");
            }
            return onOneLine(equationNode.EquationOBXInternal);
        }

        private static string onOneLine(string equation)
        {
            // Null becomes "" and empty stays empty, so callers never receive null.
            if (string.IsNullOrEmpty(equation)) return equation ?? "";
            // CRLF is replaced first so each line break becomes one space rather than two;
            // surrounding whitespace is then trimmed.
            return equation.Replace("\r\n", " ").Replace('\r', ' ').Replace('\n', ' ').Trim();
        }

        private string flagIfConstant(IEquationNode equationNode)
        {
            // No leading space is added; the trailing space from unitsOfNode separates it from the
            // units.
            return equationNode.IsConstant ? "constant" : "";
        }

        private string unitsOfNode(IEquationNode equationNode)
        {
            if (equationNode.HasUnits)
            {
                var s = equationNode.Units.ToString();
                //percent units without a text of their own are written as %
                if (String.IsNullOrEmpty(s) && equationNode.Units.IsPercent)
                {
                    s = "%";
                }
                // Units are always padded by spaces: " {} " with no units, and " {%} " for a
                // percent unit whose text is empty.
                return " {" + s + "} ";
            }
            return " {} ";
        }

        #endregion
        #endregion

        #region copy formulas of a selection
        private void executeOld(Object parameter)
        {
            // Input and placeholder nodes are excluded, both those selected directly and those
            // found inside selected groups, including subgroups.
            Selection selection = parameter as Selection;
            List<IEquationNode> eNodesSelected = new List<IEquationNode>();

            eNodesSelected.AddRange(selection.OfType<IEquationNode>().Where(x => !x.IsInput && !x.IsPlaceholder));
            foreach (var groupSelected in selection.OfType<IGroupNode>())
            {
                eNodesSelected.AddRange(groupSelected.ChildrenEqnNodesIncludingSubGroups().Where(x => !x.IsInput && !x.IsPlaceholder));
            }
            copyFormulasOfNodesToClipboard(eNodesSelected);
        }
        private void copyFormulasOfNodesToClipboard(List<IEquationNode> eNodes)
        {
            // Writes one "name=equation" pair per line using VarNameInEquationFormat and
            // EquationLocal, not the internal equation text used by the tagged output.
            List<string> formulaPairs = eNodes.Select(x => x.VarNameInEquationFormat + "=" + x.EquationLocal).ToList();
            Clipboard.SetText(String.Join(Environment.NewLine, formulaPairs));
        }

        #endregion
    }

}
