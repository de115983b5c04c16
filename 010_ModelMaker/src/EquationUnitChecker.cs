/*
 * Works out the unit of measure of a parsed formula by walking its parse tree and evaluating each
 * node to a unit instead of a value. Variable names are resolved, ignoring case, against a table
 * of precedent nodes built by the constructor, and each function call maps its argument units to a
 * result unit through one large switch. Evaluation descends from the start node through equality,
 * relational, concatenation, additive, multiplicative and primary expressions. A null result means
 * the unit could not be found or did not agree, and each level returns null as soon as a child
 * does. Mismatches add ParseError entries to Errors, and every node the parser creates is a
 * checker with its own copy of the precedent table.
 */
using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using Parser;

namespace ModelMaker
{
  internal class EquationUnitChecker : ParseTree
  {
    /// <summary>
    /// Precedent nodes keyed by upper-cased name, so lookups ignore case. The list constructor sets
    /// this to null when two different nodes share a name.
    /// </summary>
    private Dictionary<string, IEquationNode> _allVars = new Dictionary<string, IEquationNode>();
    private IEquationNode _baseNode;
    /// <summary>
    /// Static, so it is shared by every instance: each constructor overwrites it, and the most
    /// recent one wins. Only NPV and XNPV read it.
    /// </summary>
    private static IUnit _timeUnit;

    /// <summary>
    /// Builds the table from a list. A repeated name is skipped when the node is already stored,
    /// but a repeated name carrying a different node nulls the table and returns at once, leaving
    /// _baseNode unset. For example, two distinct nodes named "Sales" and "SALES" give a null
    /// table. The base node is added last and only when its name is free, so a precedent with the
    /// same name keeps the slot.
    /// </summary>
    public EquationUnitChecker(List<IEquationNode> precedents, IEquationNode baseNode, IUnit timeUnit)
    {
      _timeUnit = timeUnit;
      foreach (var prec in precedents)
        if (_allVars.ContainsKey(prec.Name.ToUpper()))
        {
          // ContainsValue searches every stored node, not just the one under this key.
          if (_allVars.ContainsValue(prec)) continue;
          _allVars = null;
          return;
        }
        else
        {
          _allVars.Add(prec.Name.ToUpper(), prec);
        }

      if (!_allVars.ContainsKey(baseNode.Name.ToUpper())) _allVars.Add(baseNode.Name.ToUpper(), baseNode);

      _baseNode = baseNode;
    }

    /// <summary>
    /// Copies an existing table, re-keying each entry in upper case. Entries with a null key are
    /// reported to telemetry and skipped. Two keys that differ only in case make Dictionary.Add
    /// throw, and a null table gives an empty one.
    /// </summary>
    public EquationUnitChecker(Dictionary<string, IEquationNode> precedents, IEquationNode baseNode, IUnit timeUnit)
    {
      _timeUnit = timeUnit;
      _allVars = new Dictionary<string, IEquationNode>();
      if (precedents != null)
        foreach (var p in precedents)
          if(p.Key == null)
            Telemetry.SubmitIssue("Null named precedents. Here's the prec itself", p.Value);
          else
          _allVars.Add(p.Key.ToUpper(), p.Value);
      _baseNode = baseNode;
    }

    /// <summary>
    /// Parser factory for child nodes: each child gets a new copy of this node's table plus the
    /// same base node and time unit, and is linked back through Parent.
    /// </summary>
    public override ParseNode CreateNode(Token token, string text)
    {
      var r = new EquationUnitChecker(_allVars, _baseNode, _timeUnit)
      {
        Token = token,
        Text = text,
        Parent = this
      };
      return r;
    }

    /// <summary>
    /// Expects the start node's first grandchild to be an Expression. That grandchild is evaluated
    /// through its own Eval, and its error list is then copied up, because the errors are recorded
    /// on the grandchild checker, not on this one. Any other shape yields null.
    /// </summary>
    protected override object EvalStart(ParseTree tree, params object[] paramlist)
    {
      if (tree.Nodes[0].Nodes[0].Token.Type == TokenType.Expression)
      {
        var o =tree.Nodes[0].Nodes[0].Eval((ParseTree)tree.Nodes[0].Nodes[0]);
        _errors = tree.Nodes[0].Nodes[0].Errors;
        return o;
      }
      return null;
    }

