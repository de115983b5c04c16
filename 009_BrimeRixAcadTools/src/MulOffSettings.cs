using System.Windows.Forms;

using Mitero.Library.XMLLib;
using BrimeRix.ACADLib;

namespace BrimeRix.Acad.Tools
{
	/// <summary>
	/// A derived class, for saving and loading MultipleOffsetSettings.
	/// </summary>
	public class MulOffSettings : DefaultSettings<MultipleOffsetSettings>
	{
		/// <summary>
		/// The file name is passed to the base class, which does the saving and loading.
		/// </summary>
		public MulOffSettings(string FileName) : base(FileName) { }
		/// <summary>
		/// With a dictionary key, the base is called with true as well.
		/// </summary>
		public MulOffSettings(string FileName, string DctKey) : base(FileName, DctKey, true) { }
	}
}
