using FenbeRo;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using NetOffice.ExcelApi.Enums;
using Application = NetOffice.ExcelApi.Application;
using System.Text.RegularExpressions;
using ModelMaker;
using System.Threading.Tasks;
using System.Windows.Threading;

using NetOffice.ExcelApi;

namespace Amy
{
    /// <summary>
    /// Converts assistant replies and files into prompt text or into model items. Every
    /// model-changing call has to run on the UI thread.
    /// </summary>
    public class TextConverter
    {
        /// <summary>
        /// Converts a CSV or xlsx file into a suitable .txt prompt file
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        private static string convertExcelToText(string filePath)
        {
            // A missing or unreadable file throws to the caller. Failures during conversion are
            // logged and return the placeholder text instead.
            if (string.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException(nameof(filePath));
            }
            if (!System.IO.File.Exists(filePath))
            {
                throw new ArgumentException($"The file at {filePath} does not exist.");
            }
            var extension = System.IO.Path.GetExtension(filePath).ToLowerInvariant();
            try
            {
                string contents;
                if (extension == ".csv")
                {
                    contents = readAndFormatCSV(filePath);
                }
                else if (extension.StartsWith(".xls"))
                {
                    // Each sheet is written as a CSV file in a "_CSVs" folder next to the
                    // workbook, and these files stay on disk afterwards.
                    var csvFiles = XLSToCSVConverter(filePath);
                    StringBuilder tempStringBuilder = new StringBuilder();
                    foreach (var file in csvFiles)
                    {
                        // The sheet name goes on the same line as the sheet's first CSV row,
                        // because no line break is added after it.
                        tempStringBuilder.Append("Sheet " + file.Key);
                        tempStringBuilder.AppendLine(readAndFormatCSV(file.Value));
                    }
                    contents = tempStringBuilder.ToString();
                }
                else
                {
                    throw new InvalidOperationException("Unsupported file format. Please provide a .csv or .xlsx/ .xlsm/ .xlsb file.");
                }
                return createPrompt(contents);
            }
            catch (Exception ex)
            {
                Telemetry.SubmitException(ex, null);
                return "No data available.";
            }
        }
        /// <summary>
        /// Saves a while excel workbook as a folder with a separate .csv file for each sheet. Returns a dictionary of the worksheet names and their files.
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        private static Dictionary<string, string> XLSToCSVConverter(string filePath)
        {
            var application = new Application() ;
            // Opens the workbook read-only with links not updated. If the conversion throws, the
            // workbook and Excel are not closed.
            var workBook = application.Workbooks.Open(filePath, false, true);
            var dictCSV = WorkbookToCSVFolder(workBook);
            workBook.Close(false);
            application.Quit();
            return dictCSV;
        }
        /// <summary>
        /// Splits the workbook into sheets and saves them and a CSV file in a new folder next to the location of the original workbook. If the sheets are very large
        /// this may be slow. Returns a dictionary of the worksheet names and their files.
        /// </summary>
        /// <param name="workbook"></param>
        /// <returns></returns>
        public static Dictionary<string, string> WorkbookToCSVFolder(Workbook workbook)
        {
            var dictCSV = new Dictionary<string, string>();
            string workbookPath = workbook.FullName;
            var directory = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(workbookPath), System.IO.Path.GetFileNameWithoutExtension(workbookPath) + "_CSVs");
            System.IO.Directory.CreateDirectory(directory);
            foreach (Worksheet worksheet in workbook.Sheets)
            {
                var csvFile = System.IO.Path.Combine(directory, worksheet.Name + ".csv");
                // SaveAs on a sheet saves the workbook under the new name and format, so each
                // sheet's name must be usable as a file name.
                worksheet.SaveAs(csvFile, XlFileFormat.xlCSV);
                // Dictionary.Add needs unique keys; Excel sheet names are already unique within a
                // workbook.
                dictCSV.Add(worksheet.Name, csvFile);
            }        
            return dictCSV;
        }
        /// <summary>
        /// Reads the CSV line by line.
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        private static string readAndFormatCSV(string filePath)
        {
            StringBuilder sb = new StringBuilder();

            foreach (var line in System.IO.File.ReadAllLines(filePath))
            {
                sb.AppendLine(line);
            }

            return sb.ToString();
        }
        /// <summary>
        /// Creates a prompt to be stored in a .txt file for a table from Excel. It directs Amy on how to act when ingesting the data.
        /// </summary>
        /// <param name="csvContent"></param>
        /// <returns></returns>
        private static string createPrompt(string csvContent)
        {
            StringBuilder promptBuilder = new StringBuilder();
            promptBuilder.AppendLine("Here is a CSV table of data:");
            promptBuilder.AppendLine(csvContent);
            promptBuilder.AppendLine("\nReview the data and extract any relevant assumptions for input into the model, summarizing them in the usual format. For example an assumption of sales of 500 USD dollars would be written: [Sales] = 500 {USD} (series).");
            return promptBuilder.ToString();
        }