    /// <summary>
    /// Child 0 holds the function name and child 2 its arguments. When child 2 is not a Params node
    /// the call has no arguments and Unit(true) is returned. Otherwise EvalParams gives one unit
    /// per argument, or null if any argument failed, which is why most cases below return null on a
    /// null array.
    /// </summary>
    protected override object EvalFnWithArgs(ParseTree tree, params object[] paramlist)
    {
      var fnName = tree.Nodes[0].Token.Text;
      Unit[] unitsOfParams;
      if (tree.Nodes[2].Token.Type == TokenType.Params)
        unitsOfParams = (Unit[]) EvalParams((ParseTree)tree.Nodes[2], paramlist);
      else
        return new Unit(true);
      // Names are upper-cased before matching, so the cases are compared against upper-case text.
      switch (fnName.ToUpper() ?? "")
      {
        case "GETPIVOTDATA": return new Unit(true);
        case "SWITCH": return evalSwitchUnits(unitsOfParams, tree);
        case "SECONDARYAXIS":
        case "PRIMARYAXIS":
          // Axis wrappers pass through the unit of their first argument.
          if (unitsOfParams == null) return null;
          return unitsOfParams[0];
        case "INTERSECT":
          if (unitsOfParams == null || unitsOfParams.Length != 3) return null;
          return unitsOfParams[0];
        // With two arguments the result is the TRUE unit. With three, both branch units must be
        // Equivalent; if the TRUE unit is MatchAnything the FALSE unit is returned, so the more
        // specific unit wins. A mismatch records an error and returns null.
        case "IF": //If(test, true, false)
          if (unitsOfParams == null || unitsOfParams.Length < 2) return null;
          var unitTrue = unitsOfParams[1];
          if (unitsOfParams.Length == 3)
          {
            var unitFalse = unitsOfParams[2];
            if (unitFalse == null)
            {
              if (unitTrue == null) return null;
              Errors.Add(new ParseError("The TRUE part of the IF function " +
                                        inOrHas(unitTrue.ExternalRepresentation) +
                                        " but the FALSE part has no units", type: 1,pNode: tree));
              return null;
            }
            if (unitFalse.Equivalent(unitTrue)) return unitTrue.MatchAnything ? unitFalse : unitTrue;
            Errors.Add(new ParseError("The TRUE part of the IF function " + inOrHas(unitTrue.ExternalRepresentation) +
                                      " but the FALSE part " + inOrHas(unitFalse.ExternalRepresentation), type: 1,pNode: tree));
            return null;
          }

          return unitTrue;
        case "LOOKUP":
        case "AVERAGEOVER":
        case "SUMOVER":
        case "MINOVER":
        case "MAXOVER":
        case "MEANOVER":
          if (unitsOfParams == null) return null;
          return unitsOfParams[0];

        case "INTERCEPT":
          if (unitsOfParams == null || unitsOfParams.Length != 2) return null;
          return unitsOfParams[0];
        case "SLOPE":
          if (unitsOfParams == null || unitsOfParams.Length != 2) return null;
          return unitsOfParams[0].DivideBy(unitsOfParams[1]);

        case "FUTUREVALUES":
        case "ALLVALUES":
        case "PASTMIN":
        case "PASTMAX":
        case "PASTMEAN":
        case "PASTVALUES":
          if (unitsOfParams == null) return null;
          var unit0 = unitsOfParams[0];
          // Past and future series of a factor or a flag are counted, so they become a counter;
          // any other unit passes through unchanged.
          if (unit0.IsFactor || unit0.IsFlag) return new Unit("counter");
          return unit0;

        case "ARRAYVALUES":
          if (unitsOfParams == null || !unitsOfParams.Any()) return null;
          return unitsOfParams[0];

        case "ELEMENTNAME":
          return new Unit(true);

        case "FINALVALUE":
          if (unitsOfParams == null) return null;
          return unitsOfParams[0];
        case "DELAY":
          if (unitsOfParams == null) return null;
          // Two arguments give Unit(true), three give the first argument's unit, and any other
          // count gives null.
          switch (unitsOfParams.Count())
          {
            case 2 : return new Unit(true);
            case 3: return unitsOfParams[0];
          }
          return null;
        case "SUMIFS":
          return evalSUMIFSUnits(unitsOfParams, tree);

        case "COUNTIFS":
          return evalCOUNTIFSUnits(unitsOfParams, tree);

        case "CONCATENATE":
          if (unitsOfParams == null || !unitsOfParams.Any()) return null;
          return new Unit(true);

        case "DATEVALUE":
          if (unitsOfParams == null || !unitsOfParams.Any()) return null;
          return new Unit("date");

        case "DATEDIF":
          if (unitsOfParams == null || unitsOfParams.Count() < 2) return null;
          var date = new Unit("date");
          // Both of the first two arguments must be Equivalent to a date unit before a result is
          // given.
          if (!unitsOfParams[0].Equivalent(date) || !unitsOfParams[1].Equivalent(date)) return null;
          return new Unit(true);

        case "FENMENIX.XGL":
          if (unitsOfParams == null || unitsOfParams.Length != 4) return null;
          // The third and fourth of exactly four arguments must be dates. The error added here
          // carries no type or tree node.
          if (unitsOfParams[2].IsDate && unitsOfParams[3].IsDate)
            return new Unit(true);
          Errors.Add(new ParseError("The Fenmenix.XGL function expects a beginning and end date parameter"));
          return null;

        case "LABEL":
          if (unitsOfParams != null && unitsOfParams.Length == 1)
            return new Unit(true);
          Errors.Add(new ParseError("LABEL must have a single argument"));
          return null;

        case "WEEKNUM":
          // Accepts one or two arguments, and the first must be a date.
          if (unitsOfParams != null && unitsOfParams.Length >= 1 && unitsOfParams.Length <= 2)
          {
            if (unitsOfParams[0].IsDate)
              return new Unit(true);
            Errors.Add(new ParseError("The first argument of WEEKNUM must be a date"));
            return null;
          }

          Errors.Add(new ParseError("WEEKNUM must have one or two arguments"));
          return null;

        case "SLN":
          if (unitsOfParams != null && unitsOfParams.Length == 3)
            return unitsOfParams[0];
          Errors.Add(new ParseError("The SLN function needs three arguments"));
          return null;

        case "WEIBULL.DIST":
          if (unitsOfParams != null && unitsOfParams.Length == 4)
            return new Unit(true);
          Errors.Add(new ParseError("The WEIBULL.DIST function needs four arguments"));
          return null;

        case "SUBTOTAL":
          // The first argument is skipped in the check; every later argument must match the
          // second. For example, in SUBTOTAL(9, A, B) only A and B are compared, and the result is
          // A's unit.
          if (unitsOfParams != null && unitsOfParams.Length >= 2)
          {
            var firstUnit = unitsOfParams[1];
            for (var i = 2; i < unitsOfParams.Length; i++)
              if (!firstUnit.Equivalent(unitsOfParams[i]))
              {
                Errors.Add(new ParseError("The parameters of the SUBTOTAL function must all have the same units (except for the first parameter)."));
                return null;
              }
            return firstUnit;
          }
          Errors.Add(new ParseError("The SUBTOTAL function needs at least two arguments"));
          return null;

        case "AVERAGEIF":
        case "SUMIF":
          if (unitsOfParams == null) return null;
          // With two arguments, the criteria (index 1) must match the range (index 0), and the
          // range's unit is returned. With three, the same pair is checked but the third
          // argument's unit is returned. Any other count gives null without an error.
          switch (unitsOfParams.Length)
          {
            case 2:
              if (unitsOfParams[1].Equivalent(unitsOfParams[0])) return unitsOfParams[0];
              Errors.Add(new ParseError("The criteria, and what is being summed, for SUMIF/ AVERAGEIF/ COUNTIF must have the same units. One " +
                                        inOrHas(unitsOfParams[0].ExternalRepresentation) + " and the other " +
                                        inOrHas(unitsOfParams[1].ExternalRepresentation), type: 1,pNode: tree));
              return null;
            case 3:
              if (fnName.ToUpper() == "COUNTIF") return null;
              if (unitsOfParams[1].Equivalent(unitsOfParams[0])) return unitsOfParams[2];
              Errors.Add(new ParseError("The criteria, and what is being summed, for SUMIF/ AVERAGEIF must have the same units. One " +
                                        inOrHas(unitsOfParams[0].ExternalRepresentation) + " and the other " +
                                        inOrHas(unitsOfParams[1].ExternalRepresentation), type: 1,pNode: tree));
              return null;
            default:
              return null;
          }
        case "COUNTIF":
          if (unitsOfParams == null) return null;
          // Two matching arguments give a counter unit. Any other argument count returns null
          // without recording an error.
          if (unitsOfParams.Length == 2)
          {
            if (unitsOfParams[1].Equivalent(unitsOfParams[0])) return new Unit("counter");
            Errors.Add(new ParseError("The criteria, and what is being summed, for SUMIF/ AVERAGEIF/ COUNTIF must have the same units. One " +
                                      inOrHas(unitsOfParams[0].ExternalRepresentation) + " and the other " +
                                      inOrHas(unitsOfParams[1].ExternalRepresentation), type: 1,pNode: tree));
            return null;
          }

          return null;

        case "SELECT":
              return evalSelect(unitsOfParams);
        
        case "OFFSET":
          if (unitsOfParams == null || !unitsOfParams.Any()) return null;
          return unitsOfParams[0];

        case "CONVERT": return new Unit(true);

        case "PRODUCT":
        case "AVERAGE":
        case "SUM":
        case "MAX":
        case "MIN":
        case "MEAN":
        case "MEDIAN":
        case "AND":
        case "OR":
        case "RANDBETWEEN":
          // Every argument must be Equivalent to the first. The result is then the first unit that
          // is not MatchAnything. For example, if argument 0 is MatchAnything and argument 1 is
          // not, argument 1's unit is returned.
          if (unitsOfParams == null) return null;
          var firstUnits = unitsOfParams[0];
          for (var i = 1; i <= unitsOfParams.Length - 1; i++)
            if (!firstUnits.Equivalent(unitsOfParams[i]))
            {
              Errors.Add(new ParseError("All units must be the same for the " + fnName + " function", type: 1,pNode: tree));
              return null;
            }

          return anyUnitNotMatchAnything(unitsOfParams);

        case "COUNT":
        case "COUNTA":
        case "COUNTBLANK":
          // Uses the same all-units-equal rule as SUM, but the result is always a counter,
          // whatever the units of the arguments.
          if (unitsOfParams == null) return null;
          var countUnits = unitsOfParams[0];
          for (var i = 1; i <= unitsOfParams.Length - 1; i++)
            if (!countUnits.Equivalent(unitsOfParams[i]))
            {
              Errors.Add(new ParseError("All units must be the same for the " + fnName + " function", type: 1,pNode: tree));
              return null;
            }

          return new Unit("counter");

        case "ISERROR":
        case "ISBLANK":
        case "ISNUMBER":
        case "ISERR":
        case "ISNA":
          return new Unit(true);

        // The result unit is the first argument's unit divided by the second's.
        case "MOD":
        case "QUOTIENT":
          if (unitsOfParams == null || unitsOfParams.Length != 2) return null;
          return unitsOfParams[0].DivideBy(unitsOfParams[1]);

        case "MMULT":
          if (unitsOfParams == null || unitsOfParams.Length != 2) return null;
          return unitsOfParams[0].Multiply(unitsOfParams[1]);

        case "CEILING":
        case "FLOOR":
          if (unitsOfParams == null || unitsOfParams.Length != 2) return null;
          return unitsOfParams[0];

        // One-argument functions keep their argument's unit. A different argument count gives
        // null.
        case "LN":
        case "LOG10":
        case "COS":
        case "ABS":
        case "EXP":
        case "SQRT":
        case "SIN":
        case "ACOS":
        case "ASIN":
        case "TAN":
        case "INT":
        case "ATAN":
        case "ARCCOS":
        case "ARCSIN":
        case "ARCTAN":
        case "NOT":
          if (unitsOfParams == null) return null;
          return unitsOfParams.Count() == 1 ? unitsOfParams[0] : null;

        // Unit(true) when called with no arguments, the argument's unit with one, and null with
        // more.
        case "BEG":
        case "NEXTVALUE":
        case "PREVIOUSVALUE":
          if (unitsOfParams == null || !unitsOfParams.Any()) return new Unit(true);
          return unitsOfParams.Count() == 1 ? unitsOfParams[0] : null;
        
        case "PREVIOUSVALUES":
        case "WEBSERVICE":
          return new Unit(true);
        
        case "TRUNC":
        case "ROUNDDOWN":
        case "ROUNDUP":
        case "ROUND":
        case "IFERROR":
        case "IFNA":
        case "LOG":
          if (unitsOfParams == null) return null;
          return unitsOfParams[0];

        case "NPV":
        case "XNPV":
          // The second argument's unit multiplied by the shared static time unit.
          if (unitsOfParams == null || unitsOfParams.Length < 2) return null;
          return unitsOfParams[1].Multiply(_timeUnit);
        
        case "UDF": case "ExcelLink":
          return new Unit(true);
        case "IRR":
        case "XIRR":
          if (unitsOfParams == null) return null;
          return new Unit("%");

        case "PV":
          if (unitsOfParams == null || unitsOfParams.Count() < 3) return null;
          return unitsOfParams[2];

        case "FIND":
          if (unitsOfParams == null || !unitsOfParams.Any()) return null;
          return new Unit(true);

        // Takes the unit of the fourth argument.
        case "PPMT":
        case "IPMT":
          if (unitsOfParams == null || unitsOfParams.Length < 4) return null;
          return unitsOfParams[3];

        // Both of the first two arguments must be dates or MatchAnything, and Equivalent to each
        // other; the result is a "Days" unit.
        case "DAYS360":
          if (unitsOfParams == null || unitsOfParams.Length < 2 || unitsOfParams.Length > 3) return null;
          var day1 = unitsOfParams[0];
          var day2 = unitsOfParams[1];
          if (day1 == null || (!day1.IsDate && !day1.MatchAnything)) return null;
          if (day2 == null || (!day2.IsDate && !day2.MatchAnything)) return null;
          if (day1.Equivalent(day2)) return new Unit("Days");
          return null;

        case "EOMONTH":
        case "EDATE":
          if (unitsOfParams == null || unitsOfParams.Length != 2) return null;
          var date1 = unitsOfParams[0];
          var monthsUnit = unitsOfParams[1];
          // The first argument must be MatchAnything or render as "DATE". The second must render
          // as MONTH or MONTHS in any letter case, and otherwise the result is null.
          if (!date1.MatchAnything)
            if ((date1.ToString() ?? "") != "DATE") return null;
          switch (monthsUnit.ToString().ToUpper() ?? "")
          {
            case "MONTH":
            case "MONTHS":
              return new Unit("DATE");
            default:
              return null;
          }
        
        case "DATE": case "TIME":
          return new Unit("DATE");

        case "SUMPRODUCT":
          if (unitsOfParams == null || !unitsOfParams.Any()) return null;
          var totalUnit = unitsOfParams[0];
          // Multiplies the argument units left to right. For example, SUMPRODUCT(Price, Qty)
          // yields the unit of Price times the unit of Qty.
          for (var i = 1; i <= unitsOfParams.Length - 1; i++) totalUnit = (Unit)totalUnit.Multiply(unitsOfParams[i]);
          return totalUnit;
        case "INDEX":
          if (unitsOfParams == null || !unitsOfParams.Any()) return null;
          return unitsOfParams[0];
        case "RECURSE":
          return new Unit(true);
        case "LAMBDA":
          // The lambda body is child 2, and its last child is the expression whose unit is
          // returned. Only function calls, primary expressions and equality expressions are
          // handled; any other node type throws.
          if (tree.Nodes.Count < 3) return null;
          var lamBody = tree.Nodes[2];
          var lamExpression = (ParseTree) lamBody.Nodes[lamBody.Nodes.Count - 1];
          switch (lamExpression.Token.Type)
          {
            case TokenType.FnWithArgs:
              return EvalFnWithArgs(lamExpression, paramlist);
            case TokenType.PrimaryExpression:
              return EvalPrimaryExpression(lamExpression, paramlist);
            case TokenType.EqualityExpression:
              return EvalEqualityExpression(lamExpression, paramlist);
            default:
              throw new System.InvalidOperationException("Cannot parse one of the lambdas");
          }
          
            
        case "NA": return new Unit(true);

        case "MATCH":
          if (unitsOfParams == null || unitsOfParams.Length < 2) return null;
          return unitsOfParams[0].Equivalent(unitsOfParams[1]) ? unitsOfParams[0] : null;
        
        case "YEARFRAC":
          return new Unit();
        
        case "CHOOSE":
          // The first argument is the index and is not checked. Every later option must match the
          // second argument, whose unit is returned.
          if (unitsOfParams == null || unitsOfParams.Length < 2) return null;
          var unit1 = unitsOfParams[1];
          if (unitsOfParams.Count() == 2) return unit1;
          for (var i = 2; i <= unitsOfParams.Count() - 1; i++)
            if (!unit1.Equivalent(unitsOfParams[i]))
              return null;
          return unit1;

        case "PMT":
          if (unitsOfParams == null) return null;
          // With three arguments the third argument's unit is returned. With four or five, the
          // third and fourth must match. Any other count gives null.
          switch (unitsOfParams.Count())
          {
            case 3:
              return unitsOfParams[2];
            case 4:
            case 5:
              return unitsOfParams[2].Equivalent(unitsOfParams[3]) ? unitsOfParams[2] : null;
            default: return null;
          } 

        case "MONTH":
        case "YEAR":
        case "DAY":
          if (unitsOfParams == null || unitsOfParams.Length != 1) return null;
          // The single argument must render as "DATE" or as an empty string.
          var u = unitsOfParams[0].ToString()??"";
          if (u == "DATE" || u == "") return new Unit(true);
          return null;

        case "NORM.DIST":
          if (unitsOfParams == null || unitsOfParams.Length != 4) return null;
          return unitsOfParams[0].Equivalent(unitsOfParams[1]) ? unitsOfParams[0] : null;
        
        case "NORMINV":
          if (unitsOfParams == null || unitsOfParams.Length != 3) return null;
          return unitsOfParams[1].Equivalent(unitsOfParams[2]) ? unitsOfParams[2] : null;

        case "LEFT":
        case "RIGHT":
          if (unitsOfParams == null ||unitsOfParams.Length > 2 || unitsOfParams.Length < 1) return null;
          return unitsOfParams[0];
      }

      // Function names with no case above are reported to telemetry and give a null unit, without
      // adding a parse error.
      Telemetry.SubmitIssue("Could not parse this function: " + fnName.ToUpperInvariant(), null);
      return null;
    }

