using SpreadsheetGear;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModelMaker.UDFs
{
	/// <summary>
	/// A <see cref="NameValidator"/> is initiated with meaningful model names such as "Total Buyers", and these names are replaced with
	/// valid VBA variable names that do not clash with eachother or special keywords. The class stores the original name of the model
	/// and the equivalent valid name to be used by the VBA script.
	/// </summary>
	internal class NameValidator
	{
		Dictionary<string, string> _names = new Dictionary<string, string>();
		/// <summary>
		/// Initializes a new instance of <see cref="NameValidator"/>.
		/// </summary>
		public NameValidator()
		{
		}
		/// <summary>
		/// Returns a valid name for variable <paramref name="name"/>
		/// </summary>
		/// <param name="name">The name of a variable from the Object model</param>
		/// <returns>A valid variable name</returns>
		internal string GetValidNameFor(string name)
		{
			if (!_names.ContainsKey(name))
			{
				addValidNameFor(name);
			}
			return _names[name];
		}

		private void addValidNameFor(string name)
		{
			// Each listed character becomes '_', so "Total Buyers" becomes "Total_Buyers".
			string strippedName = removeChars(name,new char[]{' ','.','!','@','&','$','#','%'});
			int notUnique = 0;
			string validName = strippedName;
			bool unique = false;
			do
			{
				// When the stripped name is already taken, suffixes are tried in turn: "A.B" and
				// "A B" map to "A_B" and "A_B_1".
				if (_names.ContainsValue(validName))
				{
					notUnique++;
					validName = strippedName + "_" + notUnique;
				}
				else
				{
					unique = true;
				}
			} while (!unique);
			// The mapping is stable for the validator's lifetime, so repeated lookups of one model
			// name return the same identifier.
			_names.Add(name, validName);
		}

		private string removeChars(string str, char[] itemsToRemove)
		{
			string newString = str;
			foreach (char removeMe in itemsToRemove)
			{
				newString = newString.Replace(removeMe, '_');
			}
			return newString;
		}
	}
}
