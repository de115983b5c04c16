/*
 * Holds a list of offset entries kept as strings, which the constructor creates empty.
 */
using System.Collections.Generic;

using Mitero.Library.XMLLib;

namespace BrimeRix.Acad.Tools
{
	public class MultipleOffsetSettings
	{
		public List<string> offsets;

		public MultipleOffsetSettings()
		{
			offsets = new List<string>();
		}
	}
}