    /// <summary>
    /// Argument 0 is the summed range, and the rest are compared in pairs (1,2), (3,4) and so on.
    /// For five arguments the pairs are (1,2) and (3,4); with an even count the last argument is
    /// left unpaired and is not compared.
    /// </summary>
    private IUnit evalSUMIFSUnits(Unit[] unitsOfParams, ParseNode tNode)
    {
      if (unitsOfParams == null || unitsOfParams.Length < 3) return null;
      var sumUnit = unitsOfParams[0];
      for (var i = 1; i <= unitsOfParams.Length - 2; i += 2)
      {
        if (!unitsOfParams[i].Equivalent(unitsOfParams[i+1]))
        {
          Errors.Add(new ParseError("Each criteria, and criteria range, must have the same units for SUMIFS", type: 1,pNode: tNode));
          return null;
        }
      }
      return sumUnit;
    }

    /// <summary>
    /// Compares the arguments at even indexes with the next even one: with four arguments, only 0
    /// and 2 are compared. With two or three arguments the loop does not run, and the odd-index
    /// criteria are never checked.
    /// </summary>
    private IUnit evalCOUNTIFSUnits(Unit[] unitsOfParams, ParseNode tNode)
    {
      if (unitsOfParams == null || unitsOfParams.Length < 2) return null;
      var retUnit = new Unit("counter");
      for (var i = 0; i <= unitsOfParams.Length - 4; i += 2)
      {
        if (!unitsOfParams[i].Equivalent(unitsOfParams[i + 2]))
        {
          Errors.Add(new ParseError("Each range or line item referred to by COUNTIFS must have the same units", type: 1, pNode: tNode));
          return null;
        }
      }
      return retUnit;
    }

