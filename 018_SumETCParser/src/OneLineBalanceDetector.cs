using Parser;
using System;
using System.Linq;

/// <summary>
/// Recognises single-row running balances: a previous value plus or minus flows.
/// </summary>
static class OneLineBalanceDetector
{
    // this one detects for things of the form
    //PreviousValue + increases - decreases... 
    // but not things like
    //PrevValue + MIN(thing, otherThing)
    static internal bool formulaIsPrevValuePlusAdditionsSubtractions(string obxFormula)
    {
        if (String.IsNullOrEmpty(obxFormula))
        {
            return false;
        }

        // Parse trees are fetched through a cache keyed by the formula text, so repeated formulas
        // are not parsed again.
        ParseTree cTree = ParserCached.ParserTreeFor(obxFormula);
        if (cTree.Errors.Any())
        {
            return false;
        }

        // The illegal-part check runs first, so a formula qualifies only if every function in it
        // is allowed. It must also contain PREVIOUSVALUE.
        if (hasIllegalPart(cTree))
        {
            return false;
        }
        return hasPreviousValue(cTree);
    }

    static bool hasPreviousValue(ParseNode parsedFormula)
    {
        if ((parsedFormula.Token.Type == TokenType.FN) && (parsedFormula.Token.Text == "PREVIOUSVALUE"))
        {
            return true;
        }
        foreach (ParseNode nd in parsedFormula.Nodes)
        {
            if (hasPreviousValue(nd))
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// Only PREVIOUSVALUE, BEG and SUM are allowed functions. Any other function, such as MIN,
    /// disqualifies the formula. The whole tree is searched.
    /// </summary>
    static bool hasIllegalPart(ParseNode parsedFormula)
    {
        switch (parsedFormula.Token.Type)
        {
            case TokenType.FN:
                switch (parsedFormula.Token.Text)
                {
                    case "PREVIOUSVALUE":
                    case "BEG":
                    case "SUM":
                        break;
                    default:
                        return true;
                }
                break;
        }
        foreach (ParseNode nd in parsedFormula.Nodes)
        {
            if (hasIllegalPart(nd))
            {
                return true;
            }
        }
        return false;
    }
}
