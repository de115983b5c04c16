using Newtonsoft.Json;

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
				MaxDepth = null
			};
		}
    }
}