    private static IUnit evalSelect(Unit[] unitsOfParams)
    {
      if (unitsOfParams == null || unitsOfParams.Length == 0) return null;
      return unitsOfParams[0]; // No checks at the moment
    }

    /// <summary>
    /// Argument 0 is the tested value and the third argument sets the result unit. Every odd-index
    /// argument must match the tested value, and every even index from 2 on must match the result
    /// unit. For SWITCH(T, v1, r1, v2, r2), T is checked against v1 and v2, and r1 against r2.
    /// </summary>
    private Unit evalSwitchUnits(Unit[] unitsOfParams, ParseNode tNode)
    {
      if (unitsOfParams == null || unitsOfParams.Length < 3) return null;
      var testUnit = unitsOfParams[0];
      var returnUnit = unitsOfParams[2];
      for (var i = 1; i <= unitsOfParams.Length - 1; i += 2)
      {
        if (!testUnit.Equivalent(unitsOfParams[i]))
        {
          Errors.Add(new ParseError("The value being tested, and the possible values, must have the same units for SWITCH", type: 1, pNode: tNode));
          return null;
        }
      }
      for (var i = 2; i <= unitsOfParams.Length - 1; i += 2)
      {
        if (!returnUnit.Equivalent(unitsOfParams[i]))
        {
          Errors.Add(new ParseError("All the possible results from a SWITCH function must have the same units", type: 1, pNode: tNode));
          return null;
        }
      }
      return returnUnit;
    }

