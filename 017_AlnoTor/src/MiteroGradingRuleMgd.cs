/*
 * Wraps a native grading rule and keeps managed lists that belong to it: index lists for inner
 * boundaries, outer boundaries and previous entries, plus the rule's subrules. The constructor
 * marks the wrapper as not disposed and passes the native rule pointer to Init. Assigning Subrules
 * links each subrule back to this rule through Parent. Disposal uses the same Dispose(bool)
 * pattern as the grading wrapper.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using AlnoTor;

namespace AlnoTor
{
    public partial class MiteroGradingRuleMgd : MiteroBaseGradingMgd, IDisposable
    {
        public enum EAngleFormatMgd
        {
            eRiseRun,
            eRunRise,
            ePercent,
            eDegrees,
            eRadians
        }

        public enum EGradingFillCutTypeMgd
        {
            eGradingNormalFillCut,
            eGradingNormalOnlyFill,
            eGradingNormalOnlyCut,
            eGradingNormalPreferFill,
            eGradingNormalPreferCut
        }

        public enum EGradingSolidDrawTypeMgd
        {
            /// <summary>
            /// Because eGradingCreateNone is -1, eGradingCreateMesh is 0 and eGradingCreateSolid is
            /// 1.
            /// </summary>
            eGradingCreateNone = -1,
            eGradingCreateMesh,
            eGradingCreateSolid
        }

        public enum EGradingSolidSubTypeMgd
        {
            eGradingSolidUndefined = -1,
            eGradingSolidSurfaceAndSurface,
            eGradingSolidSurfaceAndDepth,
            eGradingSolidSurfaceAndElevation
        }

        /// <summary>
        /// The values have gaps, and each unassigned member counts up from the one before it. So
        /// eDrape is 0 and eOffsetRelElevation is 5. Then come eOffsetOnSurface 10 and
        /// eConnectDaylights 50, eCreateSurface 100 followed by 101 and 102, and eCorridor 1001.
        /// Code that stores or casts these must use the numbers, not the positions.
        /// </summary>
        public enum EGradingTypeMgd
        {
            eNone = -1,
            eDrape,
            eSlopeSurface,
            eSlopeAbsElevation,
            eSlopeRelElevation,
            eOffsetSlope,
            eOffsetRelElevation,
            eOffsetOnSurface = 10,
            eConnectDaylights = 50,
            eCreateSurface = 100,
            eCreateSolidFromSurface,
            eCreateSolidFromDaylights,
            eCorridor = 1001
        }

        /// <summary>
        /// The disposed flag is always false at construction. Init then reads the native rule
        /// through the pointer just stored in the base class.
        /// </summary>
        public unsafe MiteroGradingRuleMgd(void* unmgdRule, 
            [param: MarshalAs(UnmanagedType.U1)] bool autoDelete) :
            base(unmgdRule, autoDelete, false)
        {
            Init((MiteroDbGradingRule*)(UnmanagedObject));
            GC.KeepAlive(this);
        }

        private void DisposeManaged()
        {
            if (!IsDisposed)
            {
                this.ReleaseUnmanaged();
            }
        }

        public List<int> InnerBoundaries
        {
            get
            {
                return this.m_innerBoundaries;
            }

            set
            {
                this.m_innerBoundaries = value;
            }
        }

        public List<int> OuterBoundaries
        {
            get
            {
                return this.m_outerBoundaries;
            }

            set
            {
                this.m_outerBoundaries = value;
            }
        }

        public List<int> Previous
        {
            get
            {
                return this.m_previous;
            }

            set
            {
                this.m_previous = value;
            }
        }

        /// <summary>
        /// The setter stores the list, then makes each subrule's Parent point to this rule. An
        /// empty list links nothing, and null throws as soon as the enumeration dereferences it.
        /// Subrules added to the list later through the getter are not linked this way.
        /// </summary>
        public List<MiteroGradingSubruleMgd> Subrules
        {
            get
            {
                return this.m_subrules;
            }

            set
            {
                this.m_subrules = value;
                List<MiteroGradingSubruleMgd>.Enumerator enumerator = value.GetEnumerator();
                if (enumerator.MoveNext())
                {
                    do
                    {
                        enumerator.Current.Parent = this;
                    } while (enumerator.MoveNext());
                }
            }
        }

        protected virtual void Dispose([param: MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                if (!IsDisposed)
                {
                    this.ReleaseUnmanaged();
                }
            }
            else
            {
                this.ReleaseUnmanaged();
            }
        }

        public void Dispose()
        {
            this.Dispose(disposing: true);
            GC.SuppressFinalize(this);
            GC.KeepAlive(this);
        }

        protected List<MiteroGradingSubruleMgd> m_subrules;
        private List<int> m_innerBoundaries;
        private List<int> m_outerBoundaries;
        private List<int> m_previous;
    }
}
