using System;
using System.Collections;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace UINext.UnDo
{
    public static class JSONForUndo
    {
	    /// <summary>
	    /// I'm naming this to make it clear this is for the undo manager.
	    /// These will be used in the OBX reader too.
	    /// """Retain reference loops in object graph.
	    /// """Support multiple inheritance of object graph.
	    /// """Reconstituted objects are exactly the same objects.
	    /// 
	    ///  Putting type information here allows the undo manager in the model to retrieve objects correctly.
	    ///  I believe it has something to do with Find/Replace not being type
	    ///  aware when it indexes into things like precedents and the need to do it.
	    ///  Only the program's own types are read back (<see cref="OwnTypesBinder"/>).
	    /// </summary>
		public static JsonSerializerSettings DefaultJSONSettings()
		{
			return new JsonSerializerSettings()
			{
				MissingMemberHandling = MissingMemberHandling.Ignore,
				TypeNameHandling = TypeNameHandling.All,
				PreserveReferencesHandling = PreserveReferencesHandling.Objects,
				Formatting = Formatting.Indented,
				ReferenceLoopHandling = ReferenceLoopHandling.Serialize,
				MaxDepth = null,
				SerializationBinder = OwnTypesBinder.Instance
			};
		}
    }

    /// <summary>
    /// The types a model, report or undo file may name: the program's own (ModelMaker, FenbeRo,
    /// MelviLio, ExternalLinks), and .NET's collections of them and of plain values. Any other
    /// type name in a file stops the read.
    /// </summary>
    public class OwnTypesBinder : DefaultSerializationBinder
    {
		public static readonly OwnTypesBinder Instance = new OwnTypesBinder();

		private static readonly Assembly[] ownAssemblies =
		{
			typeof(JSONForUndo).Assembly, typeof(FenbeRo.IProject).Assembly, typeof(ModelMaker.UndoManager).Assembly, typeof(ExternalLinks.IExternalDataLink).Assembly
		};

		public override Type BindToType(string assemblyName, string typeName)
		{
			Type type = base.BindToType(assemblyName, typeName);
			if (!isOwn(type))
			{
				throw new JsonSerializationException("The file names a type that is not the program's own: " + typeName);
			}
			return type;
		}

		private static bool isOwn(Type type)
		{
			if (type.IsArray)
			{
				return isOwn(type.GetElementType());
			}
			if (type.IsGenericType && !type.GetGenericArguments().All(isOwn))
			{
				return false;
			}
			if (ownAssemblies.Contains(type.Assembly) || type.IsPrimitive || type.IsEnum || type == typeof(string) || type == typeof(decimal) || type == typeof(DateTime) || type == typeof(object))
			{
				return true;
			}
			return type.IsGenericType && typeof(IEnumerable).IsAssignableFrom(type)
				&& (type.Namespace == "System.Collections.Generic" || type.Namespace == "System.Collections.ObjectModel" || type.Namespace == "System.Linq");
		}
    }
}
