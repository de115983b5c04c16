using System.Collections.Generic;

namespace BrateLix.Engine
{
    /// <summary>
    /// One formula or input line of OBX text, as <see cref="ObxMarkup.ParseNameAndFormula"/>
    /// reads it: "[Name]&lt;a&gt;..&lt;/a&gt;&lt;e&gt;..&lt;/e&gt;&lt;p&gt;..&lt;/p&gt; = expression {units} constant".
    /// The dimension and period fields stay null when the line carries no such tag.
    /// </summary>
    internal sealed class NameAndFormula
    {
        public NameAndFormula(string name, string expression, string units, bool isConstant,
                              List<string> applicableDimensionNames = null, List<string> comboElementNames = null,
                              int? overrideStart = null, int? overrideEnd = null)
        {
            Name = name;
            Expression = expression;
            Units = units;
            IsConstant = isConstant;
            ApplicableDimensionNames = applicableDimensionNames;
            ComboElementNames = comboElementNames;
            OverrideStart = overrideStart;
            OverrideEnd = overrideEnd;
        }

        public string Name { get; }
        /// <summary>Settable: composing period overrides rewrites a base line's expression.</summary>
        public string Expression { get; set; }
        /// <summary>The text inside the line's trailing braces; "" when they are empty or absent.</summary>
        public string Units { get; }
        public bool IsConstant { get; }
        /// <summary>The names in &lt;a&gt;; an empty list for an empty tag.</summary>
        public List<string> ApplicableDimensionNames { get; }
        /// <summary>The element names in &lt;e&gt;, one per applicable dimension.</summary>
        public List<string> ComboElementNames { get; }
        /// <summary>First and last period (1-based, inclusive) of a &lt;p&gt; window.</summary>
        public int? OverrideStart { get; }
        public int? OverrideEnd { get; }

        public bool HasOverrideWindow { get { return OverrideStart.HasValue && OverrideEnd.HasValue; } }
    }
}
