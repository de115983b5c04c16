/*
 * Base description of a template attached to a grading subrule. It holds the name, id, kind and
 * mirroring flag, the base and connection points with their indices, and the horizontal and
 * vertical offsets. Static and parametric templates derive from it and pass their kind to the
 * constructor. The Parent back-reference is left out of JSON, so a deserialized template gets a
 * parent only when a subrule's StartTemplate or EndTemplate setter assigns one.
 */
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.Geometry;
using Newtonsoft.Json.Mitero;
using AlnoTor;

namespace AlnoTor
{
    public class MiteroModelerBaseTemplateMgd
    {
        public enum MiteroTemplateType
        {
            Static,
            Parametric
        }

        /// <summary>
        /// Starts with id -1, an empty name and zero offsets. BasePointIndex and
        /// ConnectionPointIndex stay at their default of 0, both points stay at the origin, and
        /// IsMirrored stays false.
        /// </summary>
        public MiteroModelerBaseTemplateMgd(MiteroGradingSubruleMgd parent,
            MiteroModelerBaseTemplateMgd.MiteroTemplateType type)
        {
            this.m_templateType = type;
            this.m_parent = parent;
            this.m_name = string.Empty;
            this.m_id = -1;
            this.m_hOffset = 0;
            this.m_vOffset = 0;
        }

        /// <summary>
        /// Defaults to a Static template with no parent.
        /// </summary>
        public MiteroModelerBaseTemplateMgd() : this(null,
            MiteroModelerBaseTemplateMgd.MiteroTemplateType.Static)
        {
        }

        public string Name
        {
            get
            {
                return this.m_name;
            }

            set
            {
                this.m_name = value;
            }
        }

        public int Id
        {
            get
            {
                return this.m_id;
            }

            set
            {
                this.m_id = value;
            }
        }

        /// <summary>
        /// This can be set freely, so nothing keeps it in step with the derived class that created
        /// the object.
        /// </summary>
        public MiteroModelerBaseTemplateMgd.MiteroTemplateType TemplateType
        {
            get
            {
                return this.m_templateType;
            }

            set
            {
                this.m_templateType = value;
            }
        }

        public bool IsMirrored
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return this.m_isMirrored;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.m_isMirrored = value;
            }
        }

        /// <summary>
        /// This defaults to 0 in the base class; the static template sets it to -1 instead.
        /// </summary>
        public int BasePointIndex
        {
            get
            {
                return this.m_basePointIndex;
            }

            set
            {
                this.m_basePointIndex = value;
            }
        }

        public Point3d BasePoint
        {
            get
            {
                return this.m_basePoint;
            }

            set
            {
                this.m_basePoint = value;
            }
        }

        public int ConnectionPointIndex
        {
            get
            {
                return this.m_connectionPointIndex;
            }

            set
            {
                this.m_connectionPointIndex = value;
            }
        }

        public Point3d ConnectionPoint
        {
            get
            {
                return this.m_connectionPoint;
            }

            set
            {
                this.m_connectionPoint = value;
            }
        }

        public double HOffset
        {
            get
            {
                return this.m_hOffset;
            }

            set
            {
                this.m_hOffset = value;
            }
        }

        public double VOffset
        {
            get
            {
                return this.m_vOffset;
            }

            set
            {
                this.m_vOffset = value;
            }
        }

        /// <summary>
        /// JsonIgnore keeps this back-reference out of serialized output. A subrule and its
        /// templates refer to each other through StartTemplate, EndTemplate and Parent.
        /// </summary>
        [JsonIgnoreAttribute]
        public MiteroGradingSubruleMgd Parent
        {
            get
            {
                return m_parent;
            }

            set
            {
                m_parent = value;
            }
        }

        private string m_name;
        private int m_id;
        private MiteroModelerBaseTemplateMgd.MiteroTemplateType m_templateType;
        private bool m_isMirrored;
        private int m_basePointIndex;
        private Point3d m_basePoint;
        private int m_connectionPointIndex;
        private Point3d m_connectionPoint;
        private double m_hOffset;
        private double m_vOffset;
        /// <summary>
        /// Protected so that derived templates can reach the owning subrule directly.
        /// </summary>
        protected MiteroGradingSubruleMgd m_parent;
    }
}