    /// <summary>
    /// Returns the first unit that is not MatchAnything, or the first unit when all of them are.
    /// The array must be non-empty.
    /// </summary>
    private static Unit anyUnitNotMatchAnything(Unit[] unitArray)
    {
      for (var i = 0; i <= unitArray.Length - 1; i++)
        if (!unitArray[i].MatchAnything)
          return unitArray[i];
      return unitArray[0];
    }

    /// <summary>
    /// Evaluates with this node treated as the root of the tree.
    /// </summary>
    internal object Eval()
    {
      return EvalStart(this);
    }

    internal object Eval(ParseTree ParseTree, params object[] paramlist)
    {
      return EvalStart(ParseTree, paramlist);
    }

    /// <summary>
    /// Strips square brackets and upper-cases the name, so "[Sales]" looks up "SALES". A precedent
    /// without units yields Unit.Unknown(). A name that is not in the table records an error and
    /// returns null.
    /// </summary>
    protected IUnit EvalVariable(ParseTree tree)
    {
      var varName = tree.Token.Text.Trim(new char[] { '[', ']' }).ToUpper();
      if (_allVars.ContainsKey(varName)) return _allVars[varName].Units ?? Unit.Unknown();
      Errors.Add(
        new ParseError("Cannot check the units: " + tree.Token.Text.Trim() +
                       " could not be matched to one of this item's precedents (a duplicated or mismatched name?)", type: 1, pNode: tree));
      return null;
    }