        /// <summary>
        /// Returns all of the formulas in the list format required for the libraries in this project. Each formula is a name and RHS
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        internal static List<NameAndFormula> formulas(string input)
        {
            return ExtractAndSplitSections(input);
        }
        internal static List<NameAndFormula> formulas(AmyWrapperBase amy)
        {
            List<string> allResponses = amy.AllResponses();
            List<NameAndFormula> items = new List<NameAndFormula>();
            foreach (var response in allResponses)
            {
                items.AddRange(formulas(response.ToString()));
            }
            return items;           
        }
        /// <summary>
        /// Splits the expression at the equals sign, extracts the name and removes the unit if present. Returns the name and expression as NameAndFormula objects in a list.
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        internal static List<NameAndFormula> ExtractAndSplitSections(string input)
        {
            List<NameAndFormula> items = new List<NameAndFormula>();
            // One match per line with [name] = rhs. Because of the lazy match, the name runs to
            // the first ']' followed by an optional space and '='.
            string pattern = @"\[.*?\]\s*=\s*.*?(?=\r?\n|$)";
            MatchCollection matches = Regex.Matches(input, pattern);
            foreach (Match match in matches)
            {
                if (match.Success)
                {
                    NameAndFormula equation = getNameAndFormulaFromExpression(match.Value);
                    if (!(equation == null))
                    {
                        items.Add(equation);
                    }
                }
            }
            return items;
        }
        /// <summary>
        /// Splits a <a>/<e> tag body into a list of trimmed names
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        private static List<string> splitCommaList(string text)
        {
            List<string> names = new List<string>();
            if (string.IsNullOrEmpty(text))
            {
                return names;
            }
            foreach (var raw in text.Split(','))
            {
                var trimmed = raw.Trim();
                if (trimmed.Length > 0)
                {
                    names.Add(trimmed);
                }
            }
            return names;
        }
        /// <summary>
        /// Parses the body of a <p> tag. Returns the override window as the start/end fields; null window means the body was absent or invalid
        /// </summary>
        /// <param name="body"></param>
        /// <param name="start"></param>
        /// <param name="end"></param>
        private static void parseOverrideWindow(string body, out int? start, out int? end)
        {
            start = null;
            end = null;
            if (body == null)
            {
                return;
            }
            // Splits on ".." only. A body such as "3..5..7" gives three parts and leaves the
            // window null.
            var parts = body.Split(new[] { ".." }, StringSplitOptions.None);
            if (parts.Length == 1)
            {
                int single;
                // A single period must be a whole number of at least 1, since periods are
                // 1-indexed; "0" or "-2" leave the window null.
                if (int.TryParse(parts[0].Trim(), out single) && single >= 1)
                {
                    start = single;
                    end = single;
                }
                return;
            }
            int lo;
            int hi;
            // A range needs both ends to parse, a start of at least 1 and an end no earlier than
            // the start. "5..3" is rejected, while "4..4" is allowed and behaves like a single
            // period.
            if (parts.Length == 2 && int.TryParse(parts[0].Trim(), out lo) && int.TryParse(parts[1].Trim(), out hi) && lo >= 1 && hi >= lo)
            {
                start = lo;
                end = hi;
            }
        }
        /// <summary>
        /// Merges <p> override lines into their non-override baseline as a nested IF. Override lines on dimensioned lines are ignored.
        /// </summary>
        /// <param name="lines"></param>
        /// <param name="sectionName"></param>
        /// <returns></returns>
        private static List<NameAndFormula> composePeriodOverrides(List<NameAndFormula> lines, string sectionName)
        {
            // Returns the same list instance when there are no overrides, so callers must not
            // assume they get a copy.
            if (!System.Linq.Enumerable.Any(lines, x => x.HasOverrideWindow))
            {
                return lines;
            }
            // The stacks are keyed by name ignoring case and keep the order the lines appear in,
            // which later decides which window ends up outermost.
            var overridesByName = new Dictionary<string, List<NameAndFormula>>(StringComparer.OrdinalIgnoreCase);
            foreach (var line in lines.Where(x => x.HasOverrideWindow))
            {
                // Lines carrying <a> or <e> are left out of the override stacks, so a dimensioned
                // line never gets an IF wrapper.
                if (line.ApplicableDimensionNames != null || line.ComboElementNames != null)
                {
                    Telemetry.SubmitIssue("<p> override ignored on dimensioned line [" + line.Name + "] in '" + sectionName + "'");
                    continue;
                }
                List<NameAndFormula> stack;
                if (!overridesByName.TryGetValue(line.Name, out stack))
                {
                    stack = new List<NameAndFormula>();
                    overridesByName[line.Name] = stack;
                }
                stack.Add(line);
            }
            var result = new List<NameAndFormula>();
            var consumed = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var line in lines)
            {
                // Override lines never appear in the result on their own, so an override whose
                // name has no baseline line is lost.
                if (line.HasOverrideWindow)
                {
                    continue;
                }
                List<NameAndFormula> over;
                // Only the first baseline line with a given name (ignoring case) gets the
                // overrides; later baselines with the same name pass through unchanged.
                if (!overridesByName.TryGetValue(line.Name, out over) || consumed.Contains(line.Name))
                {
                    result.Add(line);
                    continue;
                }
                consumed.Add(line.Name);
                // A baseline with a comma at the top level is left as it is, and its overrides are
                // dropped, because the comma list would otherwise end up as extra IF arguments.
                if (hasTopLevelComma(line.Expression))
                {
                    Telemetry.SubmitIssue("[" + line.Name + "]: <p> overrides ignored - base is a comma-list input");
                    result.Add(line);
                    continue;
                }
                result.Add(new NameAndFormula(line.Name, composeNestedIf(line, over), line.Unit, line.IsConstant, line.ApplicableDimensionNames, line.ComboElementNames));
            }
            return result;
        }
        /// <summary>
        /// Builds the nested IF for a baseline and its ordered override stack - outermost wrapper is the first (non-overlapping) override
        /// </summary>
        /// <param name="baseline"></param>
        /// <param name="overrides"></param>
        /// <returns></returns>
        private static string composeNestedIf(NameAndFormula baseline, List<NameAndFormula> overrides)
        {
            var applied = new List<NameAndFormula>();
            foreach (var ov in overrides)
            {
                // At most MaxOverridesPerItem windows are accepted. Overlapping windows that are
                // rejected do not count toward the limit, and every override after the limit is
                // reached is dropped.
                if (applied.Count >= MaxOverridesPerItem)
                {
                    Telemetry.SubmitIssue("[" + baseline.Name + "]: more than " + MaxOverridesPerItem + " <p> overrides; extras ignored");
                    break;
                }
                // a window overlapping one already accepted is ignored
                if (applied.Any(prev => ov.OverrideStart.Value <= prev.OverrideEnd.Value && prev.OverrideStart.Value <= ov.OverrideEnd.Value))
                {
                    Telemetry.SubmitIssue("[" + baseline.Name + "]: overlapping <p> window " + ov.OverrideStart + ".." + ov.OverrideEnd + " ignored");
                }
                else
                {
                    applied.Add(ov);
                }
            }
            var expr = baseline.Expression;
            // Wraps from the last accepted override inward, so the first accepted one ends up
            // outermost. Example: baseline B with overrides 2 (X) then 4..6 (Y) gives IF([Period
            // number] = 2, X, IF(AND([Period number] >= 4, [Period number] <= 6), Y, B)).
            for (var i = applied.Count - 1; i >= 0; i--)
            {
                var ov = applied[i];
                // A single-period window uses a plain equality test; a range uses an inclusive
                // AND, so 4..6 covers periods 4, 5 and 6.
                var test = ov.OverrideStart.Value == ov.OverrideEnd.Value ? "[Period number] = " + ov.OverrideStart.Value : "AND([Period number] >= " + ov.OverrideStart.Value + ", [Period number] <= " + ov.OverrideEnd.Value + ")";
                expr = "IF(" + test + ", " + ov.Expression + ", " + expr + ")";
            }
            return expr;
        }
        /// <summary>
        /// True if the expression has a comma outside of string literals, () brackets and [] names - such a comma marks a list of inputs, which is unsafe to embed in a nested IF
        /// </summary>
        /// <param name="expression"></param>
        /// <returns></returns>
        private static bool hasTopLevelComma(string expression)
        {
            if (string.IsNullOrEmpty(expression))
            {
                return false;
            }
            var depth = 0;
            var inString = false;
            var inName = false;
            // Scans one character at a time, tracking whether it is inside a string literal,
            // inside a [name], or nested in brackets. Commas inside quotes, names or function
            // arguments do not count.
            foreach (var c in expression)
            {
                if (inString)
                {
                    if (c == '"')
                    {
                        inString = false;
                    }
                    continue;
                }
                if (inName)
                {
                    if (c == ']')
                    {
                        inName = false;
                    }
                    continue;
                }
                switch (c)
                {
                    // An unclosed quote or '[' hides everything after it, so the method returns
                    // false for the rest of the text.
                    case '"': inString = true; break;
                    case '[': inName = true; break;
                    case '(': depth++; break;
                    case ')': depth--; break;
                    case ',':
                        // Uses depth <= 0 rather than == 0, so a comma that follows an unbalanced
                        // ')' still counts as top level.
                        if (depth <= 0)
                        {
                            return true;
                        }
                        break;
                }
            }
            return false;
        }
        /// <summary>
        /// Extracts the name and expression from a formula line. Returns the name and expression as a NameAndFormula object
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static NameAndFormula getNameAndFormulaFromExpression(string value)
        {
            List<string> applicableDimensionNames = null;
            // The tags are taken out in the order <a>, <e>, <p>, and each is removed before the
            // '=' split. Otherwise a tag body could end up in the name or the expression.
            var dimMatch = ApplicableDimsRegex.Match(value);
            if (dimMatch.Success)
            {
                applicableDimensionNames = splitCommaList(dimMatch.Groups[1].Value);
                // Removes only the first occurrence. A second <a> tag on the same line stays in
                // the text.
                value = ApplicableDimsRegex.Replace(value, "", 1);
            }
            List<string> comboElementNames = null;
            var elementsMatch = ElementsTagRegex.Match(value);
            if (elementsMatch.Success)
            {
                comboElementNames = splitCommaList(elementsMatch.Groups[1].Value);
                value = ElementsTagRegex.Replace(value, "", 1);
            }
            int? overrideStart = null;
            int? overrideEnd = null;
            var periodMatch = PeriodOverrideRegex.Match(value);
            if (periodMatch.Success)
            {
                parseOverrideWindow(periodMatch.Groups[1].Value, out overrideStart, out overrideEnd);
                value = PeriodOverrideRegex.Replace(value, "", 1);
            }
            // Splits at the first '=' only, so an '=' later in the expression, such as a
            // comparison, stays in the right-hand side.
            var baseNameAndFormulaAndUnitArray = value.Split(new[] { '=' }, 2);
            if (baseNameAndFormulaAndUnitArray.Length == 2)
            {
                var expression = baseNameAndFormulaAndUnitArray[1].Trim();
                // A trailing '*' is removed from the name.
                var variableName = baseNameAndFormulaAndUnitArray[0].Trim().TrimEnd('*');
                var units = "";
                // Remove the prefix "/[" and suffix "/]" from the name
                if (variableName.StartsWith(@"/["))
                {
                    variableName = variableName.Substring(2);
                }
                if (variableName.EndsWith(@"/]"))
                {
                    variableName = variableName.Substring(0, variableName.Length - 2);
                }
                // Unitized variable names (removes the units):
                var matches = unitRegexMatch.Matches(value);
                if (matches.Count > 0)
                {
                    units = matches[0].Groups[1].Value;
                    expression = expression.Split(new[] { '{' }, 2)[0].Trim();
                }
                expression = removeSelfRefsInBEGAndPreviousvalue(variableName, expression);

                // The constant flag comes from how the whole line ends after the tags are removed,
                // so "{USD} constant" and "{constant}" both do not match, because the latter ends
                // in '}'. The unit regex would then record "constant" as the unit.
                bool isConstant = value.Trim().EndsWith("constant");
                // Strips the 8 characters of the word "constant" only when no braces are present;
                // with braces, the earlier split has already removed it.
                if (isConstant && matches.Count == 0 && expression.EndsWith("constant"))
                {
                    // handles the case where "constant" is not in curly brackets or there are no curly brackets
                    expression = expression.Substring(0, expression.Length - 8).TrimEnd();
                }
                // Brackets are trimmed from the ends of the name only, so "[Sales]" becomes
                // "Sales".
                return new NameAndFormula(variableName.Trim(new[] { '[', ']' }), expression, units, isConstant, applicableDimensionNames, comboElementNames, overrideStart, overrideEnd);
            }
            return null;
        }
        private static string removeSelfRefsInBEGAndPreviousvalue(string name, string expression)
        {
            // The text is parsed only when it contains BEG or PREVIOUSVALUE; any other expression
            // is returned exactly as it was given.
            if (expression.Contains("BEG")||expression.Contains("PREVIOUSVALUE"))
            {
                var parseTree = Parser.ParserCached.ParserTreeFor(expression);
                return removeSelfRefsInBEGAndPreviousvalue(name, parseTree);
            }
            else
            {
                return expression;
            }
         }
        // uselessly recursive, oh well
        private static string removeSelfRefsInBEGAndPreviousvalue(string name, Parser.ParseNode parseTree)
        {
            var result = new StringBuilder();
            if (parseTree.Token.Type == Parser.TokenType.FnWithArgs)
            {
                var functionName = parseTree.Nodes[0];
                if (functionName.Token.Text == "BEG" || functionName.Token.Text == "PREVIOUSVALUE")
                {
                    // The child at index 2 is taken as the function's argument. When the argument
                    // rebuilds to exactly the item's own name, the call is reduced to an empty
                    // call. Example: for item "[Cash]", BEG([Cash]) becomes BEG().
                    var candidate = parseTree.Nodes[2];
                    if (removeSelfRefsInBEGAndPreviousvalue(name, candidate) == name)
                    {
                        return functionName.Token.Text + "()";
                    }
                }
            }
            if (parseTree.Nodes.Any())
            {
                for (int i = 0; i < parseTree.Nodes.Count; i++)
                {
                    // Rebuilds the text by joining the tokens of the leaf nodes, so whitespace is
                    // kept only if the parser keeps it as tokens.
                    result.Append(removeSelfRefsInBEGAndPreviousvalue(name, parseTree.Nodes[i]));
                }
                return result.ToString();
            }
            else
            {
                return parseTree.Token.Text;
            }
        }
        /// <summary>
        /// Adds the parsed formulas to the openbox on the modelmaker pane
        /// </summary>
        /// <param name="project"></param>
        /// <param name="mainScreen"></param>
        /// <param name="formulasBySection"></param>
        /// <param name="IsValidOBXExpression"></param>
        internal static void AddFormulasToOpenbox(IProject project, MainScreen mainScreen, Dictionary<string, List<string>> formulasBySection, Func<string, bool> IsValidOBXExpression)
        {
            AddFormulasToOpenbox(project, mainScreen, formulasBySection, IsValidOBXExpression, false);
        }
        /// <summary>
        /// Overload to handle when formulasBySection is a simple list rather than a dictionary keyed by section.
        /// This puts all of the lines of the list in unallocated.
        /// </summary>
        /// <param name="project"></param>
        /// <param name="mainScreen"></param>
        /// <param name="formulas"></param>
        /// <param name="IsValidOBXExpression"></param>
        /// <param name="overwriteExistingFormulas"></param>
        internal static void AddFormulasToOpenbox(IProject project, MainScreen mainScreen, List<string> formulas, Func<string, bool> IsValidOBXExpression, bool overwriteExistingFormulas)
        {
            Dictionary<string, List<string>> formulasBySection = new Dictionary<string, List<string>>() { { "Unallocated", formulas } };
            AddFormulasToOpenbox(project, mainScreen, formulasBySection, IsValidOBXExpression, overwriteExistingFormulas, false);
        }

        /// <summary>
        /// Another overload for when formulasBySection is a list and we don't want existing formulas overwritten by placeholders.
        /// </summary>
        /// <param name="project"></param>
        /// <param name="mainScreen"></param>
        /// <param name="formulas"></param>
        /// <param name="IsValidOBXExpression"></param>
        internal static void AddFormulasToOpenbox(IProject project, MainScreen mainScreen, List<string> formulas, Func<string, bool> IsValidOBXExpression)
        {
            AddFormulasToOpenbox(project, mainScreen, formulas, IsValidOBXExpression, false);
        }
        /// <summary>
        /// Removes an optional <ax> table-axis tag from the section name and returns the remaining name
        /// </summary>
        /// <param name="sectionName"></param>
        /// <param name="axisDimNames"></param>
        /// <returns></returns>
        private static string stripTableAxisTag(string sectionName, out List<string> axisDimNames)
        {
            axisDimNames = null;
            var match = tableAxisTagRegex.Match(sectionName);
            if (!match.Success)
            {
                return sectionName;
            }
            // Empty names, including those left by stray commas, are dropped. If the tag is empty,
            // axisDimNames stays null but the tag is still removed from the name.
            var names = match.Groups[1].Value.Split(',').Select(x => x.Trim()).Where(x => x.Length > 0).ToList();
            if (names.Count > 0)
            {
                axisDimNames = names;
            }
            return tableAxisTagRegex.Replace(sectionName, string.Empty).Trim();
        }
        /// <summary>
        /// Puts the given group into column arrangement with the named dimensions across columns. Only applies to subsections of the Inputs sheet
        /// </summary>
        /// <param name="project"></param>
        /// <param name="destGroup"></param>
        /// <param name="sectionName"></param>
        /// <param name="axisDimNames"></param>
        private static void applyTableAxis(IProject project, IGroupNode destGroup, string sectionName, List<string> axisDimNames)
        {
            if (axisDimNames == null)
            {
                return;
            }
            // wide arrangement renders across columns
            const int tableWideAcross = -3;
            // Needs a dotted name, meaning a subsection, and a group that can take dimensions
            // across; otherwise the tag is ignored.
            if (!sectionName.Contains(".") || !destGroup.CanHaveDimensionsAcross)
            {
                Telemetry.SubmitIssue("section '" + sectionName + "': <ax> is only supported on subsections of the Inputs sheet; declaration ignored");
                return;
            }
            var collection = new MMDimensions();
            foreach (var name in axisDimNames)
            {
                MMDimension found = null;
                foreach (var dim in project.Dimensions)
                {
                    if (string.Equals(dim.Name, name, StringComparison.OrdinalIgnoreCase))
                    {
                        found = dim;
                        break;
                    }
                }
                // Gives up on the whole declaration at the first unknown dimension name, so
                // nothing is applied partially.
                if (found == null)
                {
                    Telemetry.SubmitIssue("section '" + sectionName + "': <ax> names undeclared dimension '" + name + "'; declaration ignored");
                    return;
                }
                collection.Add(found);
            }
            // The group's TimeAxis is set to the wide value -3 before the dimensions across are
            // assigned.
            destGroup.TimeAxis = (TimeAxis)tableWideAcross;
            destGroup.DimensionsAcross = collection;
        }
        /// <summary>
        /// Finds and returns a node group (if it exists) or makes and returns if it doesn't exist or exists but is badly formed.
        /// If creating, it starts from the first element of the group path.
        /// New top-level groups are inserted at tlgIndex. As there could be multiple new
        /// tlgs it is normal for tlgIndex to increase during the processing of a document.
        /// For example, if tlgIndex is initially 3 and the first tlg need to be created,
        /// it will be placed at position 3. Therefore, the next attempt to find or create a tlg must have 
        /// tlgIndex of 4.
        /// </summary>
        /// <param name="groupFullyQualifiedName"></param>
        /// <param name="project"></param>
        /// <param name="tlgIndex"></param>
        /// <returns></returns>
        private static IGroupNode getOrMakeGroupOfFullyQualifiedName(string groupFullyQualifiedName, IProject project, int tlgIndex)
        {
            IGroupNode group = project.GetGroupOfFullyQualifiedName(groupFullyQualifiedName);
            if (group == null)
            {
                var groupPath = groupFullyQualifiedName.Split('.');
                // Matching is case-sensitive here, so "inputs" and "Inputs" lead to separate
                // top-level groups.
                var currentGroup=project.TopLevelGroups.Where(g=>g.Name==groupPath[0]).FirstOrDefault();
                if (currentGroup==null)
                {
                    group = project.NodeFactory.GroupNode(project);
                    group.Name = groupPath[0];
                    // Inserting at tlgIndex can throw if the index is beyond the number of
                    // top-level nodes.
                    project.TopLevelNodes.Insert(tlgIndex,group);
                    currentGroup = group;
                }
                //make subsections from top in loop. the preceding tlg has to exist. subsections will always be added to the end of the immediately preceding tlg

                if (groupPath.Count() > 1)
                {
                    int level = 1;
                    IGroupNode parentGroup = currentGroup;
                    IGroupNode childGroup;
                    // Follows the existing chain of groups down the path and stops at the first
                    // segment that is missing.
                    do
                    {
                        childGroup = parentGroup.Children.OfType<IGroupNode>().Where(x => x.Name == groupPath[level]).FirstOrDefault();
                        if (childGroup != null)
                        {
                            parentGroup = childGroup;
                            level++;
                        }
                        //ends when the group is not null or we run run out of groups on the path
                    }
                    while (level < groupPath.Length && childGroup != null);
                    //We have the bottom of the hierarchy of name groups but not sure we have the innermost group (given the path), so we create a new group anyway.
                    group = project.NodeFactory.GroupNode(project);
                    if (level < groupPath.Length)
                    {
                        group.Name = groupPath[level];
                    }
                    
                    group.MoveToGroup(parentGroup);
                }
            }
            return group;
        }
    /// <summary>
    /// Move the node to the specified group in the projec
    /// </summary>
    /// <param name="equationNode"></param>
    /// <param name="groupFullyQualifiedName"></param>
    /// <param name="project"></param>
    /// <param name="nextTLGIndex"></param>
    internal static void moveToGroup(IEquationNode equationNode, string groupFullyQualifiedName, IProject project, int nextTLGIndex)
        {
            IGroupNode group = getOrMakeGroupOfFullyQualifiedName(groupFullyQualifiedName, project, nextTLGIndex);
            if (group != null)
            {
                equationNode.MoveToGroup(group);
            }
        }
        /// <summary>
        /// Checks if the node is in a header group and has no formula (meaning it's a vanilla openbox object that is empty)
        /// </summary>
        /// <param name="pNode"></param>
        /// <returns></returns>
        private static bool isEmptyHeader(IEquationNode pNode)
        {
            return pNode.Group.IsHeaderGroup && String.IsNullOrEmpty(pNode.EquationOBXInternal);
        }
        /// <summary>
        /// Adds the Formulas to the appropriate named section; extension that takes a dictionary of section+formulas
        /// </summary>
        /// <param name="project"></param>
        /// <param name="mainScreen"></param>
        /// <param name="formulasBySection"></param>
        /// <param name="IsValidOBXExpression"></param>
        /// <param name="overwriteExistingFormulas"></param>
        internal static void AddFormulasToOpenbox(IProject project, MainScreen mainScreen, Dictionary<string, List<string>> formulasBySection, Func<string, bool> IsValidOBXExpression, bool overwriteExistingFormulas, bool autoAddOpeningBalances = false)
        {
            var oldSuppressAlert = ModelMaker.UIGlobals.SuppressAlerts;

            // Alerts are suppressed for the whole batch and restored in finally, so a failure part
            // way through does not leave them off.
            ModelMaker.UIGlobals.SuppressAlerts = true;

            // New top-level groups start at position 3 so they come after the starter template's
            // first nodes. Each group created moves the next insertion point down one position.
            int nextTLGIndex = 3; // don't put TLGs where the starter template has the time nodes and ancciliary stuff
            try
            {
                foreach (var fullyQualifiedGroupName in formulasBySection.Keys)
                {
                    //Check for parameters
                    if (fullyQualifiedGroupName == "Time.Parameters")
                    {
                        processTimeParameters(formulasBySection[fullyQualifiedGroupName], project);
                    }
                    else
                    {
                        var pieces = stripTableAxisTag(fullyQualifiedGroupName, out var tableAxisDims);
                        var tlgCountBefore = project.TopLevelGroups.Count();
                        var destinationGroup = getOrMakeGroupOfFullyQualifiedName(pieces, project, nextTLGIndex);
                        // The insertion index is increased only when a top-level group was
                        // actually created, by comparing the counts before and after.
                        if (project.TopLevelGroups.Count() > tlgCountBefore)
                        {
                            nextTLGIndex++;
                        }
                        if (destinationGroup == null)
                        {
                            destinationGroup = project.UnallocatedGroup;
                        }
                        // The axis is applied to the section name after the tag has been stripped,
                        // so the check for a '.' looks at the real path.
                        applyTableAxis(project, destinationGroup, pieces, tableAxisDims);
                        //parse the formulas into name and expression and any c and any units string (otherwise empty string)

                        List<NameAndFormula> nameAmdFormulaAndUnitsList = new List<NameAndFormula>();
                        foreach (var nameEqualsFormula in formulasBySection[fullyQualifiedGroupName])
                        {
                            NameAndFormula nameEqualsExpression = getNameAndFormulaFromExpression(nameEqualsFormula);
                            if (nameEqualsExpression != null)
                            {
                                nameAmdFormulaAndUnitsList.Add(nameEqualsExpression);
                            }
                        }
                        // Overrides are composed per section, so an override line and its baseline
                        // must sit in the same section.
                        foreach (var nameAmdFormulaAndUnits in composePeriodOverrides(nameAmdFormulaAndUnitsList, fullyQualifiedGroupName))
                        {
                            var upperName = nameAmdFormulaAndUnits.Name.ToUpper();
                            var existing = project.EquationNodes().Where(x => x.Name.ToUpper() == upperName);
                            IEquationNode existingNode = null;
                            if (existing.Any())
                            {
                                // for now we only overwrite placeholders and inputs, and empty headers ie "x Variables"
                                // detects the difference between screen-doc produced inputs and placeholders and ones that were added to amy/ added into the model in the modelmaker app GUI, the latter will have a balance flag. In the future, nodes may be tagged as they have come from either of these ways. Only overwrites the former.
                                existingNode = existing.First();
                                //The following lines are for softly overwriting balances with text (no flag for negation or differencing, since balances will not be allowed to have these flags).
                                // if a screen returns only ordinary balances but the flag overwriteExistingFormulas=false, then the model balances are not overwritten - which is fine. But when it is true
                                // and ordinary text is returned, we need to change the balance to a soft balance
                                if  ((!overwriteExistingFormulas && !existingNode.IsInput && !existingNode.IsPlaceholder && !isEmptyHeader(existingNode)) ||
                                    (existingNode.IsBalance && existingNode.IsReportLineItem || existingNode.IsSumOfAbove))
                                {
                                    existingNode.MoveToGroup(destinationGroup);
                                    continue;
                                }
                            }
                            // An empty BEG() marks a balance line, either written that way or left
                            // by the self-reference removal above. Balance lines go down the
                            // stock-node path.
                            if (nameAmdFormulaAndUnits.Expression.Contains("BEG()"))
                            {
                                if (existingNode == null)
                                {
                                    existingNode = project.AddNewBalance();
                                    existingNode.MoveToGroup(destinationGroup);
                                    existingNode.Name = nameAmdFormulaAndUnits.Name;
                                }
                                else
                                {
                                    if (!(existingNode is IStockNode))
                                    {
                                        // Converting to a balance can produce a new node object,
                                        // so the reference is replaced with the one the command
                                        // returns.
                                        existingNode = mainScreen.CmdChangeToBalance(new List<INode>() { existingNode }).FirstOrDefault();
                                        existingNode.MoveToGroup(destinationGroup);
                                    }
                                }
                                if (!String.IsNullOrEmpty(nameAmdFormulaAndUnits.Unit))
                                {
                                    existingNode.Units = new ModelMaker.Unit(nameAmdFormulaAndUnits.Unit);
                                }
                                // The opening-balance wrapper is skipped for expressions that
                                // already begin with a period IF, such as composed period
                                // overrides, so a period-0 test is not added on top of them.
                                if (autoAddOpeningBalances && !nameAmdFormulaAndUnits.Expression.StartsWith("IF([Period number"))
                                // adds a switch in the beginning of the simulation
                                {
                                    string openingBalanceName = "[Opening " + nameAmdFormulaAndUnits.Name + "]";
                                    // In period 0 the balance takes the [Opening ...] input, and
                                    // later periods use the given expression. The opening node is
                                    // moved to Inputs only if it already exists; it is never
                                    // created here.
                                    var expression = "IF([Period number] = 0, " + openingBalanceName + " , " + nameAmdFormulaAndUnits.Expression + ")";
                                    updateNodeWithFormulaValueOrComment(existingNode, expression, IsValidOBXExpression);
                                    var openingBalanceNode = project.EquationNodes().Where(x => x.Name == openingBalanceName).FirstOrDefault();
                                    IGroupNode inputGroup = project.InputsGroup;
                                    if (openingBalanceNode != null && inputGroup != null)

                                    {
                                        openingBalanceNode.MoveToGroup(project.InputsGroup);
                                    }
                                }
                                else
                                {
                                    applyItemExpressionOrCombo(existingNode, project, nameAmdFormulaAndUnits, IsValidOBXExpression);
                                }
                            }
                            else
                            {
                                if (existingNode == null)
                                {
                                    existingNode = project.AddNewVariable();
                                    existingNode.MoveToGroup(destinationGroup);
                                    existingNode.Name = nameAmdFormulaAndUnits.Name;
                                }
                                if (existingNode is IStockNode)
                                {
                                    // A stock node that receives a formula without BEG() is turned
                                    // back into a flow.
                                    mainScreen.CmdChangeToFlow(new List<INode>() { existingNode });
                                }
                                if (!String.IsNullOrEmpty(nameAmdFormulaAndUnits.Unit))
                                {
                                    existingNode.Units = new ModelMaker.Unit(nameAmdFormulaAndUnits.Unit);
                                }
                                existingNode.MoveToGroup(destinationGroup);
                                applyItemExpressionOrCombo(existingNode, project, nameAmdFormulaAndUnits, IsValidOBXExpression);
                            }
                            // Reapplies the incoming spelling of the name, so a match found by
                            // case-insensitive lookup ends up with the response's casing.
                            existingNode.Name = nameAmdFormulaAndUnits.Name;
                            if (existingNode.IsPlaceholder || existingNode.IsInput)
                            {
                                if ((existingNode.IsConstant != nameAmdFormulaAndUnits.IsConstant))//do it this way as it could be faster (avoids a redraw)
                                { // when inputs are made from constants, IsConstant will be true and shouldn't be made false
                                    var originalPauseUpdates = ModelMaker.UIGlobals.PauseUpdates;
                                    // Updates are paused only while IsConstant changes, and the
                                    // earlier setting is restored in finally, even if the setter
                                    // throws.
                                    ModelMaker.UIGlobals.PauseUpdates = true;
                                    try
                                    {
                                        existingNode.IsConstant = nameAmdFormulaAndUnits.IsConstant;
                                    }
                                    finally
                                    {
                                        ModelMaker.UIGlobals.PauseUpdates = originalPauseUpdates;
                                    }
                                }
                            }
                        }
                    
                    }
                }
            }
            finally
            {
                ModelMaker.UIGlobals.SuppressAlerts = oldSuppressAlert;
            }
        }

        private static void processTimeParameters(List<string> parameterFormulas, IProject proj)
        {
            ITimeNode primaryTime = proj.TimeNode(TimeAxis.Primary);
            FenbeRo.IEquationNode dateEquation;
            ITimeNode secondaryTime;
            foreach (string pf in parameterFormulas)
            {
                // for each time parameter line
                NameAndFormula nameAndFormula = getNameAndFormulaFromExpression(pf);
                if (nameAndFormula == null)
                {
                    continue;
                }
                switch (nameAndFormula.Name)
                {
                    case "DURATION":
                        int duration;
                        if (int.TryParse(nameAndFormula.Expression, out duration))
                        {
                            primaryTime.NumberOfPeriods = duration;
                        }
                        break;
                    case "TIME PERIOD":
                        timeStep step;
                        {
                            // Accepts only time steps up to and including year. Enum.TryParse also
                            // accepts numeric text, so "2" is parsed as well.
                            if (Enum.TryParse<timeStep>(nameAndFormula.Expression, true, out step) && step <= timeStep.Year)
                            {
                                primaryTime.TimeStep = step;
                            }
                        }
                        break;
                    case "USE HYBRID TIMELINE":
                        int hybrid;
                        if (int.TryParse(nameAndFormula.Expression, out hybrid))
                        {
                            proj.UseHybridTimeline = hybrid!=0;
                        }
                        break;
                    case "START DATE":
                        double startDate;
                        if (double.TryParse(nameAndFormula.Expression, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture,out startDate))
                        {
                            // Excel numbers from OADate
                            // limit to positive numbers below 1/1/9999 (2958466)
                            if (startDate>0 && startDate<2958466)
                            {
                                primaryTime.StartDate = DateTime.FromOADate(startDate);
                                dateEquation = proj.FindStandardNode(StandardNameEnum.StartDate,true,true);
                                if (dateEquation != null)
                                {
                                    dateEquation.EquationOBXInternal = ((int)startDate).ToString(System.Globalization.CultureInfo.InvariantCulture);
                                }

                            }
                        }
                        break;
                    default: // check for SECONDARY
                        // Check if the Name starts with "SECONDARY "
                        if (nameAndFormula.Name.StartsWith("SECONDARY "))
                        {
                            // see if a secondary TimeNode exists
    
                            if (proj.TimeNodes.ContainsKey(TimeAxis.Secondary))
                            {
                                secondaryTime = proj.TimeNodes[TimeAxis.Secondary];
                            }
                            else // create secondary TimeNode
                            {
                                secondaryTime = proj.NodeFactory.TimeNode();
                                secondaryTime.StartDate = primaryTime.StartDate;
                                proj.TimeNodes.Add(TimeAxis.Secondary, secondaryTime);
                                proj.Nodes.Add(secondaryTime);
                            }

                            // the name without the prefix "SECONDARY "
                            var trimmedName = nameAndFormula.Name.Substring(10);
                            if (trimmedName == "DURATION" && int.TryParse(nameAndFormula.Expression, out int secDuration))
                            {
                                secondaryTime.NumberOfPeriods = secDuration;
                            }
                            if (trimmedName == "TIME PERIOD" && Enum.TryParse<timeStep>(nameAndFormula.Expression, out timeStep secStep))
                            {
                                secondaryTime.TimeStep = secStep;
                            }
                        }
                        break;
                }
            }
            // the time nodes should always have the same start date
            if (proj.TimeNodes.ContainsKey(TimeAxis.Secondary))
            {
                proj.TimeNodes[TimeAxis.Secondary].StartDate = primaryTime.StartDate;
            }

        }
        /// <summary>
        /// Applies the item's expression to the node, or its dimensioned values when the line carries an <a> tag
        /// </summary>
        /// <param name="nodeToUpdate"></param>
        /// <param name="project"></param>
        /// <param name="item"></param>
        /// <param name="isValidOBXExpression"></param>
        private static void applyItemExpressionOrCombo(IEquationNode nodeToUpdate, IProject project, NameAndFormula item, Func<string, bool> isValidOBXExpression)
        {
            if (item.ApplicableDimensionNames != null)
            {
                applyDimensionedComboLine(nodeToUpdate, project, item, isValidOBXExpression);
                return;
            }
            updateNodeWithFormulaValueOrComment(nodeToUpdate, item.Expression, isValidOBXExpression);
        }
        /// <summary>
        /// Applies a line tagged with <a> (and optionally <e>) to the node: assigns the dimensions and, with <e>, sets the values for that element combination
        /// </summary>
        /// <param name="node"></param>
        /// <param name="project"></param>
        /// <param name="item"></param>
        /// <param name="isValidOBXExpression"></param>
        private static void applyDimensionedComboLine(IEquationNode node, IProject project, NameAndFormula item, Func<string, bool> isValidOBXExpression)
        {
            if (item.ApplicableDimensionNames.Count == 0)
            {
                Telemetry.SubmitIssue("input '" + item.Name + "': <a> tag present but empty; line skipped");
                return;
            }
            if (item.ComboElementNames == null)
            {
                // A constant line with <a> but no <e> cannot say which combination its value
                // belongs to, so it is skipped.
                if (item.IsConstant)
                {
                    Telemetry.SubmitIssue("input '" + item.Name + "': <a> present without <e> on a constant line; line skipped");
                    return;
                }
                if (resolveAndAssignDimensions(node, project, item) == null)
                {
                    return;
                }
                updateNodeWithFormulaValueOrComment(node, item.Expression, isValidOBXExpression);
                return;
            }
            // Each <e> element belongs to the <a> dimension in the same position, so the two lists
            // must have the same length.
            if (item.ApplicableDimensionNames.Count != item.ComboElementNames.Count)
            {
                Telemetry.SubmitIssue("input '" + item.Name + "': <a> has " + item.ApplicableDimensionNames.Count + " dimension(s) but <e> has " + item.ComboElementNames.Count + " element(s); line skipped");
                return;
            }
            var dimensions = resolveAndAssignDimensions(node, project, item);
            if (dimensions == null)
            {
                return;
            }
            var combination = new MMElements();
            for (int i = 0; i < dimensions.Count; i++)
            {
                var dimension = dimensions[i];
                var elementName = item.ComboElementNames[i];
                // Element names are looked up in each dimension in order. The first unknown
                // element causes the whole line to be skipped after the dimensions have already
                // been assigned.
                if (!dimension.Elements.Contains(elementName))
                {
                    Telemetry.SubmitIssue("input '" + item.Name + "': unknown element '" + elementName + "' in dimension '" + dimension.Name + "'; line skipped");
                    return;
                }
                combination.Add(dimension.Elements[elementName]);
            }
            // Splits the values on every comma, including commas inside functions. Example: "10,
            // 20, 30" gives three values.
            var parts = item.Expression.Split(',');
            var values = new object[parts.Length];
            for (int i = 0; i < parts.Length; i++)
            {
                values[i] = parts[i].Trim();
            }
            try
            {
                node.AddMultipleInputValues(combination, values);
            }
            catch (Exception ex)
            {
                Telemetry.SubmitIssue("input '" + item.Name + "': failed to apply values for the given combo: " + ex.Message);
            }
        }
        /// <summary>
        /// Looks up the dimensions named in the <a> tag and assigns them to the node. Returns null if a dimension is unknown or conflicts with the node's existing dimensions
        /// </summary>
        /// <param name="node"></param>
        /// <param name="project"></param>
        /// <param name="item"></param>
        /// <returns></returns>
        private static List<MMDimension> resolveAndAssignDimensions(IEquationNode node, IProject project, NameAndFormula item)
        {
            var dimensions = new List<MMDimension>();
            foreach (var name in item.ApplicableDimensionNames)
            {
                var dimension = project.Dimensions[name];
                if (dimension == null)
                {
                    Telemetry.SubmitIssue("input '" + item.Name + "': unknown dimension '" + name + "'; line skipped");
                    return null;
                }
                dimensions.Add(dimension);
            }
            if (node.HasDimensions)
            {
                var existingNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < node.Dimensions.Count; i++)
                {
                    existingNames.Add(node.Dimensions[i].Name);
                }
                var requestedNames = new HashSet<string>(item.ApplicableDimensionNames, StringComparer.OrdinalIgnoreCase);
                // A node that already has dimensions must be given the same set, ignoring case and
                // order, or the line is skipped. This keeps separate combination lines consistent.
                if (!existingNames.SetEquals(requestedNames))
                {
                    Telemetry.SubmitIssue("input '" + item.Name + "': <a> dimension list is inconsistent with previously-assigned dimensions on this node; line skipped");
                    return null;
                }
            }
            else
            {
                node.Dimensions = new MMDimensions();
            }
            // Adds the dimensions in the order given in <a>, skipping any already on the node.
            foreach (var dimension in dimensions)
            {
                if (!node.Dimensions.Contains(dimension.Name))
                {
                    node.Dimensions.Add(dimension);
                }
            }
            return dimensions;
        }
        /// <summary>
        /// Depending on whether the incoming text represents an input or a constant, literal or expression
        /// handle changing the node accordingly. Ignores isConstant status of the name, if for example containing (not) - signs
        /// This header copies the one from MainScreen because it is private there.
        /// </summary>
        /// <param name="nodeToUpdate"></param>
        /// <param name="expression"></param>
        /// <param name="isValidOBXExpression"></param>
        private static void updateNodeWithFormulaValueOrComment(IEquationNode nodeToUpdate, string expression,
            Func<string, bool> isValidOBXExpression)
        {
            expression = expression.Trim();
            if (isValidOBXExpression(expression))
            {
                if (nodeToUpdate.HasUnits && nodeToUpdate.Units.IsPercent)
                {

                    if (nodeToUpdate.IsInput || nodeToUpdate.IsPlaceholder)
                    {
                        // Parses with the current culture. A percent input of 15 is stored as
                        // 0.15. A value that does not parse, such as "15%", is stored exactly as
                        // written.
                        if (double.TryParse(expression, out double result))
                        {
                            // percentage inputs need to be entered as a fraction of 1
                            nodeToUpdate.EquationLocal = (result / 100).ToString();
                            return;
                        }
                        else
                        {
                            nodeToUpdate.EquationLocal = expression;
                            return;
                        }
                    }
                }
                nodeToUpdate.EquationLocal = expression;
                return;
            }

            // Text that is not a valid expression is tried as a brace array, for example "1, 2;
            // 3". If that does not apply, the text is kept as the node's comment and no formula is
            // set.
            string[] arrayConstants = TextConverter.parseValueArrayInputs.ParsedValues("{" + expression + "}");
            if (arrayConstants != null)
            {
                if (TextConverter.parseValueArrayInputs.ApplyMultipleInputs(nodeToUpdate, arrayConstants))
                {
                    return;
                }
                // If we made it this far then the multiple inputs WEREN'T SUCCCESFULLY APPLIED
                nodeToUpdate.Comment = expression;
                return;
            }
            else
            {
                nodeToUpdate.Comment = expression;
                return;
            }
        }
        /// <summary>
        /// Adds formulas to the internal OBX Model
        /// </summary>
        /// <param name="text"></param>
        /// <param name="mainScreen"></param>
        /// <param name="project"></param>
        /// <param name="uIDispatcher"></param>
        /// <param name="IsValidOBXExpression"></param>
        /// <param name="overwriteExisting"></param>
        public static void AddFormulasToModel(string text, ModelMaker.MainScreen mainScreen, 
            IProject project, 
            Dispatcher uIDispatcher,
            Func<string, bool> IsValidOBXExpression,
            bool overwriteExisting)
        {
            AddFormulasToModel(text, mainScreen, project, uIDispatcher, IsValidOBXExpression, false, overwriteExisting);
        }

        public static void AddFormulasToModel(string text, ModelMaker.MainScreen mainScreen,
            IProject project,
            Dispatcher uIDispatcher,
            Func<string, bool> IsValidOBXExpression,
            bool waitForTask,
            bool overwriteExisting)
        {
            var formulas = getFormulasInSections(text);

            // Parsing runs on the caller's thread, and the model changes run on the UI dispatcher.
            // Dimensions are declared first so that <a> lines can resolve them.
            var thread = Task.Run(() =>
            {
                uIDispatcher.InvokeAndWait(() =>
                {
                  processDimensionDeclarations(text, project);
                  AddFormulasToOpenbox(project, mainScreen, formulas, IsValidOBXExpression, overwriteExisting);
                }
                );
            });
            if (waitForTask)
            {
                // With waitForTask false, the method returns before the model has been updated.
                thread.Wait(); //synchronously will wait to return until the task has completed. Used by the server.
            }
        }
        /// <summary>
        /// Returns all <f>-tagged formulas embedded in text.
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        ///
        public static List<string> GetFormulas(string text)
        {
            List<string> matches = new List<string>();

            System.Text.RegularExpressions.Regex regex = new System.Text.RegularExpressions.Regex("<f>(.*?)</f>");

            foreach (System.Text.RegularExpressions.Match match in regex.Matches(text))
            {
                matches.Add(match.Groups[1].Value);
            }

            return matches;
        }
        /// <summary>
        /// Finds all the content within formula tags and returns a dictionary that maps
        /// each formula to its section name.
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        private static Dictionary<string, List<string>> getFormulasInSections(string text)
        {
           return getFormulasUsingMarkup(text);
        }
        /// <summary>
        /// Mixes sections of plain text with formulas embedded in <f></f> and <i></i>.
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        private static Dictionary<string, List<string>> getFormulasUsingMarkup(string text)
        {
            Dictionary<string, List<string>> formulasBySection = new Dictionary<string, List<string>>();

            Regex sectionRegex = new Regex(@"<s>(.*?)</s>", RegexOptions.Singleline);
            Regex formulaRegex = new Regex(@"<f>(.*?)</f>", RegexOptions.Multiline);
            Regex inputRegex = new Regex(@"<i>(.*?)</i>", RegexOptions.Multiline);

            string currentSection = null;

            MatchCollection sectionMatches = sectionRegex.Matches(text);

            if (sectionMatches.Count == 0)
            {
                // Special handling when there are no sections.
                formulasBySection.Add("Unallocated", GetFormulas(text));
            }
            else // normal handling
            {
                foreach (Match sectionMatch in sectionMatches)
                {
                    currentSection = sectionMatch.Groups[1].Value.Trim();

                    List<string> formulas = new List<string>();

                    int sectionStart = sectionMatch.Index + sectionMatch.Length;
                    // A section runs up to the next literal "<s>". Any <f> or <i> before the first
                    // section tag is ignored.
                    int nextSectionStart = text.IndexOf("<s>", sectionStart);

                    string sectionText = nextSectionStart == -1
                        ? text.Substring(sectionStart)
                        : text.Substring(sectionStart, nextSectionStart - sectionStart);

                    foreach (Match formulaMatch in formulaRegex.Matches(sectionText))
                    {
                        formulas.Add(formulaMatch.Groups[1].Value.Trim());
                    }

                    // then the inputs, after the formulas
                    foreach (Match inputMatch in inputRegex.Matches(sectionText))
                    {
                        formulas.Add(inputMatch.Groups[1].Value.Trim());
                    }

                    if (formulas.Any())
                    {
                        // Adding a section name that appears twice throws, because Dictionary.Add
                        // rejects duplicate keys.
                        formulasBySection.Add(currentSection, formulas);
                    }
                }
            }


            return formulasBySection;
        }

        /// <summary>
        /// Scans the response text for <d> declarations which create named dimensions. Existing dimensions, including standard and composed ones, are detected by name and never modified or doubled.
        /// </summary>
        /// <param name="text"></param>
        /// <param name="project"></param>
        private static void processDimensionDeclarations(string text, IProject project)
        {
            foreach (Match declaration in DimensionDeclarationRegex.Matches(text))
            {
                var body = declaration.Groups[1].Value;
                var elementsMatch = ElementsTagRegex.Match(body);
                if (!elementsMatch.Success)
                {
                    Telemetry.SubmitIssue("malformed <d> declaration (missing <e>...</e>): '" + body + "'");
                    continue;
                }
                var name = body.Substring(0, elementsMatch.Index).Trim();
                if (string.IsNullOrEmpty(name))
                {
                    Telemetry.SubmitIssue("malformed <d> declaration (missing name): '" + body + "'");
                    continue;
                }
                // The name is looked up as given, and an existing dimension is skipped without any
                // telemetry.
                if (project.Dimensions.Contains(name))
                {
                    // cannot redeclare an existing dimension - changing an element set would change the dimension's meaning elsewhere in the model. Use a different name if
                    // a genuinely new dimension is needed.
                    continue;
                }
                var elementTexts = splitCommaList(elementsMatch.Groups[1].Value);
                if (elementTexts.Count == 0)
                {
                    Telemetry.SubmitIssue("dimension '" + name + "' declared with no elements; skipped");
                    continue;
                }
                var elementArray = elementTexts.ToArray();
                var newDimension = classifyDimension(name, elementArray);
                // the optional <t>segments</t> or <t>alternatives</t> tag after <e>...</e> sets the dimension treatment
                var afterElements = body.Substring(elementsMatch.Index + elementsMatch.Length);
                var treatmentMatch = TreatmentTagRegex.Match(afterElements);
                if (treatmentMatch.Success)
                {
                    var treatment = treatmentMatch.Groups[1].Value.Trim();
                    if (string.Equals(treatment, "alternatives", StringComparison.OrdinalIgnoreCase))
                    {
                        newDimension.AlternativesOrSegments = SubscriptTreatmentType.Alternatives;
                    }
                    else if (string.Equals(treatment, "segments", StringComparison.OrdinalIgnoreCase))
                    {
                        newDimension.AlternativesOrSegments = SubscriptTreatmentType.Segments;
                    }
                    else
                    {
                        // An unknown treatment leaves the dimension with its default treatment and
                        // only logs the problem.
                        Telemetry.SubmitIssue("dimension '" + name + "': unknown treatment '" + treatment + "'; using segments");
                    }
                }
                try
                {
                    // If element validation throws, the dimension is not added to the project.
                    var elements = MMElements.GetInstanceIfElementsValid(elementArray, newDimension);
                    newDimension.Elements.AddRange(elements);
                    project.Dimensions.Add(newDimension);
                }
                catch (CalmetoElementInvalidException ex)
                {
                    Telemetry.SubmitIssue("could not create dimension '" + name + "': " + ex.Message);
                }
            }
        }
        /// <summary>
        /// Chooses numeric, date or generic dimension type depending on the elements that the amy has declared
        /// </summary>
        /// <param name="name"></param>
        /// <param name="elementTexts"></param>
        /// <returns></returns>
        private static MMDimension classifyDimension(string name, string[] elementTexts)
        {
            var allNumeric = true;
            var allDates = true;
            foreach (var text in elementTexts)
            {
                if (!isNumericElementText(text))
                {
                    allNumeric = false;
                }
                if (!isDateElementText(text))
                {
                    allDates = false;
                }
            }
            // Numeric takes priority over date, so elements that are all digits are treated as
            // numeric even if they could be read as dates.
            if (allNumeric)
            {
                return new MMDimensionNumeric(name);
            }
            if (allDates)
            {
                return new MMDimensionDate(name);
            }
            return new MMDimension(name);
        }
        /// <summary>
        /// True when the text consists of digits (and underscores) or is an interval range a:b of such
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        private static bool isNumericElementText(string text)
        {
            // "1:5" counts as numeric only when it has exactly two parts and both are digits;
            // "1:2:3" does not.
            if (text.IndexOf(':') >= 0)
            {
                var range = text.Split(':');
                return range.Length == 2 && isNumericElementText(range[0]) && isNumericElementText(range[1]);
            }
            return NumericElementRegex.IsMatch(text);
        }
        /// <summary>
        /// True when the text is a date with no time component
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        private static bool isDateElementText(string text)
        {
            DateTime date;
            // Uses the current culture, so the same text may or may not count as a date depending
            // on the machine's regional settings. Values with a time component or that resolve to
            // the minimum date are rejected.
            return DateTime.TryParse(text, System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.NoCurrentDateDefault, out date) && date.Hour == 0 && date.Minute == 0 && date.Second == 0 && date.Millisecond == 0 && date > DateTime.MinValue;
        }
        /// <summary>
        /// Adds reports to the model, puts the report into an open UI dispatcher thread.
        /// </summary>
        /// <param name="text"></param>
        /// <param name="uIDispatcher"></param>
        /// <param name="project"></param>
        /// <param name="mainScreen"></param>
        /// <param name="isValidOBXFormula"></param>
        public static void AddReportsToModel(string text, Dispatcher uIDispatcher, IProject project, 
            ModelMaker.MainScreen mainScreen,
            Func<string, bool> isValidOBXFormula)
        {
            List<reportDefinition> reports = new List<reportDefinition>();

            // This regex has no Singleline option, so a section name spanning more than one line
            // will not match.
            System.Text.RegularExpressions.Regex reportSectionRegex = new System.Text.RegularExpressions.Regex(@"<s>(.*?)</s>[\s]*<r>[\s\S]*?</r>");

            // Ensure there are <s> and <r> sections before we continue, otherwise nothing is added.
            if (reportSectionRegex.IsMatch(text))
            {
                System.Text.RegularExpressions.Regex sRegex = new System.Text.RegularExpressions.Regex(@"<s>(.*?)</s>", System.Text.RegularExpressions.RegexOptions.Singleline);
                System.Text.RegularExpressions.Regex rRegex = new System.Text.RegularExpressions.Regex(@"<r>(.*?)</r>", System.Text.RegularExpressions.RegexOptions.Singleline);

                foreach (System.Text.RegularExpressions.Match match in reportSectionRegex.Matches(text))
                {
                    var sectionNameMatch = sRegex.Match(match.Value);
                    string reportName = sectionNameMatch.Success ? sectionNameMatch.Groups[1].Value : null;

                    if (!string.IsNullOrEmpty(reportName))
                    {
                        reportDefinition rep = new reportDefinition(reportName);
                        reports.Add(rep);

                        var reportBlockMatch = rRegex.Match(match.Value);
                        string lines = reportBlockMatch.Success ? reportBlockMatch.Groups[1].Value.Trim() : string.Empty;
                        rep.AddRange(lineItemsInString(lines));
                    }
                }

                // Blocks until the UI dispatcher has added the reports (at once when called on its thread).
                uIDispatcher.InvokeAndWait(() =>
                {
                    AddReportToOpenbox(project, mainScreen, reports, isValidOBXFormula);
                });
            }
            return;
        }

        /// <summary>
        /// Extracts the lines of a report from the incoming string. Trims the tags and returns a list of the line items.
        /// </summary>
        /// <param name="inputString"></param>
        /// <returns></returns>
        private static List<reportLineDefinition> lineItemsInString(string inputString)
        {
            // split on new lines without removing tags (to distinguish) a subtotal from a subheading
            string[] lines = inputString
                .Replace("<r>", "")
                .Replace("</r>", "")
                .Split(new string[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries);
            List<reportLineDefinition> lineItems = new List<reportLineDefinition>();

            for (int i = 0; i < lines.Length; i++)
            {
                string line = lines[i];
                // Lines that start with <s> are skipped. Lines are not trimmed before this check,
                // so an indented <s> line is treated as a normal item.
                if (!line.StartsWith("<s>"))
                {
                    line = line.Trim();
                    // Trailing commas and colons are removed before the tags are checked. An empty
                    // tag body falls through and the whole tagged line is added as a normal item.
                    line = line.TrimEnd(new[] { ',', ':' }); // Strip off trailing comma 
                    if (line.StartsWith("<st>"))
                    {
                        string item = System.Text.RegularExpressions.Regex.Match(line, @"<st>(.*?)</st>")?.Groups[1].Value;
                        if (!string.IsNullOrEmpty(item))
                        {
                            lineItems.Add(new reportLineDefinition(item, 0, "ReportSubTotal"));
                            continue;
                        }
                    }
                    if (line.StartsWith("<t>"))
                    {
                        string item = System.Text.RegularExpressions.Regex.Match(line, @"<t>(.*?)</t>")?.Groups[1].Value;
                        if (!string.IsNullOrEmpty(item))
                        {
                            lineItems.Add(new reportLineDefinition(item, 0, "ReportTotal"));
                            continue;
                        }
                    }
                    if (line.StartsWith("<h>"))
                    {
                        string item = System.Text.RegularExpressions.Regex.Match(line, @"<h>(.*?)</h>")?.Groups[1].Value;
                        if (!string.IsNullOrEmpty(item))
                        {
                            lineItems.Add(new reportLineDefinition(item, 1));

                            continue;
                        }
                    }
                    if (line.StartsWith("<sh>"))
                    {
                        string item = System.Text.RegularExpressions.Regex.Match(line, @"<sh>(.*?)</sh>")?.Groups[1].Value;
                        if (!string.IsNullOrEmpty(item))
                        {
                            lineItems.Add(new reportLineDefinition(item, 2));

                            continue;
                        }
                    }

                    // NORMAL ITEMS
                    lineItems.Add(new reportLineDefinition(line, 0));
                }
            }
            return lineItems;
        }
        /// <summary>
        /// Returns the text from a pdf, doc or txt file
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        public static string GetTextFromDoc(string filePath)
        {
            if (string.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException(nameof(filePath));
            }
            string contents;
            string extension = System.IO.Path.GetExtension(filePath).ToLower();
            switch (extension)
            {
                case ".pdf":
                    contents = "Here is the document to analyze: \n" + ExtractTextFromPdf(filePath);
                    break;
                case ".doc":
                case ".docx":
                    contents = "Here is the document to analyze: \n" + ExtractTextFromWord(filePath);
                    break;
                case ".txt":
                    contents = "Here is the document to analyze: \n" + System.IO.File.ReadAllText(filePath);
                    break;
                default:
                    // Any extension that starts with ".xls" goes to Excel conversion. Other
                    // unknown types throw an exception.
                    if(extension.StartsWith(".xls")) // xlsb, xls, xlsx allowed
                    {
                        contents = "Here is an Excel file as comma separated values (CSV):\n" + convertExcelToText(filePath);
                        break;
                    }
                    else
                    {
                        throw new ArgumentException("File type not supported: " + extension);
                    }
            }
            return contents;
        }
        /// <summary>
        /// Returns only the sections and names of the LLM sections other than the Inputs section of the open model as text so that this can be
        /// used as part of a prompt for an LLM
        /// </summary>
        /// <param name="project"></param>
        /// <returns></returns>
        public static string ListOfSectionsAndCalculationNames(IProject project)
        {
            // The Inputs top-level group is left out. Each remaining group is listed with all of
            // its subgroups.
            var topLevelGroups = project.TopLevelGroups.Where(x => !x.IsInputsGroup);
            var result= new System.Text.StringBuilder();

            foreach (var group in topLevelGroups)
            {
                result.AppendLine( ListOfSectionsAndNames(group));
            }

            return result.ToString();
        }
        /// <summary>
        /// Just returns the sections and names of Inputs as ListOfSectionsAndNames but returns a blank string if there is no Inputs.
        /// </summary>
        /// <param name="project"></param>
        /// <returns></returns>
        public static string ListOfSectionsAndNamesInInputs(IProject project)
        {
            var inputsGroup=project.TopLevelGroups.Where(x=>x.IsInputsGroup).FirstOrDefault();
            if (inputsGroup==null)
            { 
                return "";
            }
            return ListOfSectionsAndNames(inputsGroup);
        }
        /// <summary>
        /// Similar to version in ModelManager but also works for projects opened in the GUI.
        /// </summary>
        /// <param name="groupNode"></param>
        /// <returns></returns>
        public static string ListOfSectionsAndNames(IGroupNode groupNode)
        {
            string groupHeading = groupNode.FullyQualifiedName;
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.AppendLine(@"**" + groupHeading + @"**");
            foreach (var node in  groupNode.Children.OfType<IEquationNode>())
            {
                stringBuilder.AppendLine("[" + node.Name + "]");
            }
            foreach(var node in groupNode.Children.OfType<IGroupNode>())
            {
                // Model-constants groups are skipped along with all the groups inside them.
                if (!(node.IsModelConstantsGroup))
                {
                    stringBuilder.AppendLine(ListOfSectionsAndNames(node));
                }
            }
            return stringBuilder.ToString();
        }

        internal static string amyVersion(IGroupNode section, bool includeSubsections, bool includeInputsAndPlaceholders)
        {
            StringBuilder builder = new StringBuilder();
            if (section.IsTopLevelNode)
            {
                builder.AppendLine("Section: " + section.Name);
            }
            else
            {
                builder.AppendLine("Sheet: " + section.Name);
            }
            // Inputs and placeholders are always left out, because the
            // includeInputsAndPlaceholders flag is only passed down and never checked.
            var calcsEquations = section.Children.OfType<IEquationNode>().Where(x => !x.IsInput && !x.IsPlaceholder);
            foreach (var x in calcsEquations)
            {
                builder.Append(x.Name);
                builder.Append("=");
                builder.AppendLine(x.EquationOBXInternal);
            }
            if (includeSubsections)
            {
                var children = section.Children.OfType<IGroupNode>();
                foreach (var child in children)
                {
                    builder.AppendLine(amyVersion(child, true, includeInputsAndPlaceholders));
                }
            }
            return builder.ToString();
        }
        internal static string amyVersion(IProject project, bool includeInputsAndPlaceholders)
        {
            StringBuilder builder = new StringBuilder();
            var groups = project.TopLevelGroups;
            foreach (var group in groups)
            {
                builder.AppendLine(amyVersion(group, true, includeInputsAndPlaceholders));
            }
            return builder.ToString();
        }

        /// <summary>
        /// Extracts the text from the pdf.
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        private static string ExtractTextFromPdf(string path)
        {
            using (iTextSharp.text.pdf.PdfReader reader = new iTextSharp.text.pdf.PdfReader(path))
            {
                var sb = new StringBuilder();
                sb.AppendLine("Here is the contents of a PDF for you to review:");
                for (int page = 1; page <= reader.NumberOfPages; page++)
                {
                    sb.Append(iTextSharp.text.pdf.parser.PdfTextExtractor.GetTextFromPage(reader, page));
                }

                return sb.ToString();
            }
        }
        /// <summary>
        /// Extracts the text from the word document
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        private static string ExtractTextFromWord(string path)
        {
            // Create an instance of the Word application
            var wordApp = new NetOffice.WordApi.Application();
            wordApp.Visible = false;
            // Opens the document without conversion confirmation and read-only. Word is not closed
            // if reading the document throws.
            var document = wordApp.Documents.Open(path, false, true);
            var response = "Here is the contents of a document for you to review:\n" + document.Content.Text;
            document.Close();
            wordApp.Quit();
            return response;
        }
        /// <summary>
        /// Tactical method usually called by other headers. Makes reports in the open project in the project explorer pane
        /// </summary>
        /// <param name="project"></param>
        /// <param name="mainScreen"></param>
        /// <param name="reports"></param>
        /// <param name="isValidOBXFormula"></param>
        private static void AddReportToOpenbox(IProject project, ModelMaker.MainScreen mainScreen, List<reportDefinition> reports,
            Func<string, bool> isValidOBXFormula)
        {
            // want to add new reports to the model
            foreach (var reportObject in reports)
            {
                IReport rep = project.NodeFactory.Report(project); // create a report def
                project.Reports.Add(rep); //add the report to the model
                rep.Title = reportObject.Name; // assign the name
                foreach (var reportLine in reportObject.Lines)
                {
                    // add the lines to the report _defn_ (LHS = RHS is the content in the prompt)
                    if (string.IsNullOrEmpty(reportLine.Name))
                    {
                        // An empty name would normally be dropped by the split, but if one gets
                        // here it becomes a single space so the header still shows as a row.
                        project.NodeFactory.ReportHeader(rep, 0, null).Name=" "; // a blank but not empty line separator
                    }
                    else
                    {
                        switch (reportLine.HeadingLevel)
                        {
                            case 1:
                                project.NodeFactory.ReportHeader(rep, reportLine.HeadingLevel - 1, null).Name = reportLine.Name; //a report header (nonsense in visual terms, but part of the defn)
                                break;
                            case 2:
                                project.NodeFactory.ReportHeader(rep, reportLine.HeadingLevel - 1, null).Name = reportLine.Name;
                                break;
                            default:
                                // find the appropriate ancillary node (nearly always one that is already specified in the prompt, so this won't usually create new nodes)
                                var associatedNode = project.FindEqnNodeByName(reportLine.Name,false);
                                // Report lines that name an unknown item create a new variable
                                // node; they are never left unlinked.
                                if (associatedNode==null)
                                { 
                                   associatedNode = project.NodeFactory.VariableNode(project);
                                   associatedNode.Name = reportLine.Name;
                                

                                }

                                var rl = project.NodeFactory.ReportLine(associatedNode, rep); //make the line and attach to the report defn
                                if (!String.IsNullOrEmpty(reportLine.Format))
                                {
                                    rl.ReportFormatName = reportLine.Format; //apply any formatting that is also in the prompt (for Report Total and Report SubTotals)
                                }
                                rep.AddLine(rl); //add the line to the report defn - visually it becomes part of the report for instance 
                                break;
                        }
                    }
                    
                }
            }
            return;
        }
        /// <summary>
        /// Uses the Model Makef headers to display the model in the ModelMaker GUI - caled by the server
        /// </summary>
        /// <param name="mainScreen"></param>
        /// <param name="showAlerts"></param>
        internal static void PreviewCurrentModel(ModelMaker.MainScreen mainScreen, bool showAlerts)
        {
            if (mainScreen == null)
            {
                throw new ArgumentNullException(nameof(mainScreen));
            }
            var oldSuppressAlert = ModelMaker.UIGlobals.SuppressAlerts;
            try
            {
                ModelMaker.UIGlobals.SuppressAlerts = !showAlerts;
                {
                  mainScreen.CreatePreviewModel(new ContentsPageHandler());
                }
            }
            finally
            {
                ModelMaker.UIGlobals.SuppressAlerts = oldSuppressAlert;
            }
        }
        /// <summary>
        /// Lists reports and their meanings in the open project - caled by the server
        /// </summary>
        /// <param name="project"></param>
        /// <param name="ignoreBalanceSheet"></param>
        /// <param name="returnUnnegatedNames"></param>
        /// <returns></returns>
        internal static Dictionary<string, string> ListOfReportLinesAndMeanings(IProject project, bool ignoreBalanceSheet, bool returnUnnegatedNames = true)
        {
            Dictionary<string, string> result = new Dictionary<string, string>();
            foreach (var report in project.Reports)
            {
                if (!ignoreBalanceSheet|| !report.Title.StartsWith("Balance"))
                {

                    for (int i = 0; i < report.ReportLines.Count; i++)
                    {
                        var reportLine = report.ReportLines[i];
                        // Only placeholder lines are listed, and not sum-of-above lines. When two
                        // lines share a name, the first one wins.
                        if (reportLine.AssociatedSchematicNode != null && !reportLine.IsSumOfAbove && reportLine.AssociatedSchematicNode.IsPlaceholder)
                        {
                            string nameToUse;
                            if (returnUnnegatedNames)
                            {
                                nameToUse = reportLine.UnNegatedName;
                            }
                            else
                            {
                                nameToUse = reportLine.Name;
                            }
                            if (!result.ContainsKey(nameToUse))
                            {
                                var meaning = reportLine.AssociatedSchematicNode.StandardDescription;
                                if (meaning == null)
                                {
                                    result.Add(nameToUse, "");
                                }
                                else
                                {
                                    result.Add(nameToUse, meaning.FullName);
                                }
                            }

                        }
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Sets the time settings from a prompt - presumably from amy or the GUI.
        /// </summary>
        /// <param name="project"></param>
        /// <param name="mainScreen"></param>
        /// <param name="startDate"></param>
        /// <param name="modelDuration"></param>
        /// <param name="modelTimeStep"></param>
        internal static void SetTimeSettings(IProject project, ModelMaker.MainScreen mainScreen, DateTime startDate, int modelDuration, FenbeRo.timeStep modelTimeStep)
        {
            ITimeNode tNode = ModelMaker.NodeFactory.Instance.TimeNode();
            tNode.StartDate = startDate;
            tNode.TimeStep = modelTimeStep;
            tNode.NumberOfPeriods = modelDuration;
            //true = the time changes are associated with undo events. False would be used when a project is being opened.
            mainScreen.UpdateTime(project, new System.Collections.Generic.Dictionary<FenbeRo.TimeAxis, FenbeRo.ITimeNode>()
            {
                {FenbeRo.TimeAxis.Primary,tNode}
            }, false);
        }
        /// <summary>
        /// Returns the nodes of the model that are empty placeholders
        /// </summary>
        /// <param name="project"></param>
        /// <returns></returns>
        internal static IEnumerable<IEquationNode> ListRemainingPlaceholders(IProject project)
        {
            return project.EquationNodes().Where(x => x.IsPlaceholder && string.IsNullOrEmpty(x.EquationOBXInternal));
        }
        /// <summary>
        /// Validates the current model via the model maker extension and the cmdDiagramValidation header. See server.
        /// </summary>
        /// <param name="mainScreen"></param>
        /// <param name="showAlerts"></param>
        internal static void ValidateCurrentModel(ModelMaker.MainScreen mainScreen, bool  showAlerts)
        {
            if (mainScreen == null)
            {
                throw new ArgumentNullException(nameof(mainScreen));
            }
            var oldSuppressAlert = ModelMaker.UIGlobals.SuppressAlerts;
            try
            {
                ModelMaker.UIGlobals.SuppressAlerts =!showAlerts;
 
                mainScreen.cmdDiagramValidation(new ContentsPageHandler());
                
            }
            finally
            {
                ModelMaker.UIGlobals.SuppressAlerts = oldSuppressAlert;
            }
        }
        /// <summary>
        /// Returns all nodes with formulas by name as a list (used for prompts, for helping identify which calculations have already been created)
        /// </summary>
        /// <param name="proj"></param>
        /// <returns></returns>
        internal static List<string> listOfItemsWithFormulas(IProject proj)
        {
            // Sum-of-above items count as having a formula even though their equation text is
            // empty.
            return proj.EquationNodes().Where(x => !String.IsNullOrEmpty(x.EquationOBXInternal) || x.IsSumOfAbove).Select(x => x.Name).ToList<string>() ;
        }
        /// <summary>
        /// Returns a reference to a list of all nodes (get the names also creates a new list)
        /// </summary>
        /// <param name="proj"></param>
        /// <returns></returns>
        internal static List<string> listOfItems(IProject proj)
        {
            return proj.EquationNodes().Select(x => x.Name).ToList<string>();
        }
        /// <summary>
        /// Returns the names of all inputs or placeholders
        /// </summary>
        /// <param name="project"></param>
        /// <returns></returns>
        internal static IEnumerable<string> ListInputsAndPlaceholders(IProject project)
        {
            return project.EquationNodes().Where(x => x.IsInput || x.IsPlaceholder).Select(x => x.Name);
        }

        private static System.Text.RegularExpressions.Regex unitRegexMatch = new System.Text.RegularExpressions.Regex(@"{(.*?)}", System.Text.RegularExpressions.RegexOptions.Compiled);

        // dimension declaration tags - <a> applicable dimensions on a line, <e> set declarations, <t> per-dimension treatment
        private static readonly Regex ApplicableDimsRegex = new Regex(@"<a>(.*?)</a>", RegexOptions.Singleline);
        private static readonly Regex ElementsTagRegex = new Regex(@"<e>(.*?)</e>", RegexOptions.Singleline);
        private static readonly Regex TreatmentTagRegex = new Regex(@"<t>(.*?)</t>", RegexOptions.Singleline);
        // period override tag <p>start..end</p> or <p>n</p> - period numbers are 1-indexed
        private static readonly Regex PeriodOverrideRegex = new Regex(@"<p>(.*?)</p>", RegexOptions.Singleline);
        // maximum period override lines stacked on one item
        private const int MaxOverridesPerItem = 8;
        // table axis tag <ax>Dim1,Dim2</ax> on a section name - the named dimensions render across columns
        private static readonly Regex tableAxisTagRegex = new Regex(@"<ax>(.*?)</ax>", RegexOptions.Singleline);
        // whole-response dimension declaration block <d>Name<e>A,B,C</e></d>
        private static readonly Regex DimensionDeclarationRegex = new Regex(@"<d>(.*?)</d>", RegexOptions.Singleline);
        // an element made of digits (and underscores) counts as numeric rather than a label
        private static readonly Regex NumericElementRegex = new Regex(@"^[0-9_]+$", RegexOptions.Compiled);
        /// <summary>
        /// Simple class to divide the formulas amy returns about the data in a CSV into name and formula.
        /// The extra fields are populated only when the LLM formula is expressing a dimensioned input
        /// via the <a>/<e> tags
        /// </summary>
        internal class NameAndFormula
        {
            public string Name { get; }
            public string Expression { get; }
            public string Unit { get; }
            public bool IsConstant { get; }
            public List<string> ApplicableDimensionNames { get; }
            public List<string> ComboElementNames { get; }
            // period override window parsed from the <p> tag - null start/end means the line has no override
            public int? OverrideStart { get; }
            public int? OverrideEnd { get; }

            /// <summary>
            /// Both ends must be set. parseOverrideWindow either sets both or leaves both null.
            /// </summary>
            public bool HasOverrideWindow => OverrideStart.HasValue && OverrideEnd.HasValue;

            public NameAndFormula(string name, string expression, string units, bool isConstant, List<string> applicableDimensionNames = null, List<string> comboElementNames = null, int? overrideStart = null, int? overrideEnd = null)
            {
                Name = name;
                Expression = expression;
                Unit = units;
                IsConstant = isConstant;
                ApplicableDimensionNames = applicableDimensionNames;
                ComboElementNames = comboElementNames;
                OverrideStart = overrideStart;
                OverrideEnd = overrideEnd;
            }
        }
        /// <summary>
        /// Defines a report based on a prompt
        /// </summary>
        private class reportDefinition
        {
            /// <summary>
            /// Set up a new report definition with no rows
            /// </summary>
            /// <param name="name"></param>
            public reportDefinition(string name)
            {
                Name = name;
                Lines = new List<reportLineDefinition>();
            }
            /// <summary>
            /// The name of the report definition
            /// </summary>
            internal string Name { get; }
            /// <summary>
            /// The lines of the report definition
            /// </summary>
            internal List<reportLineDefinition> Lines { get; }

            internal void AddRange(List<reportLineDefinition> lines)
            {
                Lines.AddRange(lines);
            }
        }
        /// <summary>
        /// A line (or row) of a report with an optionally named format (table formatting like headings and so on).
        /// </summary>
        private class reportLineDefinition
        {
            /// <summary>
            /// Adds a report line definition 
            /// </summary>
            /// <param name="name"></param>
            /// <param name="headingLevel"></param>
            public reportLineDefinition(string name, int headingLevel)
            {
                Name = name;
                HeadingLevel = headingLevel;
                Format = "";
            }

            public reportLineDefinition(string name, int headingLevel, string format)
            {
                // Only the constructor with a format strips the outer brackets, so subtotal and
                // total names lose them while plain lines and headings keep them.
                Name = name.TrimStart('[').TrimEnd(']');
                HeadingLevel = headingLevel;
                Format = format;
            }
            /// <summary>
            /// the Format which can be named (as in ModelMaker), eg Table formatting
            /// </summary>
            internal string Format { get; }
            /// <summary>
            /// The name of the report line
            /// </summary>
            internal string Name { get; }
            /// <summary>
            /// The heading level can be 0 = RH equation (visible on a report), 1 = a heading,  2 = a subheading
            /// </summary>
            internal int HeadingLevel { get; }
        }
        /// <summary>
        /// Parse the input to see if the node is labeled and expects an array input. 
        /// Very similar to the parseValueArrayInputs method in MainScreen on OBX.
        /// </summary>
        private class parseValueArrayInputs
        {
            // Detect whether the input text contains an array of values that we can try to apply
            private static bool CouldBeArrayInput(string inputText)
            {
                string arrayContents = inputText.Trim();
                return arrayContents.StartsWith("{") && arrayContents.EndsWith("}");
            }

            // Take an input string in the format {X1, X2, X3...} and split it into an array of value strings ready to pass to the node
            public static string[] ParsedValues(string inputText)
            {
                if (!(CouldBeArrayInput(inputText)))
                {
                    return null;
                }

                // Split the string into an array of values
                var arrayConstantsList = inputText.Trim().Trim(new[] { '{', '}' });
                // Values are split on both commas and semicolons, and are not trimmed.
                return arrayConstantsList.Split(new[] { ',', ';' });
            }

            // Based on the ApplyMultipleInputValues() method in OBX
            public static bool ApplyMultipleInputs(IEquationNode tNode, string[] arrayValues)
            {
                if (tNode.IsBuiltInTimeNode)
                {
                    return false; // This is a time node, we can't update it in this way
                }
                if (tNode.HasDimensions) // only a constant with a single dimension can take the values
                {
                    // Only a constant with exactly one dimension takes an array. Values are
                    // assigned to elements by position.
                    return tNode.IsConstant && tNode.Dimensions.Count == 1 && applyInputsToDimensionedConstant(tNode, arrayValues);
                }
                else // This is all other cases which don't involve a time node or a case node
                {
                    if (tNode.IsConstant)
                    {
                        // Not time dependent, no index node, only a single value for the input
                        return applyInputsToScenarioConstant(tNode, arrayValues);
                    }
                    else
                    {
                        // Not time dependent, no index node, input applying on all time steps
                        return applyInputsToSeries(tNode, arrayValues);
                    }
                }
            }

            // From OBX
            private static bool applyInputsToScenarioConstant(IEquationNode tNode, string[] arrayValues)
            {
                try
                {
                    tNode.AddMultipleInputValues(null, arrayValues);
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
            }

            private static bool applyInputsToSeries(IEquationNode tNode, string[] arrayValues)
            {
                try
                {
                    tNode.AddMultipleInputValues(null, arrayValues);
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
            }

            private static bool applyInputsToDimensionedConstant(IEquationNode tNode, string[] arrayValues)
            {
                try
                {
                    MMDimension indexDimension = tNode.Dimensions[0];
                    int numValues = indexDimension.Elements.Count;
                    // Uses at most as many values as there are elements; extra values are ignored
                    // and missing ones leave elements unset.
                    if (numValues > arrayValues.Length)
                    {
                        numValues = arrayValues.Length; // We have an array, but ill specified by LLM
                    }
                    for (int i = 0; i < numValues; i++)
                    {
                        MMElements elementCombination = new MMElements(indexDimension);
                        elementCombination.Add(indexDimension.Elements[i]);
                        tNode.AddMultipleInputValue(elementCombination, arrayValues[i]);
                    }
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
            }
        }
    

    }
    
}
