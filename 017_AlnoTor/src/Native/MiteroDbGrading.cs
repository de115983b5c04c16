// Stand-in for the native grading objects of the host's grading engine (MiteroDbGrading and
// MiteroDbGradingRule of MiteroGradingAcad.arx), which cannot be had. They live in unmanaged
// memory (Marshal.AllocHGlobal) like the native ones, keep the grading's settings and rules, and
// let the managed wrappers run; nothing is computed or drawn.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace AlnoTor
{
    /// <summary>
    /// A native grading: its settings, its index in the engine (-1 until created) and its rules.
    /// </summary>
    public unsafe struct MiteroDbGrading
    {
        internal int Idx;
        internal double SegMaxLength;
        internal double SegMaxAngle;
        internal double SegMaxArcError;
        internal bool DrawRays;
        internal bool DrawSurface;
        internal bool DrawInfill;
        internal bool JoinSurface;
        internal bool MakeHole;
        internal bool GripEnabled;
        internal bool GroupEnabled;
        internal bool CollinearFilter;
        internal bool RegionGripEnabled;
        internal bool DrawBreaks;
        internal civilGrading.EGradingCornerType CornerType;
        internal civilGrading.EGradingProfileAlignment ProfileAlignment;
        private IntPtr m_rules;

        public static MiteroDbGrading* New()
        {
            MiteroDbGrading* grading = (MiteroDbGrading*)Marshal.AllocHGlobal(sizeof(MiteroDbGrading));
            *grading = default(MiteroDbGrading);
            grading->Idx = -1;
            grading->m_rules = GCHandle.ToIntPtr(GCHandle.Alloc(new List<IntPtr>()));
            return grading;
        }

        /// <summary>
        /// Deletes the grading with its rules and takes it out of the engine.
        /// </summary>
        public static void Delete(MiteroDbGrading* grading)
        {
            NativeMethods.Forget(grading);
            foreach (IntPtr rule in Rules(grading))
            {
                MiteroDbGradingRule.Delete((MiteroDbGradingRule*)rule);
            }
            GCHandle.FromIntPtr(grading->m_rules).Free();
            Marshal.FreeHGlobal((IntPtr)grading);
        }

        /// <summary>
        /// The rules the grading owns, in order; a rule erased from the grading is deleted.
        /// </summary>
        public static List<IntPtr> Rules(MiteroDbGrading* grading)
        {
            return (List<IntPtr>)GCHandle.FromIntPtr(grading->m_rules).Target;
        }

        public static void AddRule(MiteroDbGrading* grading, MiteroDbGradingRule* rule)
        {
            Rules(grading).Add((IntPtr)rule);
        }
    }

    /// <summary>
    /// A native grading rule: its subrules (native memory it owns), boundaries and previous rules.
    /// </summary>
    public unsafe struct MiteroDbGradingRule
    {
        private IntPtr m_data;

        public static MiteroDbGradingRule* New()
        {
            MiteroDbGradingRule* rule = (MiteroDbGradingRule*)Marshal.AllocHGlobal(sizeof(MiteroDbGradingRule));
            rule->m_data = GCHandle.ToIntPtr(GCHandle.Alloc(new Data()));
            return rule;
        }

        public static void Delete(MiteroDbGradingRule* rule)
        {
            foreach (IntPtr subrule in Lists(rule).Subrules)
            {
                Marshal.FreeHGlobal(subrule);
            }
            GCHandle.FromIntPtr(rule->m_data).Free();
            Marshal.FreeHGlobal((IntPtr)rule);
        }

        public static Data Lists(MiteroDbGradingRule* rule)
        {
            return (Data)GCHandle.FromIntPtr(rule->m_data).Target;
        }

        public sealed class Data
        {
            public readonly List<IntPtr> Subrules = new List<IntPtr>();
            public readonly List<int> InnerBoundaries = new List<int>();
            public readonly List<int> OuterBoundaries = new List<int>();
            public readonly List<int> Previous = new List<int>();
        }
    }
}
