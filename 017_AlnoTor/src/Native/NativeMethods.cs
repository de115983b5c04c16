// Stand-in for the native functions of the host's grading engine (MiteroGradingAcad.arx) that the
// managed wrappers call. The engine keeps its created gradings in a table by index and knows which
// of them have an on-screen preview (transient); settings are read from and written to the native
// grading; targets are found in the drawing by handle. Nothing is computed or drawn.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace AlnoTor
{
    /// <summary>
    /// Keeps the engine's state in two static tables shared by every caller in the process,
    /// whichever drawing is open. One is the list of created gradings, where a grading's position
    /// is its Idx. The other is the set of indices that have a preview.
    /// </summary>
    internal static unsafe class NativeMethods
    {
        /// <summary>
        /// Slot i holds the grading whose Idx is i. A forgotten grading leaves IntPtr.Zero in its
        /// slot instead of being removed, so later indices never shift and slots are never reused.
        /// </summary>
        private static readonly List<IntPtr> s_gradings = new List<IntPtr>();
        /// <summary>
        /// Indices with an on-screen preview: InitTransient adds to it, while DestroyTransient,
        /// DestroyAllTransients and Forget remove from it.
        /// </summary>
        private static readonly HashSet<int> s_transients = new HashSet<int>();

        /// <summary>
        /// Adds the grading to the working drawing's engine under the next index; 1 on success, 0
        /// if it is already in or no drawing is open.
        /// </summary>
        internal static int CreateGrading(MiteroDbGrading* grading)
        {
            // A non-negative Idx means the grading was already added, so a second call returns 0
            // and adds no duplicate. New gives -1 for a grading that is not yet created.
            if (grading->Idx >= 0 || HostApplicationServices.WorkingDatabase == null)
            {
                return 0;
            }
            // The next index is the current count. For example, with three slots (one of them
            // possibly zeroed) the grading gets Idx 3.
            grading->Idx = s_gradings.Count;
            s_gradings.Add((IntPtr)grading);
            return 1;
        }

        /// <summary>
        /// Erases the rule at subIndex from a created grading; 1 if one was erased, else 0.
        /// </summary>
        internal static int EraseGrading(MiteroDbGrading* grading, ulong subIndex, bool incReactor)
        {
            List<IntPtr> rules = MiteroDbGrading.Rules(grading);
            // The grading must be the one stored at its own index, which rejects a grading that
            // was never created or was already forgotten. Comparing as ulong also rejects any
            // subIndex beyond int range before the int casts below.
            if (Find(grading->Idx) != grading || subIndex >= (ulong)rules.Count)
            {
                return 0;
            }
            // The rule's memory and its subrules are freed before its entry is removed. Later
            // rules then shift down by one, so any subIndex held elsewhere now points one rule
            // further on.
            MiteroDbGradingRule.Delete((MiteroDbGradingRule*)rules[(int)subIndex]);
            rules.RemoveAt((int)subIndex);
            return 1;
        }

        /// <summary>
        /// The created grading with that index, or null.
        /// </summary>
        internal static MiteroDbGrading* Find(int idx)
        {
            // Forgotten slots hold IntPtr.Zero, which casts to null, so a forgotten index also
            // yields null.
            if (idx < 0 || idx >= s_gradings.Count)
            {
                return null;
            }
            return (MiteroDbGrading*)s_gradings[idx];
        }

        internal static void Forget(MiteroDbGrading* grading)
        {
            // The slot is cleared only if it still holds this grading, so a grading whose Idx was
            // changed through SetIdx, or that was already forgotten, leaves other entries alone.
            if (Find(grading->Idx) == grading)
            {
                s_gradings[grading->Idx] = IntPtr.Zero;
                // A forgotten grading also loses its preview, so RedrawTransient returns 0 for its
                // index afterwards.
                s_transients.Remove(grading->Idx);
            }
        }

        internal static int InitTransient(MiteroDbGrading* grading)
        {
            return InitTransient(grading->Idx);
        }

        /// <summary>
        /// Returns 0 for an index with no live grading. Adding an index that is already present
        /// keeps a single entry and still returns 1.
        /// </summary>
        internal static int InitTransient(int idx)
        {
            if (Find(idx) == null)
            {
                return 0;
            }
            s_transients.Add(idx);
            return 1;
        }

        internal static int RedrawTransient(int idx, int color, int idxrule, int coloridx, MiteroDbGrading* grading)
        {
            // Returns 1 only for an index that got a preview from InitTransient and has not since
            // been destroyed or forgotten.
            return s_transients.Contains(idx) ? 1 : 0;
        }

        internal static int DestroyTransient(int idx)
        {
            // Returns 0 when idx had no preview, so destroying the same index a second time
            // returns 0.
            return s_transients.Remove(idx) ? 1 : 0;
        }

        internal static int DestroyAllTransients()
        {
            // The gradings themselves stay in the table; only their previews go.
            s_transients.Clear();
            return 1;
        }

        /// <summary>
        /// A target is kept as the hexadecimal handle of its object; Null if the drawing has none.
        /// </summary>
        internal static ObjectId FindTargetId(string target, Database db)
        {
            long handle;
            ObjectId id;
            // The handle is parsed as hexadecimal, so "2A" gives handle 42. Text that is not plain
            // hex, such as text with a 0x prefix, returns ObjectId.Null, as does a handle the
            // drawing does not contain.
            if (!long.TryParse(target, System.Globalization.NumberStyles.HexNumber, null, out handle)
                || !db.TryGetObjectId(new Handle(handle), out id))
            {
                return ObjectId.Null;
            }
            return id;
        }

        /// <summary>
        /// These accessors read and write the grading's fields directly. After SetIdx moves a
        /// created grading's index, the table is not updated, so Find and Forget no longer match
        /// that grading.
        /// </summary>
        internal static int GetIdx(MiteroDbGrading* grading) { return grading->Idx; }
        internal static void SetIdx(MiteroDbGrading* grading, int value) { grading->Idx = value; }
        internal static double GetSegMaxLength(MiteroDbGrading* grading) { return grading->SegMaxLength; }
        internal static void SetSegMaxLength(MiteroDbGrading* grading, double value) { grading->SegMaxLength = value; }
        internal static double GetSegMaxAngle(MiteroDbGrading* grading) { return grading->SegMaxAngle; }
        internal static void SetSegMaxAngle(MiteroDbGrading* grading, double value) { grading->SegMaxAngle = value; }
        internal static double GetSegMaxArcError(MiteroDbGrading* grading) { return grading->SegMaxArcError; }
        internal static void SetSegMaxArcError(MiteroDbGrading* grading, double value) { grading->SegMaxArcError = value; }
        internal static bool GetDrawRays(MiteroDbGrading* grading) { return grading->DrawRays; }
        internal static void SetDrawRays(MiteroDbGrading* grading, bool value) { grading->DrawRays = value; }
        internal static bool GetDrawSurface(MiteroDbGrading* grading) { return grading->DrawSurface; }
        internal static void SetDrawSurface(MiteroDbGrading* grading, bool value) { grading->DrawSurface = value; }
        internal static bool GetDrawInfill(MiteroDbGrading* grading) { return grading->DrawInfill; }
        internal static void SetDrawInfill(MiteroDbGrading* grading, bool value) { grading->DrawInfill = value; }
        internal static bool GetJoinSurface(MiteroDbGrading* grading) { return grading->JoinSurface; }
        internal static void SetJoinSurface(MiteroDbGrading* grading, bool value) { grading->JoinSurface = value; }
        internal static bool GetMakeHole(MiteroDbGrading* grading) { return grading->MakeHole; }
        internal static void SetMakeHole(MiteroDbGrading* grading, bool value) { grading->MakeHole = value; }
        internal static bool GetGripEnabled(MiteroDbGrading* grading) { return grading->GripEnabled; }
        internal static void SetGripEnabled(MiteroDbGrading* grading, bool value) { grading->GripEnabled = value; }
        internal static bool GetGroupEnabled(MiteroDbGrading* grading) { return grading->GroupEnabled; }
        internal static void SetGroupEnabled(MiteroDbGrading* grading, bool value) { grading->GroupEnabled = value; }
        internal static civilGrading.EGradingCornerType GetCornerType(MiteroDbGrading* grading) { return grading->CornerType; }
        internal static void SetCornerType(MiteroDbGrading* grading, civilGrading.EGradingCornerType value) { grading->CornerType = value; }
        internal static bool GetCollinearFilter(MiteroDbGrading* grading) { return grading->CollinearFilter; }
        internal static void SetCollinearFilter(MiteroDbGrading* grading, bool value) { grading->CollinearFilter = value; }
        internal static bool GetRegionGripEnabled(MiteroDbGrading* grading) { return grading->RegionGripEnabled; }
        internal static void SetRegionGripEnabled(MiteroDbGrading* grading, bool value) { grading->RegionGripEnabled = value; }
        internal static civilGrading.EGradingProfileAlignment GetProfileAlignment(MiteroDbGrading* grading) { return grading->ProfileAlignment; }
        internal static void SetProfileAlignment(MiteroDbGrading* grading, civilGrading.EGradingProfileAlignment value) { grading->ProfileAlignment = value; }
        internal static bool GetDrawBreaks(MiteroDbGrading* grading) { return grading->DrawBreaks; }
        internal static void SetDrawBreaks(MiteroDbGrading* grading, bool value) { grading->DrawBreaks = value; }
    }
}
