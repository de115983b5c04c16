// Stand-in for NetOffice.VBIDEApi, the VBA editor of Excel: a workbook's VBA project is a list of
// modules held in memory with the workbook (no VBA runs here, and the modules are not written to the file).
using System.Collections;
using System.Collections.Generic;
using System.IO;
using NetOffice.VBIDEApi.Enums;

namespace NetOffice.VBIDEApi.Enums
{
	public enum vbext_ComponentType { vbext_ct_StdModule = 1, vbext_ct_ClassModule = 2 }
}

namespace NetOffice.VBIDEApi
{
	public class VBProject : COMObject
	{
		public VBComponents VBComponents { get; } = new VBComponents();
	}

	public class VBComponents : COMObject
	{
		private readonly List<VBComponent> _items = new List<VBComponent>();

		public VBComponent Add(vbext_ComponentType componentType)
		{
			var c = new VBComponent();
			_items.Add(c);
			return c;
		}

		/// <summary>Adds the module exported in a .bas/.cls file.</summary>
		public VBComponent Import(string fileName)
		{
			var c = new VBComponent();
			c.CodeModule.AddFromString(File.ReadAllText(fileName));
			_items.Add(c);
			return c;
		}

	}

	public class VBComponent : COMObject
	{
		public CodeModule CodeModule { get; } = new CodeModule();
	}

	public class CodeModule : COMObject
	{
		internal string Code = "";

		public void AddFromString(string text) => Code += text;
	}
}
