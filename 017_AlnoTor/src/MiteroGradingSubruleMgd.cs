/*
 * Wraps a native grading subrule and holds its start and end templates. Setting either template
 * makes that template's Parent point back to this subrule. Disposal follows the same Dispose(bool)
 * pattern as the other grading wrappers.
 */
using System;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.Geometry;
using AlnoTor;

namespace AlnoTor
{
    public partial class MiteroGradingSubruleMgd : MiteroBaseGradingMgd, IDisposable
    {
        private void DisposeManaged()
        {
            if (!IsDisposed)
            {
                this.ReleaseUnmanaged();
            }
        }

        public MiteroModelerBaseTemplateMgd StartTemplate
        {
            get
            {
                return this.m_startTemplate;
            }

            // A null value clears the slot without touching the previous template, whose Parent
            // still refers to this subrule.
            set
            {
                this.m_startTemplate = value;
                if (value != null)
                {
                    value.Parent = this;
                }
            }
        }

        public MiteroModelerBaseTemplateMgd EndTemplate
        {
            get
            {
                return this.m_endTemplate;
            }

            set
            {
                this.m_endTemplate = value;
                if (value != null)
                {
                    value.Parent = this;
                }
            }
        }

        /// <summary>
        /// With disposing true, IsDisposed is checked first; with disposing false, the native
        /// object is released without that check.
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

        public void Dispose()
        {
            this.Dispose(disposing: true);
            GC.SuppressFinalize(this);
            GC.KeepAlive(this);
        }

        /// <summary>
        /// These fields are protected, so derived code can set them directly, and then the Parent
        /// link that the property setters add is not made.
        /// </summary>
        protected MiteroModelerBaseTemplateMgd m_startTemplate;
        protected MiteroModelerBaseTemplateMgd m_endTemplate;
    }
}
