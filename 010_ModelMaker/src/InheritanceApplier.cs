/*
 * Resolves the dimensions a model variable inherits by recursing through its precedents. Each
 * public call resets the path stack and, unless told otherwise, the cache. pInheritedDimensions
 * then does one of several things: redirect an opening-balance pointer to its balance, trim
 * collapsed dimensions to those the precedents carry, copy expanded ones, or merge precedents,
 * sum-of-above or the variable's own dimensions. It caches each result and returns null when it
 * meets a cycle.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using FenbeRo;

namespace ModelMaker
{
    internal class InheritanceApplier : IInheritanceApplier
    {
        /// <summary>
        /// Every constructor call sets this, so it points at the most recently built applier until
        /// RestoreInstance puts another one back.
        /// </summary>
        public static IInheritanceApplier Instance { get; private set; }
		
        public InheritanceApplier()
        {
			Instance = this;
        }
		
		internal static void RestoreInstance(IInheritanceApplier instance) {
			Instance = instance;
		}

        private List<ISourceModelVariable> _collapsedVariables = new List<ISourceModelVariable>();

        public List<ISourceModelVariable> CollapsedVariables
        {
            get { return _collapsedVariables; }
            // A null assignment is replaced by an empty list, so the getter never hands out null.
            set
            {
                _collapsedVariables = value;
                if (value == null)
                    _collapsedVariables = new List<ISourceModelVariable>();
            }
        }

        /// <summary>
        /// Variables on the current recursion path; rebuilt on every public call and used to detect
        /// cycles.
        /// </summary>
        private Stack<ISourceModelVariable> _pathBeingSearched;
        /// <summary>
        /// Memoised result per variable; it survives between calls only when clearCache is false.
        /// </summary>
        private Dictionary<ISourceModelVariable, MMDimensions> _dimensionCache;

        public MMDimensions InheritedDimensions(ISourceModelVariable pVar)
        {
            return InheritedDimensions(pVar, clearCache: true);
        }

        public MMDimensions InheritedDimensions(ISourceModelVariable pVar, bool clearCache)
        {
            if (clearCache || _dimensionCache == null)
                _dimensionCache = new Dictionary<ISourceModelVariable, MMDimensions>();

            _pathBeingSearched = new Stack<ISourceModelVariable>();
            return pInheritedDimensions(pVar);
        }

        private MMDimensions pInheritedDimensions(ISourceModelVariable pVar)
        {
            // A variable already on the path means a cycle, so null is returned instead of
            // recursing forever.
            if (_pathBeingSearched.Contains(pVar))
            {
                return null;
            }
            _pathBeingSearched.Push(pVar);

            if (pVar.IsOpeningBalancePointer)
            {
                // Popped before redirecting, so the pointer leaves the path; its result comes from
                // the balance and is not cached under the pointer.
                _pathBeingSearched.Pop();
                return pInheritedDimensions(pVar.MyBalance);
            }

            if (_dimensionCache.ContainsKey(pVar))
            {
                _pathBeingSearched.Pop();
                return _dimensionCache[pVar];
            }

            MMDimensions dims;

            if (pVar.HasCollapsedDimensions)
            {
                // Popped early because this branch does not recurse. Example: Dimensions {Region,
                // Product}, one precedent carrying only Region, and ExpandedDimensions {Year} give
                // {Region, Year}.
                _pathBeingSearched.Pop();
                var cols = trimAnyDimensionsNotInPrecs(pVar);
                if (pVar.HasExpandedDimensions)
                    foreach (var collapsedDimension in pVar.ExpandedDimensions)
                        if (!cols.Contains(collapsedDimension))
                            cols.Add(collapsedDimension);
                _dimensionCache.Add(pVar, cols);
                return cols;
            }
            else if (pVar.HasExpandedDimensions)
            {
                dims = new MMDimensions();

                foreach (var dim in pVar.ExpandedDimensions)
                    dims.Add(dim);

                _pathBeingSearched.Pop();
                _dimensionCache.Add(pVar, dims);


                return dims;
            }
            if (pVar.HasPrecedentsOtherThanTime)
            {
                dims = new MMDimensions();
                foreach (var prec in pVar.UsedFunctions.Values)
                    dims.MergeRange(pInheritedDimensions(prec));
            }
            else if (pVar.IsSumOfAbove)
            {
                dims = sumOfAboveDimensions(pVar);
                // The computed sum-of-above dimensions are also written back onto the variable
                // itself.
                pVar.Dimensions = dims;
            }
            else
                dims = pVar.Dimensions;

            _pathBeingSearched.Pop();
            _dimensionCache.Add(pVar, dims);
            return dims;
        }

        private MMDimensions trimAnyDimensionsNotInPrecs(ISourceModelVariable pVar)
        {
            var newDims = new MMDimensions();
            // A variable without dimensions of its own yields null rather than an empty set.
            if (!pVar.HasDimensions)
                return null;
            // A dimension is kept only if some precedent with dimensions also contains it; order
            // follows pVar.Dimensions.
            foreach (var dim in pVar.Dimensions)
            {
                var found = false;
                foreach (var prec in pVar.UsedFunctions)
                    if (prec.Value.HasDimensions && prec.Value.Dimensions.Contains(dim))
                    {
                        found = true;
                        break;
                    }
                if (found)
                    newDims.Add(dim);
            }
            return newDims;
        }

        private MMDimensions sumOfAboveDimensions(ISourceModelVariable pVar)
        {
            var sameDimsAsAbove = new MMDimensions();
            // Stays empty unless the option allows dimensioned sum-of-above and a list of above
            // variables exists.
            if (ModelMakerOptions.SumOfAboveCanHaveDimensions && pVar.UsedFunctionsForSumOfAbove != null)
                foreach (var variable in pVar.UsedFunctionsForSumOfAbove)
                    sameDimsAsAbove.MergeRange(pInheritedDimensions(variable));
            return sameDimsAsAbove;
        }
    }
}
