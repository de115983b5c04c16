using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace ModelMaker
{
    // An index of neutral recognition for units
    public static class NeutralUnitWords
    {
        public static bool SuffixRuleEnabled { get; set; } = true;

        public static bool AnnotationRulesEnabled { get; set; } = true;

        // Built-in words are maintained in English only.
        private static readonly string[] _builtInWords = new[]
        {
            "1",
            "factor",
            "index",
            "discount",
            "flag",
            "%",
            "counter",
            "ratio",
            "sign",
            "label",
            "unit",
            "units",
            "number",
            "count",
            "multiplier",
            "scalar",
            "fraction",
            "proportion",
            "unitless",
            "dmnl",
            "switch",
            "selector",
            "scenario"
        };

        /// <summary>
        /// Built-in neutral words. These aren't recognised in other languages.
        /// </summary>
        public static IEnumerable<string> BuiltIn
        {
            get
            {
                return _builtInWords;
            }
        }

        /// <summary>
        /// Built-in and project lookups ignore case, for example "Factor" matches "factor".
        /// </summary>
        private static readonly HashSet<string> _builtIn = new HashSet<string>(_builtInWords, StringComparer.OrdinalIgnoreCase);

        // The project words are a single static set shared by every loaded project model.
        private static HashSet<string> _projectWords = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Words defined by the currently loaded project. These words are
        /// not recognised by other projects and so aren't added to the global
        /// names collection.
        /// </summary>
        public static IEnumerable<string> ProjectWords
        {
            get
            {
                // This returns a copy, so changing it does not change the project words.
                return new List<string>(_projectWords);
            }
        }

        /// <summary>
        /// True if the word is one of the built-in neutral words.
        /// These aren't recognised in other languages.
        /// </summary>
        public static bool IsBuiltIn(string word)
        {
            return !string.IsNullOrWhiteSpace(word) && _builtIn.Contains(word.Trim());
        }

        /// <summary>
        /// True if the word is one of the neutral words defined by the current project.
        /// </summary>
        public static bool IsProjectWord(string word)
        {
            return !string.IsNullOrWhiteSpace(word) && _projectWords.Contains(word.Trim());
        }

        /// <summary>
        /// Replaces the list of words defined by the current project.
        /// </summary>
        public static void SetProjectWords(IEnumerable<string> words)
        {
            var index = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            if (words != null)
            {
                foreach (string word in words)
                {
                    if (!string.IsNullOrWhiteSpace(word))
                    {
                        index.Add(word.Trim());
                    }
                }
            }

            // The new set is built separately and then swapped in whole, so a reader sees either
            // the old words or the new ones.
            _projectWords = index;
        }

        /// <summary>
        /// Forgets the neutral words defined by the current project.
        /// </summary>
        public static void ClearProjectWords()
        {
            _projectWords = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// True if the given token is a neutral unit token.
        /// A word containing unit algebra syntax is never neutral.
        /// </summary>
        public static bool IsNeutralToken(string token)
        {
            if (string.IsNullOrWhiteSpace(token))
            {
                return false;
            }

            string text = token.Trim();

            // Unit algebra is never a word.
            if (containsAlgebra(text))
            {
                return false;
            }

            if (isWord(text))
            {
                return true;
            }

            // Suffix rule: a token whose last whitespace-separated word is a
            // neutral (or project) word is derived from it, e.g. "growth factor".
            if (!SuffixRuleEnabled)
            {
                return false;
            }

            // An empty separator array splits on any whitespace.
            string[] parts = text.Split(new char[0], StringSplitOptions.RemoveEmptyEntries);

            // A single word has already been checked above. The suffix rule needs at least two
            // words.
            return parts.Length > 1 && isWord(parts[parts.Length - 1]);
        }

        /// <summary>
        /// True if the unit text is a diagnostic annotation rather than unit
        /// algebra:
        ///   - a multiple-choice legend such as "1=ct, 2=nct, OTHER=oth",
        ///   - a parenthesised remark such as "(boolean 0 or 1)",
        ///   - a braced remark such as "{ See GHG emissions worksheet }".
        /// Has no effect while annotation rules are disabled.
        /// </summary>
        public static bool IsAnnotation(string unitText)
        {
            if (!AnnotationRulesEnabled || string.IsNullOrWhiteSpace(unitText))
            {
                return false;
            }

            string text = unitText.Trim();

            // Only the start is tested, so "2 = low" counts as a legend whatever follows it.
            if (_enumerationLegend.IsMatch(text))
            {
                return true;
            }

            // A remark in brackets or braces that contains "/", "*" or " per ", such as
            // "(dollar/year)", is still treated as unit algebra.
            bool enclosed = (text.StartsWith("(", StringComparison.Ordinal) && text.EndsWith(")", StringComparison.Ordinal))
                            || (text.StartsWith("{", StringComparison.Ordinal) && text.EndsWith("}", StringComparison.Ordinal));

            return enclosed && !containsAlgebra(text);
        }

        /// <summary>
        /// True if the unit text is neutral because it is an annotation or a
        /// neutral token.
        /// </summary>
        public static bool IsNeutralText(string unitText)
        {
            return IsAnnotation(unitText) || IsNeutralToken(unitText);
        }

        /// <summary>
        /// True if the unit text is neutral by the static built-in rules alone
        /// (annotations, or one of the built-in words).
        /// </summary>
        public static bool IsNeutralByBuiltInRules(string unitText)
        {
            if (IsAnnotation(unitText))
            {
                return true;
            }

            if (string.IsNullOrWhiteSpace(unitText))
            {
                return false;
            }

            string text = unitText.Trim();

            if (containsAlgebra(text))
            {
                return false;
            }

            // Project words are ignored here, both for the whole text and for the suffix rule.
            if (_builtIn.Contains(text))
            {
                return true;
            }

            if (!SuffixRuleEnabled)
            {
                return false;
            }

            string[] parts = text.Split(new char[0], StringSplitOptions.RemoveEmptyEntries);

            return parts.Length > 1 && _builtIn.Contains(parts[parts.Length - 1]);
        }

        private static bool isWord(string word)
        {
            return _builtIn.Contains(word) || _projectWords.Contains(word);
        }

        private static bool containsAlgebra(string text)
        {
            // Unit algebra: "per", "/", or "*".
            return text.IndexOf('/') >= 0
                   || text.IndexOf('*') >= 0
                   || text.IndexOf(" per ", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        // A multiple-choice legend starts with an "<integer> =" entry,
        // e.g. "1=ct", "1=ct, 2=nct", "1=ct, 2=nct, OTHER=oth".
        private static readonly Regex _enumerationLegend = new Regex(@"^\s*\d+\s*=", RegexOptions.Compiled);
    }
}
