/*
 * Static entry points that drive native transient graphics for a grading, chosen either by index
 * or by its native object. Each native integer result is turned into a bool.
 */
using System.Runtime.InteropServices;
using AlnoTor;

namespace AlnoTor
{
    public static class MiteroGradingTransientMgd
    {
        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool init(MiteroGradingMgd grading)
        {
            // Success means a positive native result, so zero and negative values both count as
            // failure.
            return NativeMethods.InitTransient((MiteroDbGrading*)(grading.UnmanagedObject)) > 0;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool init(int idx)
        {
            return NativeMethods.InitTransient(idx) > 0;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static unsafe bool redraw(int idx, int color, int idxrule, int coloridx,
            MiteroGradingMgd kbGrading)
        {
            MiteroDbGrading* pGrading = (MiteroDbGrading*)(kbGrading.UnmanagedObject);
            // Here and in the destroy methods, any non-zero result counts as success, a negative
            // one included.
            return NativeMethods.RedrawTransient(idx, color, idxrule, coloridx, pGrading) != 0;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool destroy(int idx)
        {
            return NativeMethods.DestroyTransient(idx) != 0;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public static bool destroyAll()
        {
            return NativeMethods.DestroyAllTransients() != 0;
        }
    }
}
