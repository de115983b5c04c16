/*
 * Template defined by fixed geometry loops: it owns a list of MiteroGradingLoopMgd. It starts with
 * base and connection indices of -1 and both points at the origin.
 */
using System;
using System.Collections.Generic;
using AlnoTor;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace AlnoTor
{
    public class MiteroModelerStaticTemplateMgd : MiteroModelerBaseTemplateMgd
    {
        public MiteroModelerStaticTemplateMgd(MiteroGradingSubruleMgd parent) :
            base(parent, MiteroTemplateType.Static)
        {
            this.m_geometry = new List<MiteroGradingLoopMgd>();
            this.BasePointIndex = -1;
            this.BasePoint = Point3d.Origin;
            this.ConnectionPointIndex = -1;
            this.ConnectionPoint = Point3d.Origin;
            GC.KeepAlive(this);
        }

        public MiteroModelerStaticTemplateMgd() : this(null)
        {
        }

        /// <summary>
        /// The list is stored and returned by reference, and replacing it drops the old list.
        /// </summary>
        public List<MiteroGradingLoopMgd> Geometry
        {
            get
            {
                return this.m_geometry;
            }

            set
            {
                this.m_geometry = value;
            }
        }

        protected List<MiteroGradingLoopMgd> m_geometry;
    }
}
