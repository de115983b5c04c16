/*
 * Describes model factors (discount, flag and escalation) that each point at an equation node in a
 * project, held either as a live node or as a UniqueID prefix. The base class keeps the name, the
 * owning project and the node link, and finds the node lazily by prefix match. Setting the ID
 * clears the cached node, so the next read searches again. FlagDescription adds dates that are
 * either fixed DateTime values or other equation nodes, and the constructor used sets
 * LinkToExistingInputs to pick the mode. EscalationDescription maps two booleans to and from a
 * PeriodBasis.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using Newtonsoft.Json;

namespace ModelMaker
{
    /// <summary>
    /// Base for factor descriptions: either _factorNode or _factorNodeID is the source of truth,
    /// and a cached node always takes precedence over the stored ID.
    /// </summary>
    public abstract class FactorDescription : FenbeRo.IFactorDescription
    {
        /// <summary>
        /// Cached node: null until it is resolved or assigned, so reads fall back to searching by
        /// _factorNodeID.
        /// </summary>
        private FenbeRo.IEquationNode _factorNode = null;
        /// <summary>
        /// ID or ID prefix used to find the node while _factorNode is null.
        /// </summary>
        private string _factorNodeID;
        private string _name;
        [JsonIgnore]
        public virtual bool LinkToExistingInputs
        {
            get { return _linkToExistingInputs; }
            set { _linkToExistingInputs = value; }
        }
        /// <summary>
        /// False by default; the FlagDescription constructors set it to choose between fixed dates
        /// and linked date nodes.
        /// </summary>
        private bool _linkToExistingInputs;
        private FenbeRo.IProject _diag;
        /// <summary>
        /// Json.NET matches constructor parameters to serialized properties by name, so Name and
        /// Parent must keep their names.
        /// </summary>
        [JsonConstructor]
        public FactorDescription(string Name, IProject Parent)
        {
            this._name = Name;
            this._diag = Parent;
        }
        public IProject Parent
        {
            get { return _diag; }
            set { _diag = value; }
        }
        public string FactorNodeID {
            get
            {
                // Once a node is resolved or assigned, this returns that node's full UniqueID
                // rather than the prefix that was stored.
                if (_factorNode == null)
                    return _factorNodeID;
                else
                    return _factorNode.UniqueID;
            }
            set
            {
                // Clearing the cache makes the next FactorNode read search with the new ID;
                // without it the old node would keep being returned.
                _factorNodeID = value;
                _factorNode = null;
            }
        }

        public FenbeRo.IEquationNode FactorNode
        {
            get {
                // The search runs only when nothing is cached and an ID exists, and it matches
                // case-sensitive prefixes against every equation node.
                if (_factorNode == null && !string.IsNullOrEmpty(_factorNodeID))
                {
                    var x = _diag.EquationNodes().Where(node => { return node.UniqueID.StartsWith(_factorNodeID); });
                    // Only an unambiguous match is cached. With ID "AB" and nodes "AB1" and "AB2",
                    // nothing is cached and null is returned, and the search repeats on the next
                    // read.
                    if (x.Count() == 1)
                        _factorNode = x.First();
                }
                return _factorNode; }
            set {
                _factorNode = value;
                // Assigning null clears the cache but keeps the old ID, so the next read tries to
                // resolve that ID again.
                if (value != null)
                {
                    _factorNodeID = value.UniqueID;
                }
            }
        }

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }
        /// <summary>
        /// Resolves eagerly from the project passed in rather than Parent, searching only
        /// VariableNode entries. It throws InvalidOperationException when there is no ID or when
        /// the prefix does not match exactly one node.
        /// </summary>
        public void SetFactorNode(Object Parent)
        {
            IProject diag = (IProject)Parent;
            if (string.IsNullOrEmpty(_factorNodeID))
                throw new InvalidOperationException();
            // Both sides are upper-cased, so ID "ab" matches a node "AB12"; the FactorNode getter
            // would not match it.
            IEnumerable<VariableNode> x = diag.Nodes.OfType<VariableNode>().Where(node => { return node.UniqueID.ToUpper().StartsWith(_factorNodeID.ToUpper()); });
            if (x.Count() == 1)
            {
                _factorNode = x.First();
                return;
            }
            else
                throw new InvalidOperationException();
        }

    }

    /// <summary>
    /// Adds a base date, a discount rate and a period basis to the node link; all are plain
    /// settable values.
    /// </summary>
    public class DiscountDescription : FactorDescription, IDiscountDescription
    {
        public DiscountDescription(string Name, DateTime pBaseDate, double pDiscountRate, PeriodBasis pBasis, FenbeRo.IProject diag)
            : base(Name, diag)
        {
            this.BaseDate = pBaseDate;
            this.DiscountRate = pDiscountRate;
            this.Basis = pBasis;
        }
        public DateTime BaseDate { get; set; }
        public double DiscountRate { get; set; }
        public PeriodBasis Basis { get; set; }
    }

    /// <summary>
    /// A flag whose dates are either fixed DateTime values or equation nodes in the project; the
    /// constructor used decides which fields are filled and sets Type.
    /// </summary>
    public class FlagDescription : FactorDescription, IFlagDescription
    {
        private FlagType _myType;
        /// <summary>
        /// Period count, returned by EveryX only for Periodic flags.
        /// </summary>
        private int _noOfPeriods;
        private DateTime _date1;
        private DateTime _date2;
        /// <summary>
        /// Linked date nodes used when LinkToExistingInputs is true; they are filled directly by
        /// some constructors, or lazily from _date1ID and _date2ID.
        /// </summary>
        private IEquationNode _inputNode1;
        private IEquationNode _inputNode2;
        /// <summary>
        /// ID prefixes for the linked date nodes, resolved on the first read of FirstInputDate or
        /// SecondInputDate.
        /// </summary>
        private string _date1ID;
        private string _date2ID;
        [JsonIgnore]
        public override bool LinkToExistingInputs
        {
            get
            {
                return base.LinkToExistingInputs;
            }
            set
            {
                base.LinkToExistingInputs = value;
            }
        }
        /// <summary>
        /// Project searched when resolving date IDs; most constructors set it separately from the
        /// base Parent.
        /// </summary>
        private IProject _parent;
        /// <summary>
        /// Leaves the type, dates and link mode at their defaults.
        /// </summary>
        public FlagDescription(string name,IProject proj):base(name, proj)
        {
        }
        [JsonIgnore]
        public IEquationNode FirstInputDate
        {
            get
            {
                // Reading is allowed only in linked mode; for fixed-date flags this throws
                // InvalidOperationException instead of returning null.
                if (LinkToExistingInputs)
                {
                    if (_inputNode1 == null)
                    {
                      // Resolved once from _date1ID. A null result (no ID or no match) is not
                      // cached, so later reads retry.
                      _inputNode1  = getEqnNodeOfID(_parent, _date1ID);
                    }
                    return _inputNode1; 
                }
                throw new InvalidOperationException();
            }
        }
        [JsonIgnore]
        public IEquationNode SecondInputDate
        {
            get
            {
                if (LinkToExistingInputs)
                {
                    if (_inputNode2 == null)
                    {
                        _inputNode2  = getEqnNodeOfID(_parent, _date2ID);
                    }
                    return _inputNode2;
                }
                throw new InvalidOperationException();
            }
        }
        /// <summary>
        /// Unlike the base lookup, several prefix matches are accepted and the first in the
        /// project's order is returned; an empty ID or no match gives null.
        /// </summary>
        private IEquationNode getEqnNodeOfID(IProject pDiag, string IDStart)
        {
            if (string.IsNullOrEmpty(IDStart))
                return null;
            var x = pDiag.EquationNodes().Where(node => { return node.UniqueID.StartsWith(IDStart); });
            if (x.Any())
                return x.First();
            else
                return null;
        }

        /// <summary>
        /// Used by Json.NET. EveryX is stored as the period count, and the project is passed only to
        /// the base class.
        /// </summary>
        [JsonConstructor]
        public FlagDescription(string Name, FlagType Type, int EveryX, DateTime FirstDate, DateTime SecondDate, IEquationNode FirstInputDate, IEquationNode SecondInputDate, IProject Parent)
            :base(Name,Parent)
        {
            _myType = Type; _date1 = FirstDate; _date2 = SecondDate;
            _inputNode1 = FirstInputDate; _inputNode2 = SecondInputDate;
            _noOfPeriods = EveryX;
        }
        public FlagType Type
        {
            get { return _myType; }
            set { _myType = value; }
        }
        public DateTime FirstDate
        {
            get { return _date1; }
            set { _date1 = value; }
        }
        public DateTime SecondDate
        {
            // The second date is reported only for BetweenDate flags. Other types read
            // default(DateTime) even when _date2 holds a value, although the setter always stores
            // it.
            get { if (_myType == FlagType.BetweenDate)
                    return _date2;
                return default(DateTime);
            }
            set { _date2 = value; }
        }
        public int EveryX
        {
            // A Periodic flag with a stored count of 3 reads 3; an OnDate flag with the same
            // stored count reads 0.
            get { if (_myType == FlagType.Periodic)
                    return _noOfPeriods;
                return default(int);
            }
            set { _noOfPeriods = value; }
        }
        /// <summary>
        /// Builds a new single-date flag through the matching constructor; the current instance is
        /// not changed.
        /// </summary>
        public IFlagDescription Create(string Name, FlagType Type, DateTime Date1, string FlagNodeID, IProject diag)
        {
            return new FlagDescription(Name, Type, Date1, FlagNodeID, diag);
        }
        public FlagDescription(string Name, FlagType Type, DateTime Date1, string FlagNodeID, IProject diag):base(Name,diag)
        {
            // Single-date constructors accept only OnDate, UntilDate or AfterDate; BetweenDate and
            // Periodic have their own overloads and throw ArgumentOutOfRangeException here.
            if (Type == FlagType.OnDate || Type == FlagType.UntilDate || Type == FlagType.AfterDate)
            {
                this._date1 = Date1;
                this._myType = Type;
                // Assigned through the property so that any cached node is cleared.
                FactorNodeID = FlagNodeID;
            }
            else
                throw new ArgumentOutOfRangeException();
            this._parent = diag;
            // Fixed-date mode, so FirstInputDate and SecondInputDate throw.
            base.LinkToExistingInputs = false;
        }
        public IFlagDescription Create(string Name, DateTime Date1, DateTime Date2, string FlagNodeID, IProject diag)
        {
            return new FlagDescription(Name, Date1, Date2, FlagNodeID, diag); 
        }

        public IFlagDescription Create(string Name, DateTime Date1, int periodicity, string FlagNodeID, IProject diag)
        {
            return new FlagDescription(Name, Date1, periodicity, FlagNodeID, diag);
        }

        /// <summary>
        /// Explicit interface implementation of the two-date Create; it builds the same fixed-date
        /// BetweenDate flag as the public overload.
        /// </summary>
        IFlagDescription IFlagDescription.Create(string Name, DateTime Date1, DateTime date2, string FlagNodeID, IProject diag)
        {
            return new FlagDescription(Name, Date1, date2, FlagNodeID, diag);
        }

        /// <summary>
        /// Fixed two-date BetweenDate flag; the project is stored through the base Parent property.
        /// </summary>
        public FlagDescription(string Name, DateTime Date1, DateTime Date2, string FlagNodeID, IProject diag):base(Name,diag)
        {
            this._date1 = Date1;
            this._date2 =  Date2;
            this._myType = FlagType.BetweenDate;
            FactorNodeID = FlagNodeID;
            base.LinkToExistingInputs = false;
            Parent = diag;
        }

        /// <summary>
        /// Linked single-date flag that is given the node itself, so no ID lookup is needed.
        /// </summary>
        public FlagDescription(string Name, FlagType Type, IEquationNode Date1, string FlagNodeID, IProject diag):base(Name,diag)
        {
            if (Type == FlagType.OnDate || Type == FlagType.UntilDate || Type == FlagType.AfterDate)
            {
                this._inputNode1 = Date1;
                this._myType = Type;
                FactorNodeID = FlagNodeID;
            }
            else
                throw new ArgumentOutOfRangeException();
            this._parent = diag;
            base.LinkToExistingInputs = true;
        }

        /// <summary>
        /// Linked single-date flag given an ID prefix; the node is looked up on the first read of
        /// FirstInputDate.
        /// </summary>
        public FlagDescription(string Name, FlagType Type, string Date1ID, string FlagNodeID, IProject diag) : base(Name,diag)
        {
            if (Type == FlagType.OnDate || Type == FlagType.UntilDate || Type == FlagType.AfterDate)
            {
                this._date1ID = Date1ID;
                this._myType = Type;
                FactorNodeID = FlagNodeID;
            }
            else
                throw new ArgumentOutOfRangeException();
            this._parent = diag;
            base.LinkToExistingInputs = true;
        }
        /// <summary>
        /// Linked BetweenDate flag given ID prefixes; each date node is resolved independently on
        /// its first read.
        /// </summary>
        public FlagDescription(string Name, string Date1ID, string Date2ID, string FlagNodeID, IProject diag):base(Name,diag)
        {
            this._date1ID = Date1ID;
            this._date2ID = Date2ID;
            this._myType = FlagType.BetweenDate;
            FactorNodeID = FlagNodeID;
            base.LinkToExistingInputs = true;
            this._parent = diag;
        }

        public FlagDescription(string Name, IEquationNode Date1, IEquationNode Date2, string FlagNodeID, IProject diag) : base(Name,diag)
        {
            this._inputNode1 = Date1;
            this._inputNode2 = Date2;
            this._myType = FlagType.BetweenDate;
            FactorNodeID = FlagNodeID;
            this._parent = diag;
            base.LinkToExistingInputs = true;
        }

        /// <summary>
        /// Periodic flag from a fixed first date; frequency is stored as the period count that
        /// EveryX returns.
        /// </summary>
        public FlagDescription(string Name, DateTime firstDate, int frequency, string flagNodeID, IProject diag) : base(Name,diag)
        {
            this._myType = FlagType.Periodic;
            this._date1 = firstDate;
            this._noOfPeriods = frequency;
            FactorNodeID = flagNodeID;
            base.LinkToExistingInputs = false;
            this._parent = diag;
        }

        /// <summary>
        /// Periodic flag whose first date is a linked node rather than a fixed value.
        /// </summary>
        public FlagDescription(string Name, IEquationNode Date1, int frequency, string flagNodeID, IProject diag) : base(Name,diag)
        {
            this._myType = FlagType.Periodic;
            this._inputNode1 = Date1;
            this._noOfPeriods = frequency;
            FactorNodeID = flagNodeID;
            base.LinkToExistingInputs = true;
            this._parent = diag;
        }
    }

    /// <summary>
    /// Escalation settings around the node link. RateBasis defaults to Year, and
    /// EscalationFrequency is nullable, so null means no frequency has been set.
    /// </summary>
    public class EscalationDescription : FactorDescription, IEscalationDescription
    { 
        public EscalationDescription(string Name, FenbeRo.IProject diag) : base(Name, diag) { }
        public DateTime BaseDate { get { return _baseDate; } set { _baseDate = value; } }
        public DateTime FirstEscalationDate { get { return _firstEscalationDate; } set { _firstEscalationDate = value; } }
        public bool AllowMidPeriod { get; set; }
        public bool AllowStartPeriod { get; set; }
        private timeStep _rateBasis= timeStep.Year;
        public timeStep? EscalationFrequency
        { get; set; }
        public double EscalationRate
        { get; set; }
        public timeStep RateBasis
        {
            get { return _rateBasis; }
            set { _rateBasis = value; }
        }
        public PeriodBasis Basis
        {
            get {
                // Derived from the two flags: mid and start allowed gives BasisStart, mid only
                // gives BasisMid, and no mid gives BasisEnd whatever AllowStartPeriod holds.
                if (AllowMidPeriod)
                {
                    if (AllowStartPeriod)
                        return PeriodBasis.BasisStart;
                    else
                        return PeriodBasis.BasisMid;
                }
                else
                    return PeriodBasis.BasisEnd;
                }
            set {
                // The setter writes both flags so the getter returns the same value. BasisEnd sets
                // AllowStartPeriod to true, which the getter ignores once AllowMidPeriod is false.
                switch (value)
                {
                    case PeriodBasis.BasisStart:
                        AllowMidPeriod = true;
                        AllowStartPeriod = true;
                        break;
                    case PeriodBasis.BasisMid:
                        AllowMidPeriod = true;
                        AllowStartPeriod = false;
                        break;
                    case PeriodBasis.BasisEnd:
                        AllowMidPeriod = false;
                        AllowStartPeriod = true;
                        break;
                    default:
                        // Any other PeriodBasis value throws ArgumentException and leaves both
                        // flags unchanged.
                        throw new ArgumentException();
                }
            }
        }

        private DateTime _baseDate;
        private DateTime _firstEscalationDate;
    }
}
