/*
 * Remembers, for pairs of model variables, whether the first has been found to depend on the
 * second, so repeated dependency searches can skip work. Two maps from a main variable to a list
 * of other variables hold the positive and negative findings. Callers flag results and later read
 * them back as true, false or unknown.
 */
using FenbeRo;
using System.Collections.Generic;

namespace ModelMaker
{
    class DependencyCache
    {
        Dictionary<ISourceModelVariable, List<ISourceModelVariable>> _dependsOn;
        Dictionary<ISourceModelVariable, List<ISourceModelVariable>> _doesntDependOn;
        public DependencyCache()
        {
            _dependsOn = new Dictionary<ISourceModelVariable, List<ISourceModelVariable>>();
            _doesntDependOn = new Dictionary<ISourceModelVariable, List<ISourceModelVariable>>();
        }
        /// <summary>
        /// Returns null when neither map holds the pair. A pair flagged in both maps reads as true,
        /// because the positive map is checked first.
        /// </summary>
        public bool? DependsOn(ISourceModelVariable mainVar, ISourceModelVariable possiblePrec)
        {
            bool xDependsOnY = isInCache(_dependsOn, mainVar, possiblePrec);
            if (xDependsOnY) return true;
            if (isInCache(_doesntDependOn, mainVar, possiblePrec)) return false;
            return null;
        }

        private bool isInCache(Dictionary<ISourceModelVariable, List<ISourceModelVariable>> pCache, ISourceModelVariable mainVar, ISourceModelVariable possiblePrec)
        {
            return pCache.ContainsKey(mainVar) && (pCache[mainVar].Contains(possiblePrec));
        }

        public void FlasAsDoesntDependOn(ISourceModelVariable mainVar, ISourceModelVariable definitePrec)
        {
            flagDependsOrNot(mainVar, definitePrec, _doesntDependOn);
        }
        public void FlagAsDependsOn(ISourceModelVariable mainVar, ISourceModelVariable definitePrec)
        {
            flagDependsOrNot(mainVar, definitePrec, _dependsOn);
        }
        /// <summary>
        /// Creates the list on first use of a main variable and skips duplicates, so each list
        /// holds a given precedent at most once.
        /// </summary>
        private void flagDependsOrNot(ISourceModelVariable mainVar, ISourceModelVariable definitePrec, Dictionary<ISourceModelVariable, List<ISourceModelVariable>> pCache)
        {
            if (pCache.ContainsKey(mainVar))
            {
                if (!(pCache[mainVar].Contains(definitePrec)))
                    pCache[mainVar].Add(definitePrec);
            }
            else
            {
                List<ISourceModelVariable> temp = new List<ISourceModelVariable>();
                temp.Add(definitePrec);
                
                    pCache.Add(mainVar, temp);
            }
        }

    }
}
