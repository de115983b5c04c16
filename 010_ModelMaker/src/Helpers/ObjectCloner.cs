using System;
using System.Reflection;
using Newtonsoft.Json;
using UINext.UnDo;

namespace ModelMaker
{
	/// <summary>
	/// Copies of model objects. A shallow copy shares what the original refers to (a copied
	/// report line shows the same item, and is registered with it); a deep copy goes through the
	/// JSON the models are saved as, so nothing is shared.
	/// </summary>
	public static class ObjectCloner
	{
		private static readonly MethodInfo memberwiseClone = typeof(object).GetMethod("MemberwiseClone", BindingFlags.Instance | BindingFlags.NonPublic);

		public static T Clone<T>(T source, bool shallow)
		{
			if (source == null) { return default(T); }
			if (shallow)
			{
				var copy = (T)memberwiseClone.Invoke(source, null);
				if (copy is ReportLine line)
				{
					line.UniqueID = Guid.NewGuid().ToString();
				}
				if (copy is ReportLine linked && linked.AssociatedSchematicNode != null)
				{
					// Setting the item again registers the copy with it.
					var node = linked.AssociatedSchematicNode;
					linked.AssociatedSchematicNode = null;
					linked.AssociatedSchematicNode = node;
				}
				return copy;
			}
			var settings = JSONForUndo.DefaultJSONSettings();
			string json = JsonConvert.SerializeObject(source, typeof(object), settings);
			return (T)JsonConvert.DeserializeObject(json, settings);
		}
	}
}
