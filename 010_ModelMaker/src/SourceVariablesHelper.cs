/*
 * Returns true at the first variable that is neither constant nor standard-named; an empty set
 * gives false.
 */
using System.Collections.Generic;

using FenbeRo;

namespace ModelMaker
{
	internal class SourceVariablesHelper
	{
		public static bool ReviewModelForTimeline(SourceModelVariables vars)
		{
			foreach (KeyValuePair<VariableNameAndType, ISourceModelVariable> item in vars)
			{
				if (!item.Value.IsConstant && !item.Value.IsStandardName)
					return true;
			}
			return false;
		}
	}
}