    /// <summary>
    /// A node with no children yields Unit(true). A leading MINUS is skipped and the next child is
    /// evaluated, so negation keeps the operand's unit. Any other child type throws.
    /// </summary>
    protected override object EvalPrimaryExpression(ParseTree tree, params object[] paramlist)
    {
      if (tree.Nodes.Count == 0) return new Unit(true);
      var selectNode = tree.Nodes[0];
      if (selectNode.Token.Type == TokenType.MINUS) selectNode = tree.Nodes[1];
      switch (selectNode.Token.Type)
      {
        case TokenType.FnWithArgs:
          return EvalFnWithArgs((ParseTree)selectNode, paramlist);
        case TokenType.VARIABLE:
          return EvalVariable((ParseTree)selectNode);
        case TokenType.Literal:
          return EvalLiteral((ParseTree)selectNode, paramlist);
        case TokenType.ParenthesizedExpression:
          return EvalParenthesizedExpression((ParseTree)selectNode, paramlist);
      }

      throw new System.ArgumentException();
    }

    protected override object EvalParenthesizedExpression(ParseTree tree, params object[] paramlist)
    {
      return EvalExpression((ParseTree)tree.Nodes[1], paramlist);
    }

    /// <summary>
    /// Returns the unit of the first child alone.
    /// </summary>
    protected override object EvalPowerExpression(ParseTree tree, params object[] paramlist)
    {
      return EvalPrimaryExpression((ParseTree)tree.Nodes[0], paramlist);
    }

