/*
 * Template whose shape comes from a parametric kind, such as lane, wall, island or sidewalk,
 * together with its own layer, material, property set and color. It can also carry horizontal and
 * vertical target names. HTargetId and VTargetId turn those names into drawing object ids through
 * NativeMethods.FindTargetId for a given database. The constructor fixes the base kind to
 * Parametric, and ParametricTemplateType picks the specific kind.
 */
using System;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using AlnoTor;

namespace AlnoTor
{
    public class MiteroModelerParametricTemplateMgd : MiteroModelerBaseTemplateMgd
    {
        public enum MiteroParametricTemplateType
        {
            ParametricLane,
            ParametricWallFoundation,
            ParametricWall,
            ParametricIsland,
            ParametricSidewalk
        }

        /// <summary>
        /// Strings start empty and the color starts at 256, the same default color as
        /// MiteroGradingLoopMgd; UseTargets starts false.
        /// </summary>
        public MiteroModelerParametricTemplateMgd(MiteroGradingSubruleMgd parent,
            MiteroParametricTemplateType type) :
            base(parent, MiteroTemplateType.Parametric)
        {
            this.m_parametricTemplateType = type;
            this.m_layer = string.Empty;
            this.m_material = string.Empty;
            this.m_propertySet = string.Empty;
            this.m_color = 256;
            this.m_hTarget = string.Empty;
            this.m_vTarget = string.Empty;
            this.m_useTargets = false;
        }

        /// <summary>
        /// Defaults to a lane template with no parent; the cast only gives the null argument its
        /// type.
        /// </summary>
        public MiteroModelerParametricTemplateMgd() :
            this((MiteroGradingSubruleMgd)null, MiteroParametricTemplateType.ParametricLane)
        {
        }

        public MiteroParametricTemplateType ParametricTemplateType
        {
            get
            {
                return this.m_parametricTemplateType;
            }

            set
            {
                this.m_parametricTemplateType = value;
            }
        }

        public string Layer
        {
            get
            {
                return this.m_layer;
            }

            set
            {
                this.m_layer = value;
            }
        }

        public string Material
        {
            get
            {
                return this.m_material;
            }

            set
            {
                this.m_material = value;
            }
        }

        public string PropertySet
        {
            get
            {
                return this.m_propertySet;
            }

            set
            {
                this.m_propertySet = value;
            }
        }

        public uint Color
        {
            get
            {
                return this.m_color;
            }

            set
            {
                this.m_color = value;
            }
        }

        /// <summary>
        /// These hold names only; HTargetId and VTargetId turn them into ids.
        /// </summary>
        public string HTarget
        {
            get
            {
                return this.m_hTarget;
            }

            set
            {
                this.m_hTarget = value;
            }
        }

        public string VTarget
        {
            get
            {
                return this.m_vTarget;
            }

            set
            {
                this.m_vTarget = value;
            }
        }

        /// <summary>
        /// Only stored here. HTargetId and VTargetId do not read it and look up a target even when
        /// it is false.
        /// </summary>
        public bool UseTargets
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return this.m_useTargets;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.m_useTargets = value;
            }
        }

        /// <summary>
        /// db is assigned to its DisposableWrapper base before the null test, and a null database
        /// returns ObjectId.Null without any native lookup. Otherwise the stored horizontal target
        /// name, which may be empty, goes with db to FindTargetId, and the id it gives back is
        /// returned unchanged.
        /// </summary>
        public ObjectId HTargetId(Database db)
        {
            DisposableWrapper disposableWrapper = db;
            ObjectId result;
            if (disposableWrapper == null)
            {
                result = ObjectId.Null;
                GC.KeepAlive(this);
                return result;
            }
            result = NativeMethods.FindTargetId(this.m_hTarget, db);
            GC.KeepAlive(this);
            return result;
        }

        /// <summary>
        /// Same lookup as HTargetId, but with the vertical target name.
        /// </summary>
        public ObjectId VTargetId(Database db)
        {
            DisposableWrapper disposableWrapper = db;
            ObjectId result;
            if (disposableWrapper == null)
            {
                result = ObjectId.Null;
                GC.KeepAlive(this);
                return result;
            }
            result = NativeMethods.FindTargetId(this.m_vTarget, db);
            GC.KeepAlive(this);
            return result;
        }

        /// <summary>
        /// The specific parametric kind, separate from the base TemplateType.
        /// </summary>
        private MiteroParametricTemplateType m_parametricTemplateType;
        private string m_layer;
        private string m_material;
        private string m_propertySet;
        private uint m_color;
        private string m_hTarget;
        private string m_vTarget;
        private bool m_useTargets;
    }
}
