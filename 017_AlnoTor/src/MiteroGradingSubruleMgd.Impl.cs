/*
 * Wraps a native subrule pointer for managed code; ReleaseUnmanaged frees its memory with
 * FreeHGlobal only when the wrapper owns it and has not yet released it.
 */
using System;
using System.Runtime.InteropServices;
using AlnoTor;

namespace AlnoTor
{
    public partial class MiteroGradingSubruleMgd
    {
        public unsafe MiteroGradingSubruleMgd(void* unmgdSubrule,
            [param: MarshalAs(UnmanagedType.U1)] bool autoDelete) :
            base(unmgdSubrule, autoDelete, false)
        {
        }

        private unsafe void ReleaseUnmanaged()
        {
            if (AutoDelete && !IsDisposed)
            {
                Marshal.FreeHGlobal((IntPtr)UnmanagedObject);
            }
            // Set even when nothing is owned, so a second call frees nothing.
            IsDisposed = true;
        }
    }
}
