/*
 * Shared base for the managed grading wrappers. It stores a raw pointer to a native object, an
 * auto-delete flag, a disposed flag and a link to a parent wrapper. Derived classes cast
 * UnmanagedObject to their own native type on every call. Only derived code can write the pointer
 * and the two flags, while any caller can set Parent.
 */
using System.Runtime.InteropServices;
using AlnoTor;

namespace AlnoTor
{
    public class MiteroBaseGradingMgd
    {
        /// <summary>
        /// Parent always starts null here; owners such as the MiteroGradingRuleMgd.Subrules setter
        /// assign it when the object is attached to them.
        /// </summary>
        public unsafe MiteroBaseGradingMgd(void* unmgdObject,
          [param: MarshalAs(UnmanagedType.U1)] bool autoDelete,
          [param: MarshalAs(UnmanagedType.U1)] bool isDisposed)
        {
            this.m_unmanagedObject = unmgdObject;
            this.m_parent = null;
            this.m_autoDelete = autoDelete;
            this.m_isDisposed = isDisposed;
        }

        public bool AutoDelete
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return this.m_autoDelete;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            protected set
            {
                this.m_autoDelete = value;
            }
        }

        public bool IsDisposed
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return this.m_isDisposed;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            protected set
            {
                this.m_isDisposed = value;
            }
        }

        /// <summary>
        /// The pointer is returned and stored without any null or disposed check, so code that
        /// reads it has to know the native object is still alive.
        /// </summary>
        public unsafe void* UnmanagedObject
        {
            get
            {
                return this.m_unmanagedObject;
            }

            protected set
            {
                this.m_unmanagedObject = value;
            }
        }

        public MiteroBaseGradingMgd Parent
        {
            get
            {
                return this.m_parent;
            }

            set
            {
                this.m_parent = value;
            }
        }

        private unsafe void* m_unmanagedObject;
        private MiteroBaseGradingMgd m_parent;
        private bool m_autoDelete;
        private bool m_isDisposed;
    }
}
