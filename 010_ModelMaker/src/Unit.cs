/*
 * Represents a unit of measure as its entered text plus normalised lists of numerator and
 * denominator items, and does unit arithmetic and comparison on them. Text enters through setText:
 * "per" is rewritten as "/", neutral or annotation text is kept without parsing, and other text
 * goes to the unit parser, whose items then pass through initialise to be trimmed, sorted, mapped
 * to synonyms and stripped of neutral words. The synonym tables are static, so every Unit shares
 * them, and they are filled on first use. Multiply and DivideBy merge the item lists of two units,
 * cancel matching items and build a new Unit, with match-anything and unknown units absorbing the
 * others. Equivalent compares the normalised lists while ignoring several time items.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Globalization;
using Microsoft.VisualBasic;
using FenbeRo;
using Newtonsoft.Json;


namespace ModelMaker
{
    /// <summary>
    /// A string list whose Contains and Remove fall back to an ordinal case-insensitive match. They
    /// hide the List&lt;string&gt; members rather than override them, so the fallback only applies
    /// through a CaseInsensitiveList-typed reference, as in Multiply.
    /// </summary>
    internal class CaseInsensitiveList : List<string>
    {
        public CaseInsensitiveList()
        {
        }

        public CaseInsensitiveList(IEnumerable<string> collection) : base(collection)
        {
        }

        /// <summary>
        /// An exact match is tried first, then a scan for a case-insensitive one, so "Year" is
        /// found in a list holding "year".
        /// </summary>
        new public bool Contains(string test)
        {
            if (base.Contains(test))
            {
                return true;
            }

            for (var i = 0; i < this.Count; i++)
            {
                if (StringComparer.OrdinalIgnoreCase.Equals(this[i], test))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Removes a single item: the first exact match if there is one, otherwise the first
        /// case-insensitive match. It returns false and leaves the list unchanged when neither
        /// exists. Removing one item per call lets Multiply cancel each bottom item against exactly
        /// one top item.
        /// </summary>
        new public bool Remove(string test)
        {
            if (base.Remove(test))
            {
                return true;
            }

            for (var i = 0; i < this.Count; i++)
            {
                if (StringComparer.OrdinalIgnoreCase.Equals(this[i], test))
                {
                    this.RemoveAt(i);
                    return true;
                }
            }

            return false;
        }
    }

    [Serializable]
    public class Unit : IUnit, INotifyPropertyChanged
    {
        /// <summary>
        /// Backs the synonym table. Reads and ContainsKey fall back to a case-insensitive key scan,
        /// but the setter and Add store under the exact key given. A read of a key that is missing
        /// in every casing throws KeyNotFoundException.
        /// </summary>
        private class CaseInsensitiveStringDictionary : Dictionary<string, string>
        {
            new public bool ContainsKey(string key)
            {
                return Keys.Where(x => StringComparer.OrdinalIgnoreCase.Equals(x, key)).Any();
            }

            new public string this[string key]
            {
                get
                {
                    if (base.ContainsKey(key))
                    {
                        return base[key];
                    }

                    foreach (var item in this.Keys)
                    {
                        if (StringComparer.OrdinalIgnoreCase.Equals(item, key))
                        {
                            return base[item];
                        }
                    }

                    throw new KeyNotFoundException(key);
                }
                set
                {
                    base[key] = value;
                }
            }
        }

        /// <summary>
        /// The unit text as entered. The item lists are derived from it only when a text
        /// constructor, setText or Renormalise runs; assigning ExternalRepresentation on its own
        /// does not re-parse.
        /// </summary>
        private string _externalRepresentation;
        /// <summary>
        /// Numerator items after initialise: trimmed, sorted, mapped to synonyms and with neutral
        /// words removed. The list is empty for neutral, annotation, empty or unparseable text.
        /// </summary>
        private List<string> _itemsOnTop;
        private List<string> _itemsOnBottom;
        /// <summary>
        /// Static and shared by every Unit, and filled by checkBaseSynonymsSet on first use. It
        /// maps plural time words to singular ones, e.g. "Years" to "year" through the
        /// case-insensitive read.
        /// </summary>
        private static Unit.CaseInsensitiveStringDictionary _unitSynonyms = new CaseInsensitiveStringDictionary();
        /// <summary>
        /// Static pairs of items that are merged into one item when both occur in the same list,
        /// e.g. kW and hour become kWh. The keys are list instances, so entries are only
        /// enumerated, never looked up.
        /// </summary>
        private static Dictionary<List<string>, string> _multiPartSynonyms = new Dictionary<List<string>, string>();
        /// <summary>
        /// convertPER looks for this after calling ToUpper, so "per" in any case is found; its five
        /// characters are skipped when the denominator is taken.
        /// </summary>
        private const string _perText = " PER ";
        private const string _flagUnit = "FLAG";
        private const string _factorUnit = "FACTOR";
        private const string _ratioUnit = "RATIO";
        private const string _indexUnit = "INDEX";
        public const string TimeUnitPeriod = "PERIOD";
        public const string DateUnitText = "DATE";
        private const string _SMUText = "SMU";
        private const string _percentUnit = "%";

        public event PropertyChangedEventHandler PropertyChanged;


        /// <summary>
        /// True when the text is null or empty. This includes match-anything and Unknown units, as
        /// well as units whose text failed to parse in setText.
        /// </summary>
        [JsonIgnore()]
        public bool IsEmpty
        {
            get
            {
                return string.IsNullOrEmpty(_externalRepresentation);
            }

        }

        /// <summary>
        /// Only the text is carried over. The item lists are parsed from it again, and
        /// match-anything, unknown, the cached number format, NumberFormatOverride and
        /// InsertRowTotal start from their defaults.
        /// </summary>
        public IUnit Clone()
        {
            return new Unit(ExternalRepresentation);

        }

        /// <summary>
        /// Percent units count as ratios even though they have no denominator items.
        /// </summary>
        [JsonIgnore()]
        public bool IsRatio
        {
            get
            {
                if (IsPercent)
                { return true; }

                return _itemsOnBottom != null && _itemsOnBottom.Any();
            }
        }

        /// <summary>
        /// An exact, case-sensitive comparison of the whole text, whereas ContainsSMU checks the
        /// individual items.
        /// </summary>
        [JsonIgnore()]
        public bool IsSMU
        {
            get
            {
                return _externalRepresentation == _SMUText;
            }
        }

        /// <summary>
        /// Does not use this instance. It is the same as new Unit(text), so the text is parsed from
        /// scratch.
        /// </summary>
        public IUnit MakeNew(string ExternalRepresentation)
        {
            return new Unit(ExternalRepresentation);
        }


        /// <summary>
        /// The first read caches the format derived from the unit, and later reads return that
        /// cache, so the format does not follow later changes to the text. Assigning a value
        /// replaces the cache.
        /// </summary>
        public NamedNumberFormat DefaultNumberFormat
        {
            get
            {
                if (!_manuallySetNumberFormat.HasValue)
                {
                    _manuallySetNumberFormat = defaultManuallySetFormat();
                }

                return _manuallySetNumberFormat.GetValueOrDefault();
            }

            set
            {
                _manuallySetNumberFormat = value;
            }
        }


        /// <summary>
        /// The checks run in a fixed priority order: currency, then factor, date and percent. A
        /// text of "ratio" therefore gets Factor, and a text matching none of them gets
        /// DefaultFormat.
        /// </summary>
        private NamedNumberFormat defaultManuallySetFormat()
        {
            if (IsCurrency)
            {
                return NamedNumberFormat.Currency;
            }
            else if (IsFactor)
            {
                return NamedNumberFormat.Factor;
            }
            else if (IsDate)
            {
                return NamedNumberFormat.Date;
            }
            else if (IsPercent)
            {
                return NamedNumberFormat.Percent;
            }
            else
            {
                return NamedNumberFormat.DefaultFormat;
            }
        }


        [JsonIgnore()]
        public bool IsPercent
        {
            get
            {
                // True for texts beginning with "%", such as "%" or "% of sales", but false for
                // texts beginning with "%%".
                return !string.IsNullOrEmpty(_externalRepresentation) && _externalRepresentation.StartsWith(_percentUnit) && !_externalRepresentation.StartsWith("%%");
            }
        }

        /// <summary>
        /// Null until DefaultNumberFormat is first read or set.
        /// </summary>
        private NamedNumberFormat? _manuallySetNumberFormat = null;

        public string NumberFormatOverride { get; set; }

        /// <summary>
        /// A trimmed, case-insensitive match of the whole text, so " check " counts. A check unit
        /// also reports MatchAnything.
        /// </summary>
        [JsonIgnore()]
        public bool IsCheck
        {
            get
            {
                if (string.IsNullOrEmpty(_externalRepresentation))
                {
                    return false;
                }

                return _externalRepresentation.ToUpperInvariant().Trim() == "CHECK";
            }
        }

        [JsonIgnore()]
        public bool IsAlert
        {
            get
            {
                if (string.IsNullOrEmpty(_externalRepresentation))
                {
                    return false;
                }

                return _externalRepresentation.ToUpperInvariant().Trim() == "ALERT";
            }
        }



        /// <summary>
        /// Compares the whole untrimmed text, in upper case, with FACTOR, RATIO and INDEX. Unlike
        /// IsCheck, it therefore does not count " factor " when surrounded by spaces.
        /// </summary>
        [JsonIgnore()]
        public bool IsFactor
        {
            get
            {
                if (string.IsNullOrEmpty(_externalRepresentation))
                {
                    return false;
                }
                else
                {
                    switch (_externalRepresentation.ToUpper())
                    {
                        case _factorUnit:
                            {
                                return true;
                            }

                        case _ratioUnit:
                            {
                                return true;
                            }

                        case _indexUnit:
                            {
                                return true;
                            }

                    }
                }

                return false;
            }

        }

        [JsonIgnore()]
        public bool IsFlag
        {
            get
            {
                if (string.IsNullOrEmpty(_externalRepresentation))
                {
                    return false;
                }
                else
                {
                    return _externalRepresentation.ToUpper() == _flagUnit;
                }
            }
        }

        /// <summary>
        /// Compares the two texts exactly, case included, with null treated as empty. A project
        /// with no default unit never matches.
        /// </summary>
        public bool IsDefaultUnit(IProject Project)
        {
            if (Project.DefaultUnit == null)
            {
                return false;
            }

            return (ExternalRepresentation ?? "") == (Project.DefaultUnit.ExternalRepresentation ?? "");
        }

        /// <summary>
        /// Maps a time node's step to a unit such as "Month". With no node the unit is "Year", and
        /// a step outside the listed cases throws ArgumentOutOfRangeException. The result is built
        /// through the text constructor, so it is parsed like user input.
        /// </summary>
        static public IUnit TimeUnits(ITimeNode tNode)
        {
            if (tNode == null)
            {
                return new Unit("Year");
            }

            string LocalLowerCase;

            switch (tNode.TimeStep)
            {
                default:
                    throw new ArgumentOutOfRangeException();

                case timeStep.Minute:
                    {
                        LocalLowerCase = "Minute";
                        break;
                    }

                case timeStep.Hour:
                    {
                        LocalLowerCase = "Hour";
                        break;
                    }

                case timeStep.Day:
                    {
                        LocalLowerCase = "Day";
                        break;
                    }

                case timeStep.Week:
                    {
                        LocalLowerCase = "Week";
                        break;
                    }

                case timeStep.Month:
                    {
                        LocalLowerCase = "Month";
                        break;
                    }

                case timeStep.Quarter:
                    {
                        LocalLowerCase = "Quarter";
                        break;
                    }

                case timeStep.SemiAnnual:
                    {
                        LocalLowerCase = "SemiAnnual";
                        break;
                    }

                case timeStep.Year:
                    {
                        LocalLowerCase = "Year";

                        break;
                    }
            }


            return new Unit(LocalLowerCase);
        }

        /// <summary>
        /// Returns null when the text, after "per" is rewritten as "/", has parser errors.
        /// Otherwise it returns a unit that parses the rewritten text but keeps the original as its
        /// text, so "kg per year" is checked as "kg/year" and still displays as "kg per year".
        /// </summary>
        public static Unit ValidateUnitsNew(string newUnitText)
        {
            string unitText = convertPER(newUnitText);
            if (Units.ParserCache.ParserTreeFor(unitText).Errors.Count == 0)
            {
                return new Unit(unitText, newUnitText);
            }

            return null;
        }

        /// <summary>
        /// Defaults to true; only the property itself is shown here.
        /// </summary>
        public bool InsertRowTotal { get; set; } = true;
        public bool IgnoreWhenDeterminingExpectedUnits { get; set; }

        /// <summary>
        /// Builds a unit with empty text and empty lists. With true it matches any unit in
        /// Equivalent and absorbs other units in arithmetic; with false it is just an empty unit.
        /// </summary>
        public Unit(bool matchAnything)
        {
            _matchAnything = matchAnything;

            initialise(new List<string>(), new List<string>());
            ExternalRepresentation = "";
        }

        private bool _unknown;

        /// <summary>
        /// A match-anything unit that is also flagged unknown. Multiply keeps the flag whenever
        /// either operand carries it.
        /// </summary>
        public static Unit Unknown()
        {
            return new Unit(true) { _unknown = true };
        }

        [JsonIgnore()]
        public bool IsUnknown
        {
            get
            {
                return _unknown;
            }
        }

        private bool _matchAnything;

        /// <summary>
        /// Also true for a CHECK unit, whatever the field holds.
        /// </summary>
        public bool MatchAnything
        {
            get
            {
                if (this.IsCheck)
                {
                    return true;
                }

                return _matchAnything;
            }
        }

        /// <summary>
        /// An empty unit with empty text and lists that is not match-anything, so IsEmpty is true
        /// and IsDimensionless is false.
        /// </summary>
        public Unit()
        {
            initialise(new List<string>(), new List<string>());
            ExternalRepresentation = "";
        }

        /// <summary>
        /// Throws on null lists. The text is built from the lists as passed, before initialise
        /// normalises the items, so ["hours"] gives the text "hours" while ItemsOnTop holds "hour".
        /// The field is written directly, so no PropertyChanged event is raised.
        /// </summary>
        public Unit(List<string> ItemsOnTop, List<string> ItemsOnBottom)
        {
            if (ItemsOnTop == null)
            {
                throw new ArgumentNullException("ItemsOnTop");
            }

            if (ItemsOnBottom == null)
            {
                throw new ArgumentNullException("ItemsOnBottom");
            }

            initialise(ItemsOnTop, ItemsOnBottom);
            _externalRepresentation = convertUnitListsToString(ItemsOnTop, ItemsOnBottom);
        }

        /// <summary>
        /// When either list is missing or the text is an annotation, the lists are rebuilt from the
        /// text through setText and then normalised again; otherwise the stored lists are
        /// normalised. In both cases the stored text is written back afterwards, so it survives
        /// even when setText cleared it because the text failed to parse.
        /// </summary>
        [JsonConstructor()]
        public Unit(string ExternalRepresentation, List<string> ItemsOnTop, List<string> ItemsOnBottom)
        {
            if (ItemsOnTop == null || ItemsOnBottom == null || NeutralUnitWords.IsAnnotation(ExternalRepresentation))
            {
                setText(ExternalRepresentation);
                initialise(_itemsOnTop, _itemsOnBottom);
            }
            else
            {
                initialise(ItemsOnTop, ItemsOnBottom);
            }

            _externalRepresentation = ExternalRepresentation;
        }

        /// <summary>
        /// Never returns null. A stored text of exactly "DATE" is returned as "date"; any other
        /// text is returned as stored.
        /// </summary>
        public string ExternalRepresentation
        {
            get
            {
                if (_externalRepresentation == null)
                {
                    return "";
                }

                if (_externalRepresentation == DateUnitText)
                {
                    return "date";
                }

                return _externalRepresentation;
            }

            set
            {
                // Compares references, not contents, so assigning an equal string that is a
                // different instance still raises PropertyChanged. Setting the text does not
                // re-parse the item lists.
                if (((object)_externalRepresentation != (object)value))
                {
                    _externalRepresentation = value;
                    PropertyChangedEventArgs args = new PropertyChangedEventArgs("ExternalRepresentation");
                    PropertyChanged?.Invoke(this, args);
                }
            }

        }

        /// <summary>
        /// UnitClassGenerator turns the parse tree into numerator and denominator lists, which
        /// initialise then normalises.
        /// </summary>
        private void createFromParseTree(Units.ParseTree unitparsetree)
        {
            UnitClassGenerator AssignUnit = new UnitClassGenerator(unitparsetree);
            initialise(AssignUnit.Top, AssignUnit.Bottom);
        }

        /// <summary>
        /// Parses the text; setText describes what happens with neutral, empty and unparseable
        /// input.
        /// </summary>
        public Unit(string UnitText)
        {
            setText(UnitText);
        }

        /// <summary>
        /// UnitText is parsed after "per" is rewritten, while ExternalText becomes the displayed
        /// text, so the two can differ.
        /// </summary>
        public Unit(string UnitText, string ExternalText)
        {
            setText(convertPER(UnitText), ExternalText);
        }

        private void setText(string text)
        {
            setText(convertPER(text), text);
        }

        /// <summary>
        /// Rebuilds both lists from the stored text, replacing any items that were changed directly
        /// through ItemsOnTop or ItemsOnBottom.
        /// </summary>
        public void Renormalise()
        {
            string InputString = _externalRepresentation;

            setText(convertPER(InputString), InputString);
        }

        /// <summary>
        /// The displayed text is assigned first, which raises PropertyChanged. An empty parse text,
        /// or an external text that NeutralUnitWords treats as neutral (such as "factor", "growth
        /// factor" or "(boolean 0 or 1)"), leaves both lists empty without parsing, which makes the
        /// unit dimensionless.
        /// </summary>
        private void setText(string internalText, string externalText)
        {
            ExternalRepresentation = externalText;

            if (String.IsNullOrEmpty(internalText) || NeutralUnitWords.IsNeutralText(externalText))
            {
                _itemsOnTop = new List<string>();
                _itemsOnBottom = new List<string>();
                return;
            }

            // Any remaining upper-case " PER " is turned into "/" before the text goes to
            // Units.ParserCache.
            var parser = Units.ParserCache.ParserTreeFor(internalText.Trim().Replace(_perText, "/"));

            // Text that does not parse is reported through telemetry and leaves an empty unit.
            // Both lists and the stored text are cleared, and the text is cleared through the
            // field, so no second PropertyChanged event is raised.
            if (parser.Errors.Any())
            {
                Telemetry.SubmitIssue("Could not parse the unit text " + internalText);
                _itemsOnBottom = new List<string>();
                _itemsOnTop = new List<string>();
                _externalRepresentation = "";
            }
            else
            {
                createFromParseTree(parser);
            }
        }

        /// <summary>
        /// Rewrites the first "per" (in any case) as "/". Example: "kg per year" finds " PER " at
        /// index 2 of "KG PER YEAR", keeps "kg" and returns "kg/year"; text without "per" is
        /// returned unchanged, and null or empty text gives "".
        /// </summary>
        private static string convertPER(string pUnitText)
        {
            if (String.IsNullOrEmpty(pUnitText))
            {
                return "";
            }

            int Pos = pUnitText.ToUpper().IndexOf(_perText);
            if (Pos == -1)
            {
                return pUnitText;
            }
            else
            {
                string num = Strings.Left(pUnitText, Pos);
                // Strings.Mid is 1-based, so Pos + 6 starts just after the five characters of "
                // PER ".
                string den = Strings.Mid(pUnitText, Pos + 6);
                // This Replace is case-sensitive, so only later occurrences written as " PER "
                // become "*": "kg PER head PER year" gives "kg/head*year".
                den = den.Replace(_perText, "*");
                return num + "/" + den;
            }
        }

        /// <summary>
        /// Trimmed copies of both lists are made, so the caller's lists are not kept by this unit.
        /// </summary>
        private void initialise(List<string> numerator, List<string> denominator)
        {
            _itemsOnTop = new List<string>();
            foreach (string UnitItem in numerator)
            {
                _itemsOnTop.Add(UnitItem.Trim());
            }

            _itemsOnBottom = new List<string>();
            foreach (string UnitItem in denominator)
            {
                _itemsOnBottom.Add(UnitItem.Trim());
            }

            // Sorting makes item order independent of how the unit was written, so "m * kg" and
            // "kg * m" give the same lists. Equivalent needs this because it compares items
            // position by position.
            _itemsOnBottom.Sort();
            _itemsOnTop.Sort();

            // Synonym handling runs after sorting, so a merged item such as "kWh" is appended at
            // the end and may sit out of sorted order.
            checkForSynonyms();
        }

        private void checkForSynonyms()
        {
            checkBaseSynonymsSet();
            _itemsOnTop = checkSynonyms(_itemsOnTop);
            _itemsOnBottom = checkSynonyms(_itemsOnBottom);
        }

        /// <summary>
        /// Fills each of the two static tables only when it is empty, so the entries are added once
        /// and shared by all units.
        /// </summary>
        private static void checkBaseSynonymsSet()
        {
            if (_unitSynonyms.Count == 0)
            {
                _unitSynonyms.Add("years", "year");
                _unitSynonyms.Add("days", "day");
                _unitSynonyms.Add("months", "month");
                _unitSynonyms.Add("quarters", "quarter");
                _unitSynonyms.Add("weeks", "week");
                _unitSynonyms.Add("periods", "period");
                _unitSynonyms.Add("hours", "hour");
            }

            if (_multiPartSynonyms.Count == 0)
            {
                var source = new List<string>() { "kW", "hour" };
                _multiPartSynonyms.Add(source, "kWh");

                source = new List<string>() { "MW", "hour" };
                _multiPartSynonyms.Add(source, "MWh");
            }
        }

        /// <summary>
        /// Returns the same list instance when it is null or empty, and a new list otherwise.
        /// Neutral tokens such as "1", "factor" or "%" are dropped, so "1/year" keeps only "year"
        /// in its denominator; other items are replaced by their synonym when one exists.
        /// </summary>
        private static List<string> checkSynonyms(List<string> listToCheck)
        {
            List<string> returnList = new List<string>();
            if (listToCheck == null || !listToCheck.Any())
            {
                return listToCheck;
            }

            string LocalLowerCase;
            int i = 0;
            for (; i < listToCheck.Count; i++)
            {
                LocalLowerCase = listToCheck[i].Trim();
                // The neutral and synonym checks use the trimmed item.
                if (!NeutralUnitWords.IsNeutralToken(LocalLowerCase))
                {
                    if (HasSynonym(LocalLowerCase))
                    {
                        returnList.Add(SynonymOf(LocalLowerCase));
                    }
                    else
                    {
                        // Items without a synonym are kept as given, not in the trimmed form used
                        // for the checks.
                        returnList.Add(listToCheck[i]);
                    }
                }
            }


            //naive implementation at the moment
            foreach (var item in _multiPartSynonyms)
            {
                // For each multi-part synonym whose parts all occur, the matched items are blanked
                // and the combined item is appended. Example: ["hours", "kW"] first becomes
                // ["hour", "kW"], then both are blanked and "kWh" is added, giving ["kWh"].
                // Blanked items cannot match a later entry.
                List<int> tpos = findMultiPart(returnList, item.Key);
                if (tpos != null)
                {
                    foreach (int pos in tpos)
                    {
                        if (pos >= 0 && pos < returnList.Count)
                        {
                            returnList[pos] = "";
                        }
                    }

                    returnList.Add(item.Value);
                }
            }

            // Removes the blanked slots.
            return returnList.Where(x => !string.IsNullOrEmpty(x)).ToList();
        }

        /// <summary>
        /// Returns, in part order, the index of the first case-insensitive match for each part. It
        /// returns null when the list is shorter than the parts or when any part is missing.
        /// </summary>
        private static List<int> findMultiPart(List<string> existingUnits, List<string> multiPart)
        {
            List<int> results = new List<int>();
            if (existingUnits.Count < multiPart.Count)
            {
                return null;
            }

            foreach (var item in multiPart)
            {
                int index = existingUnits.FindIndex(x => StringComparer.OrdinalIgnoreCase.Equals(x, item));
                if (index >= 0)
                {
                    results.Add(index);
                }
                else
                {
                    return null;
                }
            }

            return results;
        }

        /// <summary>
        /// Throws InvalidOperationException when there is no synonym, so callers test HasSynonym
        /// first. The lookup ignores case.
        /// </summary>
        public static string SynonymOf(string UnitName)
        {
            if (!HasSynonym(UnitName))
            {
                throw new InvalidOperationException();
            }

            return _unitSynonyms[UnitName];
        }

        /// <summary>
        /// A linear, case-insensitive scan of the keys, matching the dictionary's own
        /// case-insensitive read.
        /// </summary>
        public static bool HasSynonym(string UnitName)
        {
            StringComparer compareme = StringComparer.OrdinalIgnoreCase;
            foreach (var item in _unitSynonyms)
            {
                if (compareme.Compare(item.Key, UnitName) == 0)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns the internal list itself, so changes made through it alter this unit without
        /// updating its text.
        /// </summary>
        public List<string> ItemsOnTop
        {
            get
            {
                return _itemsOnTop;
            }
        }

        [JsonIgnore()]
        public string ItemsOnBottomAsText
        {
            get
            {
                // Each item is preceded by a space, so ["head", "year"] gives " head year" with a
                // leading space, and no items give "".
                string returnText = "";
                if (_itemsOnBottom != null)
                {
                    foreach (var item in _itemsOnBottom)
                    {
                        returnText = returnText + " " + item;
                    }
                }

                return returnText;
            }
        }

        public List<string> ItemsOnBottom
        {
            get
            {
                return _itemsOnBottom;
            }
        }

        [JsonIgnore()]
        public bool IsDate
        {
            get
            {
                // Only a single numerator item with no denominator can be a date; whether that
                // item's text is a date is decided by CultureHelper using the current culture.
                return (_itemsOnTop.Count == 1 && _itemsOnBottom.Count == 0 && CultureHelper.IsDateText(_itemsOnTop.First(), CultureInfo.CurrentCulture, true));
            }
        }

        public bool IsCurrency
        {
            get
            {
                // Decided by StyleApplier from the displayed text, not from the items.
                return StyleApplier.IsCurrencyUnit(this.ExternalRepresentation);
            }
        }

        public bool ContainsSMU
        {
            get
            {
                // An exact, case-sensitive item match for "SMU" in either list.
                if (_itemsOnTop != null && _itemsOnTop.Contains(_SMUText))
                {
                    {
                        return true;
                    }
                }

                if (_itemsOnBottom != null && _itemsOnBottom.Contains(_SMUText))
                {
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        [JsonIgnore()]
        public bool IsDimensionless
        {
            get
            {
                // Match-anything units and units with empty text are never dimensionless. A
                // neutral text such as "factor" has non-empty text but no items, so it counts as
                // dimensionless.
                if (_matchAnything || this.IsEmpty)
                {
                    return false;
                }

                return (_itemsOnTop == null || _itemsOnTop.Count == 0) && (_itemsOnBottom == null || _itemsOnBottom.Count == 0);
            }
        }

        /// <summary>
        /// Replaces the "SMU" items in place and every "SMU" occurrence in the stored text. The
        /// field is written directly, so no PropertyChanged event is raised. Nothing changes when
        /// no item is exactly "SMU".
        /// </summary>
        public void ReplaceSMU(string newStandardUnitText)
        {
            if (this.ContainsSMU)
            {
                replaceSMUText(_itemsOnTop, newStandardUnitText);
                replaceSMUText(_itemsOnBottom, newStandardUnitText);
                _externalRepresentation = _externalRepresentation.Replace(_SMUText, newStandardUnitText);
            }
        }

        private static void replaceSMUText(List<string> pItems, string newStandardUnitText)
        {
            for (int i = 0, loopTo = pItems.Count - 1; i <= loopTo; i++)
            {
                if ((pItems[i] ?? "") == _SMUText)
                {
                    pItems[i] = newStandardUnitText;
                }
            }
        }

        public IUnit Multiply(IUnit value2)
        {
            // A null operand returns this instance itself, not a copy.
            if (value2 == null)
            {
                return this;
            }

            if (this.IsDimensionless && value2.IsDimensionless)
            {
                return this;
            }

            // Match-anything absorbs the other operand: anything times anything, or anything times
            // dimensionless, matches anything again. The result is Unknown when this unit or an
            // operand Unit is unknown, and a plain match-anything unit otherwise.
            if ((this.MatchAnything && value2.MatchAnything) || (this.MatchAnything && value2.IsDimensionless) ||
                (value2.MatchAnything && this.IsDimensionless))
                {
                if (!_unknown)
                {
                    if (!(value2 is Unit temp) || temp._unknown == false)
                    {
                        return new Unit(true);
                    }
                }

                return Unknown();
            }

            // Case-insensitive lists make the cancellation below treat "Year" and "year" as the
            // same item.
            CaseInsensitiveList returnBottom = new CaseInsensitiveList();

            CaseInsensitiveList top = new CaseInsensitiveList();
            CaseInsensitiveList bottom = new CaseInsensitiveList();
            if (this._itemsOnTop != null)
            {
                top.AddRange(this._itemsOnTop);
            }

            if (value2 != null && value2.ItemsOnTop != null)
            {
                top.AddRange(value2.ItemsOnTop);
            }

            if (this._itemsOnBottom != null)
            {
                bottom.AddRange(this._itemsOnBottom);
            }

            if (value2 != null && value2.ItemsOnBottom != null)
            {
                bottom.AddRange(value2.ItemsOnBottom);
            }

            // A top item still holding a "/" is split at its first slash: "kg/year" leaves "kg" on
            // top and moves "year" to the bottom. Strings.InStr is 1-based, hence pos + 1 and pos
            // - 1.
            if (top.Count > 0)
            {
                string temp;
                for (int i = 0, loopTo = top.Count - 1; i <= loopTo; i++)
                {
                    temp = top[i];
                    if (temp.Contains("/"))
                    {
                        int pos = Strings.InStr(temp, "/");
                        string str = Strings.Mid(temp, pos + 1).Trim();
                        bottom.Add(str);
                        top[i] = Strings.Left(temp, pos - 1).Trim();
                    }
                }
            }

            // Thousands suffixes are split off so that "000s" can cancel on its own: "£ 000s"
            // divided by "£" leaves "000s".
            top = separateOut000s(top);
            bottom = separateOut000s(bottom);

            // Walks the bottom from the end and removes one matching top item for each bottom
            // item; matched bottom items are marked and left out below. Example: kg/head times
            // head/year gives top [kg, head] and bottom [head, year]; "head" cancels and the
            // result is kg/year.
            bool[] cancelled = new bool[bottom.Count + 1];
            for (int i = bottom.Count - 1; i >= 0; i += -1)
            {
                string temp = bottom[i];
                if (top.Contains(temp))
                {
                    top.Remove(temp);
                    cancelled[i] = true;
                }
            }

            for (int i = 0, loopTo1 = bottom.Count - 1; i <= loopTo1; i++)
            {
                if (!cancelled[i])
                {
                    returnBottom.Add(bottom[i]);
                }
            }

            // Applied a second time with the lists swapped, so both sides are handled.
            UnitClassGenerator.checkForSingularPlural(ref top, ref returnBottom);
            UnitClassGenerator.checkForSingularPlural(ref returnBottom, ref top);
            // Any "000s" left after cancellation is rejoined to the item before it.
            top = reintegrate000s(top);
            returnBottom = reintegrate000s(returnBottom);
            // The constructor builds the text from these lists and normalises the items again.
            return new Unit(top, returnBottom);
        }

        /// <summary>
        /// Walks from the end and joins each "000s" (in any case) that has an item before it onto
        /// that item, so ["dollars", "000s"] becomes ["dollars 000s"]. A "000s" at index 0 stays on
        /// its own.
        /// </summary>
        private CaseInsensitiveList reintegrate000s(CaseInsensitiveList top)
        {
            if (top.Any())
            {
                for (int i = top.Count - 1; i >= 1; i += -1)
                {
                    if (top[i].ToUpperInvariant() == "000S")
                    {
                        string temp = top[i - 1] + " 000s";
                        top.RemoveAt(i);
                        top[i - 1] = temp;
                    }
                }
            }
            return top;
        }

        /// <summary>
        /// Items ending in " 000s" (in any case) are removed and re-added at the end as the base
        /// item and "000s". Walking backwards keeps the indices still to be visited valid and skips
        /// the appended pieces. Example: ["dollars 000s", "head"] becomes ["head", "dollars",
        /// "000s"].
        /// </summary>
        private CaseInsensitiveList separateOut000s(CaseInsensitiveList top)
        {
            if (top.Any())
            {
                string temp;
                for (int i = top.Count - 1; i >= 0; i += -1)
                {
                    temp = top[i];
                    if (temp.ToUpperInvariant().EndsWith(" 000S"))
                    {
                        string newTemp = Strings.Left(temp, temp.Length - 5);
                        top.RemoveAt(i);
                        top.Add(newTemp);
                        top.Add("000s");
                    }
                }
            }
            return top;
        }

        /// <summary>
        /// Division is multiplication by the inverse, made by swapping the operand's lists: kg
        /// divided by year multiplies kg by a unit with "year" on the bottom, giving kg/year. A
        /// match-anything divisor is multiplied as it is, and a null divisor, or two dimensionless
        /// units, returns this instance.
        /// </summary>
        public IUnit DivideBy(IUnit value2)
        {
            if (value2 == null || (this.IsDimensionless && value2.IsDimensionless))
            {
                return this;
            }

            if (value2.MatchAnything)
            {
                return Multiply(value2);
            }
            else
            {
                Unit div = new Unit(value2.ItemsOnBottom, value2.ItemsOnTop);
                return Multiply(div);
            }
        }

        /// <summary>
        /// A null unit is equivalent only to a unit with empty text, and match-anything on either
        /// side is always equivalent. Otherwise year, month, quarter and period items (singular or
        /// plural) are ignored and the rest compared position by position ignoring case, so
        /// "kg/year" is equivalent to "kg/month" and to "kg", but "kg/day" is not.
        /// </summary>
        public bool Equivalent(IUnit unit2)
        {
            if (unit2 == null)
            {
                return string.IsNullOrEmpty(ExternalRepresentation);
            }

            if (MatchAnything || unit2.MatchAnything)
            {
                return true;
            }

            List<string> top1 = removeTime(this._itemsOnTop);
            List<string> top2 = removeTime(unit2.ItemsOnTop);

            List<string> bottom1 = removeTime(this._itemsOnBottom);
            List<string> bottom2 = removeTime(unit2.ItemsOnBottom);


            if (top1.Count != top2.Count || bottom1.Count != bottom2.Count)
            {
                return false;
            }

            if (top1.Count > 0)
            {
                for (int i = 0, loopTo = top1.Count - 1; i <= loopTo; i++)
                {
                    if ((top1[i].ToUpper() ?? "") != (top2[i].ToUpper() ?? ""))
                    {
                        return false;
                    }
                }
            }

            if (bottom1.Count > 0)
            {
                for (int i = 0, loopTo1 = bottom1.Count - 1; i <= loopTo1; i++)
                {
                    if ((bottom1[i].ToUpper() ?? "") != (bottom2[i].ToUpper() ?? ""))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Returns a new list without the time items listed below; day, week, hour and minute items
        /// are kept. Equivalent uses it for both lists.
        /// </summary>
        private static List<string> removeTime(List<string> itemsOnTop)
        {
            List<string> returnItemsOnTop = new List<string>();
            {
                string item;
                int i = 0;
                int loopTo = itemsOnTop.Count - 1;
                for (; i <= loopTo; i++)
                {
                    item = itemsOnTop[i];
                    switch (item.ToUpper() ?? "")
                    {
                        case "YEAR":
                        case "YEARS":
                        case "MONTH":
                        case "MONTHS":
                        case TimeUnitPeriod:
                        case "QUARTER":
                        case "PERIODS":
                        case "QUARTERS":
                            {
                                break;
                                // leave out
                            }

                        default:
                            {
                                returnItemsOnTop.Add(item);
                                break;
                            }
                    }
                }
            }

            return returnItemsOnTop;
        }

        /// <summary>
        /// Prefers text rebuilt from the items. When there are none, a normal unit falls back to
        /// its stored text, so "factor" shows as "factor", while a match-anything unit gives "".
        /// </summary>
        public override string ToString()
        {
            var returnString = convertUnitListsToString(_itemsOnTop, _itemsOnBottom);
            if (String.IsNullOrEmpty(returnString) && !_matchAnything)
            {
                {
                    return ExternalRepresentation;
                }
            }

            return returnString;
        }

        /// <summary>
        /// Example: top [kg] and bottom [head, year] give "kg/head * year"; a bottom of [year]
        /// alone gives "1/year"; two empty lists give "".
        /// </summary>
        private string convertUnitListsToString(List<string> top, List<string> bottom)
        {
            if (top == null || top.Count == 0)
            {
                if (bottom == null || bottom.Count == 0)
                {
                    return "";
                }
                else
                {
                    return "1/" + concatItems(bottom);
                }
            }
            else
            {
                if (bottom == null || bottom.Count == 0)
                {
                    return concatItems(top);
                }
                else
                {
                    return concatItems(top) + "/" + concatItems(bottom);
                }
            }
        }

        private string concatItems(List<string> itemList)
        {
            string returnString = "";
            for (int i = 0, loopTo = itemList.Count - 1; i <= loopTo; i++)
            {
                returnString += itemList[i];
                if (i < itemList.Count - 1)
                {
                    returnString += " * ";
                }
            }

            return returnString;
        }

        /// <summary>
        /// Uses the displayed text, where a stored "DATE" reads as "date" and still matches below.
        /// </summary>
        internal static bool BuiltInUnit(IUnit tUnit)
        {
            return BuiltInUnit(tUnit.ExternalRepresentation);
        }

        /// <summary>
        /// A case-insensitive match of the whole text against DATE, FLAG, YEAR, MONTH, QUARTER, DAY
        /// and "%"; plurals such as "years" do not match.
        /// </summary>
        internal static bool BuiltInUnit(string tUnit)
        {
            switch (tUnit.ToUpper() ?? "")
            {
                case DateUnitText:
                case _flagUnit:
                case "YEAR":
                case "MONTH":
                case "QUARTER":
                case "DAY":
                case "%":
                    {
                        return true;
                    }

                default:
                    {
                        return false;
                    }
            }
        }
    }
}
