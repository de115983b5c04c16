/*
 * Wraps a native grading object so managed code can read and change its settings and keep a
 * managed list of its rules. Almost every property casts UnmanagedObject to MiteroDbGrading* and
 * forwards to a matching NativeMethods getter or setter. It then calls GC.KeepAlive(this) so the
 * wrapper stays reachable until the native call has returned. Rule wrappers live in m_rules, which
 * Init(idx, ruleCount) trims and which Erase sends back through Init. Disposal follows the
 * Dispose(bool) pattern and releases the native object through ReleaseUnmanaged.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using AlnoTor;

namespace AlnoTor
{
    public partial class MiteroGradingMgd : MiteroBaseGradingMgd, IDisposable
    {
        /// <summary>
        /// CornerType converts this to and from civilGrading.EGradingCornerType by a plain numeric
        /// cast. The declaration order is therefore the mapping: rounded 0, sharp 1, old 2.
        /// Reordering the members changes which native value is sent.
        /// </summary>
        public enum EGradingCornerTypeMgd
        {
            eGradingRoundedCorners,
            eGradingSharpCorners,
            eGradingOldCorners
        }

        public enum EGradingJoinModeMgd
        {
            eGradingJoinUpdate,
            eGradingJoinPreview
        }

        /// <summary>
        /// ProfileAlignment casts this numerically in the same way: vertical 0, orthogonal 1.
        /// </summary>
        public enum EGradingProfileAlignment
        {
            eGradingVertical,
            eGradingOrthogonal
        }

        /// <summary>
        /// Releases the native object unless IsDisposed is already true, the same check as the
        /// disposing branch of Dispose(bool).
        /// </summary>
        private void DisposeManaged()
        {
            if (!IsDisposed)
            {
                this.ReleaseUnmanaged();
            }
        }

        /// <summary>
        /// Passes the grading's native pointer to CreateGrading and returns the native integer
        /// unchanged, without turning it into a bool.
        /// </summary>
        public static unsafe int Create(MiteroGradingMgd grading)
        {
            return NativeMethods.CreateGrading((MiteroDbGrading*)(grading.UnmanagedObject));
        }

        /// <summary>
        /// Runs Init(idx), and only when that succeeds and ruleCount is not negative does it cut
        /// m_rules down to its first ruleCount entries. Example: with 5 rules and ruleCount 3,
        /// RemoveRange(3, 2) keeps indices 0 to 2. A ruleCount of 5 or more, or of -1, leaves the
        /// list as it is. The result of Init(idx) is returned in every case.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool Init(int idx, int ruleCount)
        {
            bool flag = Init(idx);
            if (flag && ruleCount >= 0)
            {
                if (ruleCount < m_rules.Count)
                {
                    m_rules.RemoveRange(ruleCount, m_rules.Count - ruleCount);
                }
            }
            GC.KeepAlive(this);
            return flag;
        }

        /// <summary>
        /// This is the grading's index as the native object holds it; only derived code may change
        /// it.
        /// </summary>
        public unsafe int Idx
        {
            get
            {
                int result = NativeMethods.GetIdx((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            protected set
            {
                NativeMethods.SetIdx((MiteroDbGrading*)(UnmanagedObject), value);
            }
        }

        /// <summary>
        /// These three segmentation limits are stored on the native side. The wrapper checks no
        /// range, so any double, including zero or a negative value, reaches the native setter.
        /// </summary>
        public unsafe double SegMaxLength
        {
            get
            {
                double result = NativeMethods.GetSegMaxLength((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            set
            {
                NativeMethods.SetSegMaxLength((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        public unsafe double SegMaxAngle
        {
            get
            {
                double result = NativeMethods.GetSegMaxAngle((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            set
            {
                NativeMethods.SetSegMaxAngle((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        public unsafe double SegMaxArcError
        {
            get
            {
                double result = NativeMethods.GetSegMaxArcError((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            set
            {
                NativeMethods.SetSegMaxArcError((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        /// <summary>
        /// This and the following boolean flags marshal as one-byte (U1) values and pass straight
        /// through to their native getter and setter.
        /// </summary>
        public unsafe bool DrawRays
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool result = NativeMethods.GetDrawRays((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                NativeMethods.SetDrawRays((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        public unsafe bool DrawSurface
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool result = NativeMethods.GetDrawSurface((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                NativeMethods.SetDrawSurface((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        public unsafe bool DrawInfill
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool result = NativeMethods.GetDrawInfill((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                NativeMethods.SetDrawInfill((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        public unsafe bool JoinSurface
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool result = NativeMethods.GetJoinSurface((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                NativeMethods.SetJoinSurface((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        /// <summary>
        /// Fixed at false, with no native call and no setter, unlike the other Draw flags.
        /// </summary>
        public bool DrawSolid
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return false;
            }
        }

        public unsafe bool MakeHole
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool result = NativeMethods.GetMakeHole((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                NativeMethods.SetMakeHole((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        public unsafe bool GripEnabled
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool result = NativeMethods.GetGripEnabled((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                NativeMethods.SetGripEnabled((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        public unsafe bool GroupEnabled
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool result = NativeMethods.GetGroupEnabled((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                NativeMethods.SetGroupEnabled((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        /// <summary>
        /// The native value is cast to EGradingCornerTypeMgd without any check. An unknown native
        /// value gives an undeclared enum value instead of an error.
        /// </summary>
        public unsafe EGradingCornerTypeMgd CornerType
        {
            get
            {
                civilGrading.EGradingCornerType result = NativeMethods.GetCornerType((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return (EGradingCornerTypeMgd)result;
            }

            set
            {
                NativeMethods.SetCornerType((MiteroDbGrading*)(UnmanagedObject), (civilGrading.EGradingCornerType)value);
                GC.KeepAlive(this);
            }
        }

        public unsafe bool CollinearFiler
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool result = NativeMethods.GetCollinearFilter((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                NativeMethods.SetCollinearFilter((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        public unsafe bool RegionGripEnabled
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool result = NativeMethods.GetRegionGripEnabled((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                NativeMethods.SetRegionGripEnabled((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        /// <summary>
        /// Uses the same unchecked numeric cast in both directions as CornerType.
        /// </summary>
        public unsafe EGradingProfileAlignment ProfileAlignment
        {
            get
            {
                civilGrading.EGradingProfileAlignment result = NativeMethods.GetProfileAlignment((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return (EGradingProfileAlignment)result;
            }

            set
            {
                NativeMethods.SetProfileAlignment((MiteroDbGrading*)(UnmanagedObject), (civilGrading.EGradingProfileAlignment)value);
                GC.KeepAlive(this);
            }
        }

        public unsafe bool DrawBreaks
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool result = NativeMethods.GetDrawBreaks((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                return result;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                NativeMethods.SetDrawBreaks((MiteroDbGrading*)(UnmanagedObject), value);
                GC.KeepAlive(this);
            }
        }

        /// <summary>
        /// Returns the live list, not a copy. Adding or removing entries changes the rules this
        /// grading holds, and a later trim in Init(idx, ruleCount) or an Erase can change what the
        /// caller sees.
        /// </summary>
        public List<MiteroGradingRuleMgd> GetRules()
        {
            return m_rules;
        }

        /// <summary>
        /// Asks the native side to erase, passing subIndex and incReactor through; a positive
        /// native result counts as success. On success the index is read again from the native
        /// object and Init runs with that post-erase index. On failure nothing on the managed side
        /// changes.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool Erase(ulong subIndex,
            [param:MarshalAs(UnmanagedType.U1)] bool incReactor)
        {
            bool erased = NativeMethods.EraseGrading((MiteroDbGrading*)(UnmanagedObject), subIndex, incReactor) > 0;
            if (erased)
            {
                int idx = NativeMethods.GetIdx((MiteroDbGrading*)(UnmanagedObject));
                GC.KeepAlive(this);
                Init(idx);
            }
            return erased;
        }

        /// <summary>
        /// Lets derived classes replace the whole list; GetRules then returns whichever list was
        /// set last.
        /// </summary>
        protected List<MiteroGradingRuleMgd> Rules
        {
            get
            {
                return this.m_rules;
            }

            set
            {
                this.m_rules = value;
            }
        }

        /// <summary>
        /// With disposing true, the native object is released only if IsDisposed is not yet set.
        /// With disposing false, ReleaseUnmanaged runs without that check.
        /// </summary>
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

        /// <summary>
        /// Runs the disposing path first, then suppresses finalization because the native object
        /// has already been handled.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(disposing: true);
            GC.SuppressFinalize(this);
            GC.KeepAlive(this);
        }

        /// <summary>
        /// Managed rule wrappers in the order the grading keeps them; trimming and erasing act on
        /// this list.
        /// </summary>
        private List<MiteroGradingRuleMgd> m_rules;
    }
}
