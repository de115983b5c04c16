/*
 * Provides JSON support for AutoCAD points and a data holder for one grading loop.
 * Point3dConverter writes a Point3d as an object with X, Y and Z numbers and reads the same shape
 * back, so ReadJson and WriteJson must keep the same property names. MiteroGradingLoopMgd
 * describes a loop in one of two ways: by the ObjectId of existing drawing geometry, or by an
 * inline point list with its own layer, material and color. The ObjectId constructor takes every
 * other field from the parameterless defaults.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Newtonsoft.Json.Mitero;
using Newtonsoft.Json.Mitero.Linq;
using AlnoTor;

namespace AlnoTor
{
    public class Point3dConverter : JsonConverter
    {
        [return: MarshalAs(UnmanagedType.U1)]
        public override bool CanConvert(Type objectType)
        {
            // The test is type equality, so it matches only Point3d itself.
            bool result = objectType == typeof(Point3d);
            GC.KeepAlive(this);
            return result;
        }

        public override object ReadJson(JsonReader reader, Type objectType,
            object existingValue, JsonSerializer serializer)
        {
            // The whole object is loaded before reading, so property order in the JSON does not
            // matter, and properties other than X, Y and Z are skipped.
            JObject jObject = JObject.Load(reader);
            return new Point3d((double)jObject["X"], (double)jObject["Y"], (double)jObject["Z"]);
        }

        public override void WriteJson(JsonWriter writer, object value,
            JsonSerializer serializer)
        {
            Point3d point3d = (Point3d)value;
            writer.WriteStartObject();
            writer.WritePropertyName("X");
            writer.WriteValue(point3d.X);
            writer.WritePropertyName("Y");
            writer.WriteValue(point3d.Y);
            writer.WritePropertyName("Z");
            writer.WriteValue(point3d.Z);
            writer.WriteEndObject();
        }
    }

    public class MiteroGradingLoopMgd
    {
        /// <summary>
        /// This chains to the parameterless constructor first. An id-based loop therefore gets an
        /// empty point list, IsClosed false, layer "0" and color 256 before the four arguments
        /// overwrite their own fields.
        /// </summary>
        public MiteroGradingLoopMgd(ObjectId geometryId, string material, string propSet,
            string name) : this()
        {
            this.m_material = material;
            this.m_geometryId = geometryId;
            this.m_propertySet = propSet;
            this.m_name = name;
        }

        /// <summary>
        /// For a point-based loop, GeometryId is set to ObjectId.Null so that no drawing entity is
        /// linked. The given list is kept by reference, not copied.
        /// </summary>
        public MiteroGradingLoopMgd(List<Point3d> geometry,
            [param: MarshalAs(UnmanagedType.U1)] bool isClosed,
            string layer, string material, uint color, string propSet, string name)
        {
            this.m_geometry = geometry;
            this.m_isClosed = isClosed;
            this.m_layer = layer;
            this.m_material = material;
            this.m_color = color;
            this.m_geometryId = ObjectId.Null;
            this.m_propertySet = propSet;
            this.m_name = name;
        }

        /// <summary>
        /// Defaults are material "ByLayer", layer "0", color 256 and empty strings for the property
        /// set and the name.
        /// </summary>
        public MiteroGradingLoopMgd()
        {
            this.m_geometry = new List<Point3d>();
            this.m_isClosed = false;
            this.m_layer = "0";
            this.m_material = "ByLayer";
            this.m_propertySet = string.Empty;
            this.m_name = string.Empty;
            this.m_color = 256;
            this.m_geometryId = ObjectId.Null;
            GC.KeepAlive(this);
        }

        /// <summary>
        /// The getter and setter hand out and store the same list instance, so changes made through
        /// either side are shared.
        /// </summary>
        public List<Point3d> Geometry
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

        public ObjectId GeometryId
        {
            get
            {
                return this.m_geometryId;
            }

            set
            {
                this.m_geometryId = value;
            }
        }

        public bool IsClosed
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return this.m_isClosed;
            }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.m_isClosed = value;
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

        private List<Point3d> m_geometry;
        private ObjectId m_geometryId;
        private bool m_isClosed;
        private string m_layer;
        private string m_material;
        private uint m_color;
        private string m_propertySet;
        private string m_name;
    }
}
