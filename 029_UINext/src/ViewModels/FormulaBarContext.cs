/*
 * Answers where a location or the caret sits in an AvalonEdit formula editor by asking the
 * editor's IHighlighter for one line's highlighted sections and matching them by color name
 * ("Variable", "String" or "Keyword"). The location checks all go through sectionsClicked, which
 * keeps the sections whose span covers the offset. The argument helpers work from the caret:
 * SectionsToLeft collects the sections starting at or before it, IndexOfCurrentFunction walks them
 * backwards to find the keyword whose parentheses still enclose it, and GetVarAfter or
 * GetStringAfter take the first variable or string from that index on. Without a highlighter
 * service, sectionsClicked and SectionsToLeft return empty lists.
 */
using ICSharpCode.AvalonEdit.Document;
using ICSharpCode.AvalonEdit.Editing;
using ICSharpCode.AvalonEdit.Highlighting;
using System;
using System.Collections.Generic;
using System.Linq;

namespace UINext.ViewModels
{
    internal static class FormulaBarContext
    {
        internal const string VariableSection = "Variable";
        internal const string StringSection = "String";
        internal const string KeywordSection = "Keyword";
        private static bool isInSection(TextLocation location, TextArea textArea, string colorName)
        {
            return sectionsClicked(location, textArea, colorName).Any();
        }
        internal static bool isInFunction(TextLocation location, TextArea textArea)
        {
            return isInSection(location, textArea, KeywordSection);
        }
        internal static bool isInVariable(TextLocation location, TextArea textArea)
        {
            return isInSection(location, textArea, VariableSection);
        }
        internal static bool isInString(TextLocation location, TextArea textArea)
        {
            return isInSection(location, textArea, StringSection);
        }

        internal static bool isInFunctionArguments(TextArea textArea, HighlightedSection section)
        {
            // A caret inside the keyword's own text counts as being in its arguments.
            if (textArea.Caret.Offset >= section.Offset && textArea.Caret.Offset < section.Offset + section.Length)
                return true;
            // Otherwise the caret is inside the call while at least one opening bracket between
            // the keyword and the caret is still unclosed.
            return netBracketsFromCaretLeftToFunction(textArea, section) > 0;
        }

        internal static int netBracketsFromCaretLeftToFunction(TextArea textArea, HighlightedSection functionSection)
        {
            // Precondition: the caret must be at or after the keyword's start, or the length is
            // negative and Substring throws. Example: for text "SUM(A1, MAX(" with the caret at
            // the end, the count is 2 - 0 = 2.
            var editorText = textArea.Document.Text.Substring(functionSection.Offset, textArea.Caret.Offset - functionSection.Offset);
            return editorText.Count(x => x == '(') - editorText.Count(x => x == ')');
        }
        

        internal static string fnNameClicked(TextArea textArea)
        {
            var sections = sectionsClicked(textArea.Caret.Location, textArea, KeywordSection);
            if (sections.Any())
                return getTextAtOffset(sections.First(), textArea);
            // An empty string means that no keyword section covers the caret.
            return "";
        }

        internal static string getTextAtOffset(HighlightedSection highlightedSection, TextArea textArea)
        {
            return textArea.Document.GetText(highlightedSection.Offset, highlightedSection.Length);
        }

        internal static HighlightedLine getResult(TextLocation location, TextArea textArea)
        {
            var highlighter = textArea.GetService(typeof(IHighlighter)) as IHighlighter;
            if (highlighter == null)
                return null;
            return highlighter.HighlightLine(location.Line);
        }

        internal static IEnumerable<HighlightedSection> sectionsClicked(TextLocation location, TextArea textArea
            , string colorName)
        {
            var result = getResult(location, textArea);
            if (result is null)
                return new List<HighlightedSection>();

            // Sections carry document offsets, so the line and column are converted to the same
            // form.
            var off = textArea.Document.GetOffset(location.Line, location.Column);

            // A location at the very first offset of a variable yields no sections, so a caret
            // just before a variable is not treated as inside it.
            if (IsFirstOffsetInVariable(result.Sections, off, colorName))
                return new List<HighlightedSection>();

            // The end test uses >=, so a location just after a section's last character still
            // counts as inside it.
            return result.Sections.Where(
                s => s.Offset <= off && s.Offset + s.Length >= off
                && s.Color.Name == colorName);
        }

        internal static bool IsFirstOffsetInVariable(IEnumerable<HighlightedSection> sections, int off, string colorName)
        {
            // Only variable lookups get the start-offset exclusion.
            if (colorName != VariableSection)
                return false;
            if (sections.Any(a => a.Offset == off && a.Color.Name == colorName))
                return true;
            return false;
        }

        internal static List<HighlightedSection> SectionsToLeft(TextArea textArea)
        {
            var result = getResult(textArea.Caret.Location, textArea);
            if (result is null)
                return new List<HighlightedSection>();

            var off = textArea.Caret.Offset;

            // Only sections on the caret's line are seen, and they keep the highlighter's order.
            return result.Sections.Where(s => s.Offset <= off).ToList();
        }

        internal static int IndexOfCurrentFunction(TextArea textArea, List<HighlightedSection> allSections)
        {
            // Scanning from the end picks the innermost enclosing call: in "IF(A, SUM(B" with the
            // caret at the end, SUM's index is returned before IF's.
            for (int i = allSections.Count - 1; i >= 0; i--)
            {
                var section = allSections[i];
                if (section.Color.Name == KeywordSection && isInFunctionArguments(textArea, section))
                    return i;
            }
            return -1;
        }

        internal static string GetVarAfter(List<HighlightedSection> allSections, TextArea textArea, int whereLastFn)
        {
            // The scan starts at the function's own index; that keyword section is passed over
            // because its color differs.
            for (int i = whereLastFn; i < allSections.Count; i++)
            {
                var afterCurrentFunction = allSections[i];
                if (afterCurrentFunction.Color.Name == VariableSection)
                    return getTextAtOffset(afterCurrentFunction, textArea);
            }
            return "";
        }

        internal static string GetStringAfter(List<HighlightedSection> allSections, TextArea textArea, int whereLastFn)
        {
            // Same scan as GetVarAfter, matching string sections instead; empty when none follows.
            for (int i = whereLastFn; i < allSections.Count; i++)
            {
                var afterCurrentFunction = allSections[i];
                if (afterCurrentFunction.Color.Name == StringSection)
                    return getTextAtOffset(afterCurrentFunction, textArea);
            }
            return "";
        }
    }
}
