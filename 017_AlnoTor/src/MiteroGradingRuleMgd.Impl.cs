using System;
using System.Collections.Generic;
using AlnoTor;

namespace AlnoTor
{
    public partial class MiteroGradingRuleMgd
    {
        /// <summary>
        /// Copies the native rule's boundaries and previous rules, and wraps its subrules (owned by
        /// the native rule) with this rule as their Parent.
        /// </summary>
        private unsafe void Init(MiteroDbGradingRule* pRule)
        {
            MiteroDbGradingRule.Data data = MiteroDbGradingRule.Lists(pRule);
            m_innerBoundaries = new List<int>(data.InnerBoundaries);
            m_outerBoundaries = new List<int>(data.OuterBoundaries);
            m_previous = new List<int>(data.Previous);
            List<MiteroGradingSubruleMgd> subrules = new List<MiteroGradingSubruleMgd>();
            foreach (IntPtr pSubrule in data.Subrules)
            {
                subrules.Add(new MiteroGradingSubruleMgd((void*)pSubrule, false));
            }
            Subrules = subrules;
        }

        private unsafe void ReleaseUnmanaged()
        {
            if (AutoDelete && !IsDisposed)
            {
                MiteroDbGradingRule.Delete((MiteroDbGradingRule*)UnmanagedObject);
            }
            IsDisposed = true;
        }
    }
}
