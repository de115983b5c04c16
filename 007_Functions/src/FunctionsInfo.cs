/*
 * Builds and serves a lazily created, case-insensitive table of the formula functions the program
 * recognises. Each entry is a FunctionInfo holding the function's display name, allowed argument
 * count range, syntax help text, parse category and optional help link. FunctionsInfo keeps one
 * static SortedDictionary keyed by the upper-cased name. The first call to FunctionDetails,
 * FunctionDetailsForAutoComplete or the Functions property fills it through populateFunctionList,
 * and later calls reuse it. Entries go in through four addFunction overloads, which either take an
 * explicit maximum or leave it at int.MaxValue to mean any number of arguments. Lookups hand back
 * the shared FunctionInfo objects, or null for an unknown name.
 */
using System.Collections.Generic;
namespace Functions
{
/// <summary>
/// Describes one function: its name, how many arguments it accepts, its help text and how the
/// parser should treat it. Only this assembly can construct one, so every instance comes from the
/// FunctionsInfo table and its values are fixed there.
/// </summary>
public class FunctionInfo
{
    /// <summary>
    /// Keeps the name exactly as it was registered. The dictionary key is the upper-cased copy, so
    /// a mixed-case name keeps its casing here while its key does not.
    /// </summary>
    public string Name { get; private set; }
    /// <summary>
    /// Fewest arguments allowed. Zero is used for functions such as PI, NA and RECURSE that can be
    /// called with empty brackets.
    /// </summary>
    public int MinArgs { get; private set; }
    /// <summary>
    /// Most arguments allowed. It equals MinArgs for fixed-arity functions, for example 1 and 1 for
    /// ABS. It holds int.MaxValue when there is no upper limit.
    /// </summary>
    public int MaxArgs { get; private set; }
    /// <summary>
    /// Human-readable call pattern, usually followed by a short description. Callers show it as
    /// help; nothing in this code parses it.
    /// </summary>
    public string SyntaxHelp { get; private set; }
    /// <summary>
    /// Tells the parser which handling route the function needs. The table uses every value of
    /// FunctionParseType at least once.
    /// </summary>
    public FunctionParseType ParseType { get; private set; }
    /// <summary>
    /// Derived rather than stored, so it follows MaxArgs. AND is registered with a minimum of 2 and
    /// no maximum, so MaxArgs is int.MaxValue and this returns true. IF is registered as 2 to 3, so
    /// it returns false. Passing int.MaxValue explicitly to the bounded constructor would also
    /// count as unlimited.
    /// </summary>
    public bool UnlimitedArgs { get { return MaxArgs == int.MaxValue; } }
    /// <summary>
    /// Unlike the other properties, this has a public setter, so code outside the class can replace
    /// a link after the table is built. The registration helpers store an empty string, not null,
    /// when no link is given.
    /// </summary>
    public string HelpURL { get; set; }
    /// <summary>
    /// Bounded form, used when the function has a known maximum. The caller must supply minArgs no
    /// greater than maxArgs; the values are stored without any check.
    /// </summary>
    internal FunctionInfo(string name, int minArgs, int maxArgs, string syntaxHelp, FunctionParseType parseType, string helpURL)
    {
        Name = name;
        MinArgs = minArgs;
        MaxArgs = maxArgs;
        SyntaxHelp = syntaxHelp;
        ParseType = parseType;
        HelpURL = helpURL;
    }
    /// <summary>
    /// Open-ended form for functions that take any number of trailing arguments, such as SUM or
    /// CONCATENATE.
    /// </summary>
    internal FunctionInfo(string name, int minArgs, string syntaxHelp, FunctionParseType parseType, string helpURL)
    {
        Name = name;
        MinArgs = minArgs;
        // int.MaxValue is the sentinel that UnlimitedArgs tests for. Any code that compares an
        // argument count against MaxArgs therefore never rejects a long list for these functions.
        MaxArgs = int.MaxValue;
        SyntaxHelp = syntaxHelp;
        ParseType = parseType;
        HelpURL = helpURL;
    }
}
/// <summary>
/// Parse category for each function. Most entries are standard. The other values group functions
/// that take items, periods or arrays rather than plain values, such as the past-value family, the
/// evalover family and the lookup pair. Each registration picks exactly one value.
/// </summary>
public enum FunctionParseType
{
    standard,
    select,
    lookup,
    evalover,
    past,
    future,
    delay,
    primary,
    secondary,
    na,
    prev,
    beg,
    next,
    allfinal,
    pivotdata,
    lambda
}
/// <summary>
/// Static registry of every known function. All access goes through the three public members below,
/// and each of them makes sure the table exists first.
/// </summary>
public class FunctionsInfo
{
    /// <summary>
    /// Stays null until first use. It is then assigned once and kept for the life of the process.
    /// Keys are upper-cased names, so the SortedDictionary both removes case differences and keeps
    /// the entries ordered by key.
    /// </summary>
    private static SortedDictionary<string, FunctionInfo> _functions;
    /// <summary>
    /// Returns the FunctionInfo for a name, or null when the name is not registered. Callers must
    /// check for null before reading MinArgs or other members.
    /// </summary>
    public static FunctionInfo FunctionDetails(string fnName)
    {
        // Lazy initialisation. The first lookup pays for building the whole table, and later
        // lookups skip this branch.
        if (_functions == null)
        {
            populateFunctionList();
        }
        // Keys are stored upper-cased, so lookup is case-insensitive: "sum", "Sum" and "SUM" all
        // find the SUM entry. ToUpperInvariant is used on both sides, so keys and lookups agree
        // whatever the current culture. A null fnName throws rather than returning null.
        if (_functions.ContainsKey(fnName.ToUpperInvariant()))
        {
            // Upper-casing is repeated here so the indexer uses the same key that ContainsKey just
            // found. Names containing a dot, such as NORM.DIST, must be looked up with the dot
            // included.
            return _functions[fnName.ToUpperInvariant()];
        }
        // Unknown names, including an empty string, end up here rather than throwing.
        return null;
    }
    /// <summary>
    /// Supplies every registered function for suggestion lists. The table is built on first use, as
    /// in FunctionDetails.
    /// </summary>
    public static IEnumerable<FunctionInfo> FunctionDetailsForAutoComplete()
    {
        if (_functions == null)
        {
            populateFunctionList();
        }
        // Values of a SortedDictionary come back in key order, so the list is alphabetical by
        // upper-cased name under the default string comparer. It is a view over the live
        // dictionary, not a copy.
        return _functions.Values;
    }
    /// <summary>
    /// Exposes the dictionary itself rather than a copy. Anything a caller adds or removes through
    /// it is seen by every later lookup and by the autocomplete list.
    /// </summary>
    public static SortedDictionary<string, FunctionInfo> Functions
    {
        // Builds the table on first access, in the same way as the two methods above.
        get { if (_functions == null) { populateFunctionList(); } return _functions; }
    }
    /// <summary>
    /// Fills the table in one pass. Each name must be unique ignoring case, because
    /// SortedDictionary.Add throws on a repeated key. If that happens, the exception stops the fill
    /// partway and _functions is left assigned but incomplete, so later calls do not rebuild it.
    /// </summary>
    private static void populateFunctionList()
    {
        // The new dictionary is assigned before any entry is added, because the addFunction
        // helpers write straight into _functions.
        _functions = new SortedDictionary<string, FunctionInfo>();
        // GETPIVOTDATA needs at least 2 arguments and has no upper limit, so MaxArgs becomes
        // int.MaxValue.
        addFunction("GETPIVOTDATA", 2, "GETPIVOTDATA(<data field>,<pivot table>,<field 1>,<item 1>, ...)", FunctionParseType.pivotdata);
        // Uses the six-argument overload, so this entry gets a help link. Entries registered
        // without one get an empty HelpURL.
        addFunction("IF", 2, 3, "IF(<condition>, <value if true>, <value if false>)", FunctionParseType.standard, "https://support.microsoft.com/en-us/office/if-function-69aed7c9-4e8a-4755-a9bc-aa8bbff73be2");
        // With a minimum of 2 and no maximum, a call with one condition falls below MinArgs. A
        // call with any number of conditions from 2 upwards fits the range.
        addFunction("AND", 2, "AND(<condition 1>, <condition 2>, ...) - TRUE if all the conditions are TRUE", FunctionParseType.standard);
        addFunction("OR", 2, "OR(<condition 1>, <condition 2>, ...) - TRUE if any of the conditions are TRUE", FunctionParseType.standard);
        // Fixed-arity entries pass the same number as minimum and maximum. NOT therefore accepts
        // exactly one argument.
        addFunction("NOT", 1, 1, "NOT(<condition>) - TRUE if the condition is FALSE and vice versa", FunctionParseType.standard);
        addFunction("SECONDARYAXIS", 1, 1, "SECONDARYAXIS(<item>) - gets the values from the secondary axis version of this item)", FunctionParseType.secondary);
        addFunction("PRIMARYAXIS", 1, 1, "PRIMARYAXIS(<item>) - gets the values from the primary axis version of this item)", FunctionParseType.primary);
        addFunction("SWITCH", 2, "SWITCH(<value to switch on>, <value 1>, <result 1> <value 2>, <result 2>, ...) - match the value to switch on against the list of values, and return the corresponding result", FunctionParseType.standard);
        addFunction("CHOOSE", 2, "CHOOSE(<value to switch on>, <option 1>, <option 2>, ...) - pick one of a number of values, based on the first value", FunctionParseType.standard, "https://support.microsoft.com/en-us/office/choose-function-fc5c184f-cb62-4ec7-a46e-38653b98f5bc");
        addFunction("ABS", 1, 1, "ABS(<item>) - returns the absolute value, removing any negative sign", FunctionParseType.standard);
        addFunction("CEILING", 2, 2, "CEILING(<item>, <significance>) - rounds the item up to the nearest multiple of 'significance'", FunctionParseType.standard);
        addFunction("COMBIN", 1, 1, "COMBIN(<item>) - the number of combinations possible for the given value", FunctionParseType.standard);
        addFunction("EXP", 1, 1, "EXP(<item>) - the exponential function", FunctionParseType.standard);
        addFunction("LN", 1, 1, "LN(<item>) - the natural logarithm function", FunctionParseType.standard);
        addFunction("LOG", 1, 2, "LOG(<item>, <base>) - the log of the number to the specified base. If no base is given it is assumed to be base 10", FunctionParseType.standard);
        addFunction("LOG10", 1, 1, "LOG10(<item>) - the log to base 10 of the item", FunctionParseType.standard);
        addFunction("FLOOR", 2, 2, "FLOOR(<item>,<significance>) - rounds the item up to the nearest multiple of 'significance' ", FunctionParseType.standard);
        addFunction("INT", 1, 1, "INT(<item>) - removes any fractional part of the value", FunctionParseType.standard);
        addFunction("MOD", 2, 2, "MOD(<value>, <modulus>) - the Modulus function", FunctionParseType.standard);
        // A range of 0 to 0 means the function takes no arguments at all; the same holds for RAND
        // and NA.
        addFunction("PI", 0, 0, "PI() - the number pi (3.14159...)", FunctionParseType.standard);
        addFunction("SIN", 1, 1, "SIN(<angle>) - the sine of an angle given in radians", FunctionParseType.standard);
        addFunction("COS", 1, 1, "COS(<angle>) - the cosine of an angle given in radians", FunctionParseType.standard);
        addFunction("TAN", 1, 1, "TAN(<angle>) - the tangent of an angle given in radians", FunctionParseType.standard);
        addFunction("ASIN", 1, 1, "ASIN(<value>) - the arcsine (inverse sine) of a value between -1 and 1, in radians", FunctionParseType.standard);
        addFunction("ACOS", 1, 1, "ACOS(<value>) - the arccosine (inverse cosine) of a value between -1 and 1, in radians", FunctionParseType.standard);
        addFunction("ATAN", 1, 1, "ATAN(<value>) - the arctangent (inverse tangent) of a value, in radians", FunctionParseType.standard);

        addFunction("ISNUMBER", 1, 1, "ISNUMBER(<value>) - returns TRUE if the value is a number, FALSE otherwise", FunctionParseType.standard);
        addFunction("ISBLANK", 1, 1, "ISBLANK(<cell>) - returns TRUE if the cell is empty, FALSE otherwise", FunctionParseType.standard);
        addFunction("ISNA", 1, 1, "ISNA(<value>) - returns TRUE if the value is NA, FALSE otherwise", FunctionParseType.standard);
        addFunction("ISERR", 1, 1, "ISERR(<value>) - returns TRUE if the value is any error value except NA, FALSE otherwise", FunctionParseType.standard);
        addFunction("ISERROR", 1, 1, "ISERROR(<value>) - returns TRUE if the value is any error value, FALSE otherwise", FunctionParseType.standard);
        addFunction("MMULT", 2, 2, "MMULT(<array 1>, <array 2>) - performs a matrix multiplication. The two arrays must be the transpose of one another", FunctionParseType.standard);
        addFunction("POWER", 2, 2, "POWER(<value>, <exponent>) - raise a number to the given power", FunctionParseType.standard);
        addFunction("RAND", 0, 0, "RAND() - return a random number between 0 and 1", FunctionParseType.standard);
        addFunction("RANDBETWEEN", 2, 2, "RANDBETWEEN(<min value>, <max value>) - return a random number between two values", FunctionParseType.standard);
        //Lambda Functions
        addFunction("RECURSE", 0, "RECURSE(<arguments>) - applies a function to itself. Used only for creating Lambdas", FunctionParseType.lambda);
        // LAMBDA needs at least one argument and has no upper limit. Both lambda entries share the
        // lambda parse category.
        addFunction("LAMBDA", 1, "LAMBDA(<parameter list>,<function description>) - create a LAMBDA function to include in Excel", FunctionParseType.lambda, "https://support.microsoft.com/en-us/office/lambda-function-bd212d27-1cd1-4321-a34a-ccbf254b8b67");
        // MIN and MAX accept one or more values with no upper limit, so a single range argument is
        // enough.
        addFunction("MIN", 1, "MIN(<value 1>, <value 2>, ...) - returns the minimum of all the values)", FunctionParseType.standard);
        addFunction("MAX", 1, "MAX(<value 1>, <value 2>, ...) - returns the maximum of all the values)", FunctionParseType.standard);
        addFunction("SUMPRODUCT", 1, "SUMPRODUCT(<value 1>, <value 2>, ...) - multiplies each element of value1 and value2 and returns the total. Often used with ALLVALUES e.g. SUMPRODUCT(ALLVALUES([Some flag]), ALLVALUES([Cash flow])) returns the total cashflow on the dates that the flag applies", FunctionParseType.standard);
        addFunction("INDEX", 2, 4, "INDEX( <item>, <row number>, <column number>, <area number> ) - returns the value at the given location for the value", FunctionParseType.standard);
        addFunction("MATCH", 2, 3, "MATCH( lookup value, lookup array, match type) - looks in the given array for a value, and returns the position in the array", FunctionParseType.standard);
        addFunction("IFERROR", 2, 2, "IFERROR(<value>, <value if error>) - returns <value> unless that gives an error, in which case it returns <value if error>", FunctionParseType.standard);
        addFunction("IFNA", 2, 2, "IFNA(<value>, <value if error>) - returns <value> unless that gives a N/A (not available) error, in which case it returns <value if error>", FunctionParseType.standard);

        addFunction("ROUND", 2, 2, "ROUND(<value>, <decimal places>) - rounds the value to the given number of decimal places", FunctionParseType.standard);
        addFunction("ROUNDUP", 2, 2, "ROUNDUP(<value>,<number of digits>) - rounds the value up, away from zero, to the specified number of digits", FunctionParseType.standard);
        addFunction("ROUNDDOWN", 2, 2, "ROUNDDOWN(<value>,<number of digits>) - rounds the value down, towards zero, to the specified number of digits", FunctionParseType.standard);
        addFunction("NORMINV", 3, 3, "NORMINV(<probability>,<mean>,<standard deviation>)", FunctionParseType.standard);
        // The dot is part of the key, so NORM.DIST and NORMDIST are separate entries with the same
        // 4-argument range.
        addFunction("NORM.DIST", 4, 4, "NORM.DIST(<x>,<mean>, <standard deviation>,<cumulative>", FunctionParseType.standard);
        addFunction("NORMDIST", 4, 4, "NORMDIST(<x>,<mean>,<standard deviation>,<cumulative>) - the legacy form of NORM.DIST", FunctionParseType.standard);
        addFunction("SQRT", 1, 1, "SQRT(<value>) - the square root of the value", FunctionParseType.standard);
        addFunction("QUOTIENT", 2, 2, "QUOTIENT(<numerator>,<denominator>) - the integer portion of a division", FunctionParseType.standard);

        addFunction("CORREL", 2, 2, "CORREL(<values 1>,<values 2>) - the correlation coefficient of two value ranges", FunctionParseType.standard);
        addFunction("NORMSDIST", 1, 1, "NORMSDIST(<z>) - the standard normal cumulative distribution, the legacy form of NORM.S.DIST", FunctionParseType.standard);
        addFunction("NORM.S.INV", 1, 1, "NORM.S.INV(<probability>) - the inverse of the standard normal cumulative distribution", FunctionParseType.standard);
        addFunction("WEIBULL", 4, 4, "WEIBULL(<x>,<alpha>,<beta>,<cumulative>) - the Weibull distribution", FunctionParseType.standard);
        addFunction("MEDIAN", 1, "MEDIAN(<value 1>,<value 2>,...) - the median of the values", FunctionParseType.standard);
        addFunction("TRUNC", 1, 2, "TRUNC(<value>,<number of digits>) - truncates the value towards zero to the specified number of digits", FunctionParseType.standard);
        addFunction("EFFECT", 2, 2, "EFFECT(<nominal rate>,<periods per year>) - the effective annual interest rate", FunctionParseType.standard);
        addFunction("AVERAGEIFS", 3, "AVERAGEIFS(<average range>,<criteria range 1>,<criteria 1>,...) - as for AVERAGEIFS in Excel", FunctionParseType.standard);
        addFunction("IFS", 2, "IFS(<condition 1>,<value 1>,<condition 2>,<value 2>,...) - returns the value for the first TRUE condition", FunctionParseType.standard);
        addFunction("PERCENTILE.EXC", 2, 2, "PERCENTILE.EXC(<values>,<k>) - the k-th exclusive percentile of the values", FunctionParseType.standard);
        addFunction("PRODUCT", 1, "PRODUCT(<value 1>, <value 2>, ...) - multiplies all the values together", FunctionParseType.standard);
        addFunction("LEFT", 1, 2, "LEFT(<text>,<number of characters>) - takes the leftmost characters of the text", FunctionParseType.standard);
        addFunction("RIGHT", 1, 2, "RIGHT(<text>,<number of characters>) - takes the rightmost characters of the text", FunctionParseType.standard);
        addFunction("MID", 3, 3, "MID(<text>,<start position>,<number of characters>) - takes characters from the middle of the text", FunctionParseType.standard);
        addFunction("LEN", 1, 1, "LEN(<text>) - the number of characters in the text", FunctionParseType.standard);
        addFunction("SUBSTITUTE", 3, 4, "SUBSTITUTE(<text>,<old text>,<new text>,<instance>) - replaces occurrences of old text with new text", FunctionParseType.standard);
        addFunction("LOWER", 1, 1, "LOWER(<text>) - converts the text to lower case", FunctionParseType.standard);
        addFunction("UPPER", 1, 1, "UPPER(<text>) - converts the text to upper case", FunctionParseType.standard);
        addFunction("REPT", 2, 2, "REPT(<text>,<number of times>) - repeats the text the given number of times", FunctionParseType.standard);
        addFunction("CHAR", 1, 1, "CHAR(<number>) - the character for the given character code", FunctionParseType.standard);
        addFunction("SEARCH", 2, 3, "SEARCH(<text to find>,<text to search>,<start position>) - finds the position of the text, case-insensitively", FunctionParseType.standard);
        addFunction("TEXT", 2, 2, "TEXT(<value>,<format>) - formats a value as text using an Excel number format", FunctionParseType.standard);
        addFunction("VALUE", 1, 1, "VALUE(<text>) - converts text that looks like a number into a number", FunctionParseType.standard);
        addFunction("ISTEXT", 1, 1, "ISTEXT(<value>) - returns TRUE if the value is text, FALSE otherwise", FunctionParseType.standard);
        addFunction("ROMAN", 1, 2, "ROMAN(<number>,<form>) - converts a number to Roman numerals, as text", FunctionParseType.standard);

        // DELAY accepts 2 or 3 arguments. The optional third one is described in the help text as
        // the value to use before the start of the model.
        addFunction("DELAY", 2, 3, "DELAY(<item>, <length of delay>, < value before start> ) - returns the value of the given item a number of periods ago (based on length of delay). <value before start> is used when the delay would take you to before the start of the model. If you leave out <item>, the current item, that the formula is for, is used.", FunctionParseType.delay);
        // A range of 0 to 1 lets PREVIOUSVALUE be called with empty brackets; the help text
        // describes that form as using the current item.
        addFunction("PREVIOUSVALUE", 0, 1, "PREVIOUSVALUE(<item>) - returns the previous value of the given item, or the previous value of the current item if no item is specified", FunctionParseType.prev, "https://modeldocs.example/documentation/previousvalue-function/");
        addFunction("NEXTVALUE", 0, 1, "NEXTVALUE(<item>) - returns the next value of the given item, or the next value of the current item if no item is specified. Note this can easily lead to circularities", FunctionParseType.next);
        addFunction("BEG", 0, 1, "BEG(<balance name>) - returns the opening value of the balance. If you don't specify the name, it returns the opening value of the balance it is in.", FunctionParseType.beg, "https://modeldocs.example/documentation/beg-function/");
        // Both PREVIOUSVALUE and this entry use the prev category, but this one takes no
        // arguments.
        addFunction("PREVIOUSVALUES", 0, 0, "PREVIOUSVALUES() - returns the cumulative total of all values to the left", FunctionParseType.prev);
        addFunction("PASTVALUES", 2, 3, "PASTVALUES(<item>, <include current period>, <number of periods to include>) - historic values for the specified item. If Include Current Period=1, the current value will be included. If you don't specify number of periods to include, all historic periods will be included", FunctionParseType.past);
        addFunction("PASTMIN", 2, 3, "PASTMIN(<item>, <include current period>, <number of periods to include>) - the minimum historic value for the specified item, looking over the specified periods. If Include Current Period=1, the current value will be included. If you don't specify number of periods to include, all historic periods will be included", FunctionParseType.past);
        addFunction("PASTMAX", 2, 3, "PASTMAX(<item>, <include current period>, <number of periods to include>) - the maximum historic value for the specified item. If Include Current Period=1, the current value will be included. If you don't specify number of periods to include, all historic periods will be included", FunctionParseType.past);
        addFunction("PASTMEAN", 2, 3, "PASTMEAN(<item>, <include current period>, <number of periods to include>) - the average historic value for the specified item. If Include Current Period=1, the current value will be included. If you don't specify number of periods to include, all historic periods will be included", FunctionParseType.past);

        // The four evalover aggregates accept 1 or 2 arguments, where the second names the array
        // to aggregate over.
        addFunction("SUMOVER", 1, 2, "SUMOVER(<item>,<array to sum over>) - - gets the total over all items in the named array, or over all arrays if you don't name one ", FunctionParseType.evalover);
        addFunction("MAXOVER", 1, 2, "MAXOVER(<item>,<array to look for the maximum over>) - gets the maximum over all items in the named array, or over all arrays if you don't name one", FunctionParseType.evalover);
        addFunction("MINOVER", 1, 2, "MINOVER(<item>,<array to look for the minimum over> - gets the minimum over all items in the named array, or over all arrays if you don't name one ) ", FunctionParseType.evalover);
        addFunction("MEANOVER", 1, 2, "MEANOVER(<item>,<array to look for the average over> - gets the mean (average) over all items in the named array, or over all arrays if you don't name one )", FunctionParseType.evalover);
        addFunction("ARRAYVALUES", 1, 3, "ARRAYVALUES(<item>, <array>, <collapse array>) - returns all the values for the specified item, for the specified array, as a range. Useful with SUMIF. If collapse array is 1, then the item will not vary by that array", FunctionParseType.evalover);
        addFunction("ELEMENTNAME", 1, 2, "ELEMENTNAME(<array>, <collapse others>) - makes the function vary by the specified array, and returns the name of the element, one per row. if <collapse others> is true, collapse all other arrays for this function)", FunctionParseType.evalover);

        addFunction("INTERSECT", 3, 3, "INTERSECT(<item>,<row label>,<column label>) - choose a value from a table, specifying the row and column label)", FunctionParseType.lookup);
        addFunction("FINALVALUE", 1, 1, "FINALVALUE(<item>) - the value of the line item in the last time period", FunctionParseType.allfinal);
        addFunction("FUTUREVALUES", 2, 3, "FUTUREVALUES(<item>, <include current period>, <number of periods to include>) - future values for the specified item. If Include Current Period=1, the current value will be included. If you don't specify number of periods to include, all future periods will be included", FunctionParseType.future);
        // ALLVALUES shares the allfinal category with FINALVALUE but, unlike it, has no upper
        // argument limit.
        addFunction("ALLVALUES", 1, "ALLVALUES(<item>,...) - the value of the specified line item(s) for all time periods", FunctionParseType.allfinal, "https://modeldocs.example/documentation/allvalues-functino/");
        addFunction("SUM", 1, "SUM(<item 1>, <item 2>, ...) - adds the values of all the specified line items", FunctionParseType.standard);
        addFunction("SUMIF", 2, 3, "SUMIF(<item>, <criteria>, <sum item>) - as for SUMIF in Excel", FunctionParseType.standard);
        addFunction("SUMIFS", 3, "SUMIFS(<sum range>,<criteria range 1>,<criteria>,...) - as for SUMIFS in Excel", FunctionParseType.standard);
        addFunction("COUNT", 1, "COUNT(<item 1>, <item 2>, ...) - counts the number of cells that contain numbers in the items", FunctionParseType.standard);
        addFunction("COUNTA", 1, "COUNTA(<item 1>, <item 2>, ...) - counts the number of cells that contain values in the items", FunctionParseType.standard);
        addFunction("COUNTBLANK", 1, "COUNTBLANK(<item 1>, <item 2>, ...) - counts the number of cells that are blank in the items", FunctionParseType.standard);
        addFunction("COUNTIFS", 2, "COUNTIFS(<item>,<criteria 1>, ...) - counts the number of cells that match the given criteria, across several different cell ranges", FunctionParseType.standard);
        addFunction("COUNTIF", 2, 2, "COUNTIF(<item>,<criteria>,<item to count>) - as for COUNTIF in Excel", FunctionParseType.standard);
        addFunction("AVERAGE", 1, "AVERAGE(<item 1>, <item 2>, ...) - returns the average (mean) of the items", FunctionParseType.standard);
        addFunction("AVERAGEA", 1, "AVERAGEA(<item 1>, <item 2>, ...) - returns the average (mean) of the items, including numbers, text and logical values", FunctionParseType.standard);
        addFunction("AVERAGEIF", 2, 3, "AVERAGEIF(<item>, <criteria>,<items to average>) - as for AVERAGEIF in Excel", FunctionParseType.standard);
        addFunction("NPV", 2, 2, "NPV(<discount rate>, <values>) - return the NPV of this item, at the specified discount rate. Usually used with PASTVALUES", FunctionParseType.standard);
        addFunction("PV", 3, 5, "PV(<discount rate>,<number of periods>, <pmt>, <fv>, <type>) - as in Excel", FunctionParseType.standard);
        addFunction("IRR", 1, 2, "IRR(<values>, <IRR guess>) - calculates the internal rate of return for the specified item. Optionally you can specify an initial guess", FunctionParseType.standard);
        addFunction("XIRR", 2, 3, "XIRR(<values>,<dates>,<guess>) - calculates the IRR of the values, assuming they occur on the dates specified. The 'guess' parameter is optional", FunctionParseType.standard);
        addFunction("XNPV", 3, 3, "XNPV(<rate>, <values>,<dates>) - calculates the net present value of the specified values, assuming they occur on the dates specified", FunctionParseType.standard);
        // UDF takes the function name as its first argument followed by any number of parameters,
        // hence a minimum of 1 and no maximum.
        addFunction("UDF", 1, "UDF(<name>, <parameter 1>, <parameter 2>, ...) - applies a user defined function with the given name.", FunctionParseType.standard);
        addFunction("IPMT", 4, 6, "IPMT(<rate>,<periods>,<number of periods>,<pv>,<fv>,<type>) - as for the IPMT function in Excel", FunctionParseType.standard);
        addFunction("PPMT", 4, 6, "PPMT(<rate>,<periods>,<number of periods>,<pv>,<fv>,<type>) - as for the PPMT function in Excel", FunctionParseType.standard);
        addFunction("PMT", 3, 5, "PMT(<rate>, <number of periods>, <pv>) - as for the PMT function in Excel", FunctionParseType.standard);
        addFunction("EDATE", 2, 2, "EDATE(<date>,<number of months>) - returns the date the specified number of months after the specified date", FunctionParseType.standard);
        addFunction("MONTH", 1, 1, "MONTH(<date>) - returns the number (1-12) of the month of date", FunctionParseType.standard);
        addFunction("YEAR", 1, 1, "YEAR(<date>) - returns the year number of date", FunctionParseType.standard);
        addFunction("DAY", 1, 1, "DAY(<date>) - returns the day (1-31) of the month for date", FunctionParseType.standard);
        addFunction("DAYS360", 2, 3, "DAYS360(<start date>, <end date>, [method]) - returns the difference between the two days using a 360 day year", FunctionParseType.standard);
        addFunction("EOMONTH", 2, 2, "EOMONTH(<date>,<number of months>) - returns the last day of the month the specified number of months after date", FunctionParseType.standard);
        addFunction("DATE", 3, 3, "DATE(<year>,<month>,<day>) - returns the date value for the specified year, month and day", FunctionParseType.standard);
        addFunction("DATEVALUE", 1, 1, "DATEVALUE(<text>) - converts a date written as text into a date value", FunctionParseType.standard);
        addFunction("WEEKDAY", 1, 2, "WEEKDAY(<date>,<return type>) - the day of the week for a date, as a number", FunctionParseType.standard);
        addFunction("HOUR", 1, 1, "HOUR(<time>) - the hour of a time value, from 0 to 23", FunctionParseType.standard);
        addFunction("WORKDAY", 2, 3, "WORKDAY(<start date>,<days>,<holidays>) - the date the given number of working days after the start", FunctionParseType.standard);
        addFunction("VDB", 5, 7, "VDB(<cost>,<salvage>,<life>,<start period>,<end period>,<factor>,<no switch>) - declining-balance depreciation, as in Excel", FunctionParseType.standard);
        addFunction("DATEDIF", 3, 3, "DATEDIF(<date 1>, <date 2>, <period>) - returns the number of periods between two dates, as in Excel", FunctionParseType.standard);
        addFunction("TIME", 3, 3, "TIME(<hour>,<minute>,<second>) - returns a time value with the specified hours, minutes and seconds", FunctionParseType.standard);
        addFunction("YEARFRAC", 2, 3, "YEARFRAC(<start date>,<end date>,<basis>) - as in Excel", FunctionParseType.standard);
        addFunction("INTERCEPT", 2, 2, "INTERCEPT(<known y values>, <known x values> - calculates the line intercept for a best fit line, as for the function of the same name in Excel", FunctionParseType.standard);
        addFunction("SLOPE", 2, 2, "SLOPE(<known y values>, <known x values> - calculates the slope for a best fit line, as for the function of the same name in Excel", FunctionParseType.standard);

        addFunction("NA", 0, 0, "NA() - returns the value #N/A (not available)", FunctionParseType.na);
        addFunction("FIND", 2, 3, "FIND(<text to find>,<text to search>,<start position> - finds the position of the text to find in the text to search", FunctionParseType.standard);
        addFunction("SUBTOTAL", 2, "SUBTOTAL(<function number>, <ref1>, ...) - returns a subtotal in a list or database", FunctionParseType.standard);
        addFunction("LOOKUP", 2, 3, "LOOKUP(<line item>,<lookup value>,<lookup array>) - looks for the lookup value in the first array of the specified item, and returns the value for that item. Optionally, you can specify which array to look in", FunctionParseType.lookup, "https://modeldocs.example/documentation/lookup-function/");
        addFunction("SELECT", 2, 3, "SELECT(<line item>,<index of array to choose>,<array name> - look for the value in array name that is at the specific position (index) specified. The <array name> parameter is only required if there is more than one array", FunctionParseType.select, "https://modeldocs.example/documentation/select-function/");
        addFunction("OFFSET", 3, 5, "OFFSET(<line item>,<rows>,<columns>,<height>,<width>) - returns the value of the specified item, offset by the specified number of rows and columns. Warning - use with caution.", FunctionParseType.standard);
        addFunction("CONCATENATE", 1, "CONCATENATE(<item 1>, <item 2>, ...) - joins several items of text into one piece of text", FunctionParseType.standard);
        addFunction("WEBSERVICE", 1, 1, "WEBSERVICE(<url>) - retrieves data from a web service", FunctionParseType.standard);
        addFunction("CONVERT", 3, 3, "CONVERT(<what to convert>,<from unit>, <to unit>) - as for the CONVERT function in Microsoft Excel", FunctionParseType.standard);
        // This entry uses the pivotdata category, like GETPIVOTDATA, but takes exactly four
        // arguments.
        addFunction("FENMENIX.XGL", 4, 4, "FENMENIX.XGL(<org id>,<account code>,<beginning date>,<ending date>", FunctionParseType.pivotdata);

        addFunction("WEIBULL.DIST", 4, 4, "WEIBULL.DIST(<x>, <alpha>, <beta>, <cumulative>", FunctionParseType.standard);
        addFunction("SLN", 3, 3, "SLN(<cost>, <salvage value>, <lifetime>) - returns the straight line depreciation for an asset", FunctionParseType.standard);
        addFunction("WEEKNUM", 1, 2, "WEEKNUM(<serial number>, [return type]", FunctionParseType.standard);
        addFunction("LABEL", 1, 1, "LABEL(<line item>) - returns the name of the item e.g. LABEL([Revenue]) returns 'Revenue'", FunctionParseType.standard);
        // This name is registered in mixed case. Its key is upper-cased as usual, while Name keeps
        // the casing written here.
        addFunction("ExcelLink", 1, 1, "ExcelLink(<address as string>) - returns a pointer to the addressed cell", FunctionParseType.standard);
    }
    /// <summary>
    /// Core open-ended registration. It stores the entry under the upper-cased name and leaves
    /// MaxArgs at int.MaxValue.
    /// </summary>
    private static void addFunction(string name, int minArgs, string syntaxDetail, FunctionParseType parseType, string helpURL)
    {
        // Add rather than the indexer is used, so a repeated name throws instead of silently
        // replacing the earlier entry.
        _functions.Add(name.ToUpperInvariant(), new FunctionInfo(name, minArgs, syntaxDetail, parseType, helpURL));
    }
    /// <summary>
    /// Convenience overload for open-ended entries without a help link.
    /// </summary>
    private static void addFunction(string name, int minArgs, string syntaxDetail, FunctionParseType parseType)
    {
        // Passes an empty string so HelpURL is never null for entries registered this way.
        addFunction(name, minArgs, syntaxDetail, parseType, "");
    }
    /// <summary>
    /// Convenience overload for bounded entries without a help link.
    /// </summary>
    private static void addFunction(string name, int minArgs, int maxArgs, string syntaxDetail, FunctionParseType parseType)
    {
        // Passes an empty string for the link and forwards to the bounded core overload.
        addFunction(name, minArgs, maxArgs, syntaxDetail, parseType, "");
    }
    /// <summary>
    /// Core bounded registration; every entry with an explicit maximum ends here. It does not check
    /// that minArgs is at most maxArgs.
    /// </summary>
    private static void addFunction(string name, int minArgs, int maxArgs, string syntaxDetail, FunctionParseType parseType, string helpURL)
    {
        // Upper-cases the key so that lookups in FunctionDetails match, while the FunctionInfo
        // keeps the name as written.
        _functions.Add(name.ToUpperInvariant(), new FunctionInfo(name, minArgs, maxArgs, syntaxDetail, parseType, helpURL));
    }
}
}