    /// <summary>
    /// Children alternate operand and operator, and the fold runs left to right. For A*B/C the
    /// nodes are [A, *, B, /, C], giving (A×B)/C. Any operand without a unit stops the fold and
    /// returns null.
    /// </summary>
    protected override object EvalMultiplicativeExpression(ParseTree tree, params object[] paramlist)
    {
      var val = (Unit)EvalPowerExpression((ParseTree)tree.Nodes[0], paramlist);
      if (val == null) return null;
      if (tree.Nodes.Count <= 1) return val;
      IUnit returnVal = val;
      for (var i = 2; i <= tree.Nodes.Count - 1; i += 2)
      {
        var val2 = (Unit)EvalPowerExpression((ParseTree)tree.Nodes[i], paramlist);
        if (val2 == null) return null;
        switch (tree.Nodes[i - 1].Token.Type)
        {
          case TokenType.ASTERISK:
            returnVal = returnVal.Multiply(val2);
            break;
          case TokenType.SLASH:
            returnVal = returnVal.DivideBy(val2);
            break;
          default:
            throw new System.ArgumentException();
        }
      }

      return returnVal;
    }

    /// <summary>
    /// Compares the operands at child 0 and child 2. When they are Equivalent, the result comes
    /// from unitFromAddingOrSubtracting; when they are not, an error is recorded and the result is
    /// null.
    /// </summary>
    protected override object EvalAdditiveExpression(ParseTree tree, params object[] paramlist)
    {
      var val = (Unit)EvalMultiplicativeExpression((ParseTree)tree.Nodes[0], paramlist);
      if (val == null) return null;
      if (tree.Nodes.Count <= 1) return val;
      var val2 = (Unit)EvalMultiplicativeExpression((ParseTree)tree.Nodes[2], paramlist);
      if (val2 == null) return null;
      if (val.Equivalent(val2))
        switch (tree.Nodes[1].Token.Type)
        {
          case TokenType.PLUS:          
            return unitFromAddingOrSubtracting(val,val2);
          case TokenType.MINUS:
            return unitFromAddingOrSubtracting(val,val2, false);
          default:
            throw new System.InvalidOperationException("Can't evaluate an addition expression with the operator " +
                                                       tree.Nodes[1].Text);
        }

      Errors.Add(new ParseError("You are adding or subtracting something " + inOrHas(val.ExternalRepresentation) +
                                " from something " + inOrHas(val2.ExternalRepresentation), type: 1, pNode: tree));
      return null;
    }

    /// <summary>
    /// Subtracting two dates gives days. A date minus an unknown unit stays unknown, and an unknown
    /// minus a date gives days. In every other case the first unit is returned, or the second when
    /// the first is MatchAnything.
    /// </summary>
    private static IUnit unitFromAddingOrSubtracting(IUnit unit1, IUnit unit2, bool addition=true)
    {
      // Both dates and subtracting - so the result is in days
      if (unit1.IsDate && unit2.IsDate && !addition) return new Unit("days");
      if (!addition)
      {
        var unit1Unknown = unit1 is Unit && ((Unit)unit1).IsUnknown;
        var unit2Unknown = unit2 is Unit && ((Unit)unit2).IsUnknown;
        if (unit1.IsDate && unit2Unknown) return Unit.Unknown();
        if (unit1Unknown && unit2.IsDate) return new Unit("days");
      }
      if (unit1.MatchAnything) return unit2;
      return unit1;
    }

