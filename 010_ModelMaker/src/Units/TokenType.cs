namespace ModelMaker.Units
{
    /// <summary>
    /// The token types of the units grammar: the parse-rule nodes, then the terminals the Scanner
    /// matches. On a tie in length the lower value wins, so ONE ("1") comes before ATOMICUNIT,
    /// which also matches "1": "1/year" reads as one over year.
    /// </summary>
    public enum TokenType
    {
        _NONE_ = 0,
        _UNDETERMINED_ = 1,

        // Parse rules
        Start = 2,
        Expression = 3,
        XoverYExpression = 4,
        OneOverExpression = 5,
        MultiplicativeExpression = 6,

        // Terminals
        ONE = 7,
        PER = 8,
        ATOMICUNIT = 9,
        ASTERISK = 10,
        SLASH = 11,
        EOF = 12,
        WHITESPACE = 13
    }
}
