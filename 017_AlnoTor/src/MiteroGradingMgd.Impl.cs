using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using AlnoTor;

namespace AlnoTor
{
    public partial class MiteroGradingMgd
    {
        /// <summary>
        /// Wraps a new native grading that this wrapper owns; it has no rules and no index until
        /// Create adds it to the engine.
        /// </summary>
        public unsafe MiteroGradingMgd() : base(MiteroDbGrading.New(), true, false)
        {
            m_rules = new List<MiteroGradingRuleMgd>();
        }

        /// <summary>
        /// Points this wrapper at the created grading with that index and rebuilds the rules from
        /// it; false if the engine has no such grading.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool Init(int idx)
        {
            MiteroDbGrading* pGrading = NativeMethods.Find(idx);
            if (pGrading == null)
            {
                return false;
            }
            if (pGrading != UnmanagedObject)
            {
                ReleaseUnmanaged();
                UnmanagedObject = pGrading;
                AutoDelete = false;
                IsDisposed = false;
            }
            List<MiteroGradingRuleMgd> rules = new List<MiteroGradingRuleMgd>();
            foreach (IntPtr pRule in MiteroDbGrading.Rules(pGrading))
            {
                MiteroGradingRuleMgd rule = new MiteroGradingRuleMgd((void*)pRule, false);
                rule.Parent = this;
                rules.Add(rule);
            }
            m_rules = rules;
            GC.KeepAlive(this);
            return true;
        }

        private unsafe void ReleaseUnmanaged()
        {
            if (AutoDelete && !IsDisposed)
            {
                MiteroDbGrading.Delete((MiteroDbGrading*)UnmanagedObject);
            }
            IsDisposed = true;
        }
    }
}