    /// <summary>
    /// Both sides must be Equivalent, and the left side's unit is returned.
    /// </summary>
    protected override object EvalConcatEpression(ParseTree tree, params object[] paramlist)
    {
      var val = (Unit)EvalAdditiveExpression((ParseTree)tree.Nodes[0], paramlist);
      if (val == null) return null;
      if (tree.Nodes.Count <= 1) return val;
      var val2 = (Unit)EvalAdditiveExpression((ParseTree)tree.Nodes[2], paramlist);
      if (val2 == null) return null;
      if (val.Equivalent(val2))
        return val;
      Errors.Add(new ParseError("You are adding or combining something " + inOrHas(val.ExternalRepresentation) +
                                " with something " + inOrHas(val2.ExternalRepresentation), type: 1, pNode: tree));
      return null;
    }

    /// <summary>
    /// A comparison of Equivalent units gives Unit(true), not the operands' unit.
    /// </summary>
    protected override object EvalRelationalExpression(ParseTree tree, params object[] paramlist)
    {
      var val = (Unit)EvalConcatEpression((ParseTree)tree.Nodes[0], paramlist);
      if (val == null) return null;
      if (tree.Nodes.Count <= 1) return val;
      var val2 = (Unit)EvalConcatEpression((ParseTree)tree.Nodes[2], paramlist);
      if (val2 == null) return null;
      if (val.Equivalent(val2)) return new Unit(true);
      Errors.Add(new ParseError("You are comparing something " + inOrHas(val.ExternalRepresentation) +
                                " with something " + inOrHas(val2.ExternalRepresentation), type: 1, pNode: tree));
      return null;
    }

    /// <summary>
    /// Builds the phrase used inside error messages, and says "that has no units" for a null or
    /// empty unit text.
    /// </summary>
    private static string inOrHas(string unitRep)
    {
      return string.IsNullOrEmpty(unitRep)? "that has no units" : "measured in " + unitRep;
    }
    
    /// <summary>
    /// An empty node gives null. When both sides match, the left side's unit is returned, unlike
    /// the relational case above.
    /// </summary>
    protected override object EvalEqualityExpression(ParseTree tree, params object[] paramlist)
    {
      if (tree.Nodes.Count == 0) return null;
      var val = (Unit)EvalRelationalExpression((ParseTree)tree.Nodes[0], paramlist);
      if (val == null) return null;
      if (tree.Nodes.Count <= 2) return val; //We have to use 2, otherwise units not matching anything would get compared.
      var val2 = (Unit)EvalRelationalExpression((ParseTree)tree.Nodes[2], paramlist);
      if (val2 == null) return null;
      if (val.Equivalent(val2)) return val;
      Errors.Add(new ParseError("You are comparing something " + inOrHas(val.ExternalRepresentation) +
                                " with something " + inOrHas(val2.ExternalRepresentation), type: 1, pNode: tree));
      return null;
    }

    /// <summary>
    /// Only an EqualityExpression child is accepted; any other child type throws.
    /// </summary>
    protected override object EvalExpression(ParseTree tree, params object[] paramlist)
    {
      if (tree.Nodes[0].Token.Type == TokenType.EqualityExpression)
        return EvalEqualityExpression((ParseTree)tree.Nodes[0], paramlist);
      throw new System.ArgumentException();
    }

    protected override object EvalParams(ParseTree tree,  params object[] paramlist)
    {
      // Children alternate argument and separator, so the count is (Count + 1) / 2; for example
      // five children give three arguments at indexes 0, 2 and 4.
      var p = ((tree.Nodes.Count + 1) / 2);
      var val = new Unit[p];
      var returnNull = false;
      // Every argument is evaluated even after one has failed, so each argument's errors are
      // recorded. The array is then replaced by null if any entry was null.
      for (var i = 0; i <= p - 1; i++)
      {
        val[i] = (Unit)EvalEqualityExpression((ParseTree)tree.Nodes[i * 2], paramlist);
        if (val[i] == null) returnNull = true;
      }

      return returnNull ? null : val;
    }

    protected override object EvalLiteral(ParseTree tree, params object[] paramlist)
    {
      return new Unit(true); // Numbers are a unit unto themselves, necessary for exponents, and functions which take arbitrary numbers of arguments
    }
  }
}
