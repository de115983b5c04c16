/*
 * Names the token and rule kinds, from Start and AddExpr to NUMBER, COMMA and WHITESPACE, with
 * _NONE_ and _UNDETERMINED_ as markers.
 */
using Parser;

namespace SumETCParser
{
    public enum TokenType
    {
        _NONE_,
        _UNDETERMINED_,
        Start,
        AddExpr,
        VarExpression,
        CSVarList,
        SumExpression,
        Expression,
        NUMBER,
        PLUSMINUS,
        MULTDIV,
        BROPEN,
        BRCLOSE,
        EOF,
        SUM,
        VarName,
        COMMA,
        WHITESPACE,
    }
}
