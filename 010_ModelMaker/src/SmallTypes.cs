using System;
using System.Collections.Generic;
using FenbeRo;

namespace ModelMaker
{
	/// <summary>The kinds of user edit marked in a workbook: rows added or changed, and rows deleted.</summary>
	public enum UserChangesType
	{
		NewModified,
		Deleted
	}

	/// <summary>The life of a WorkOrder: made, then started, then finished (in that order only).</summary>
	public enum WorkOrderState
	{
		Created,
		Started,
		Finished
	}

	/// <summary>What the elements of a new dimension are: numbers, dates or other text.</summary>
	public enum SubscriptType
	{
		numeric,
		date,
		other
	}

	/// <summary>
	/// How an imported item that already exists in the model is treated.
	/// </summary>
	public enum MergeOption
	{
		/// <summary>The two are merged when one of them is a constant.</summary>
		MergeIfOneIsConstant,
		/// <summary>The model's item is kept.</summary>
		ExistingOverwriteImports,
		/// <summary>The imported item replaces the model's.</summary>
		ImportsOverwriteExisting,
		/// <summary>Both are kept, unmerged.</summary>
		DoNotMerge
	}

	/// <summary>What the main screen's status bar says the program is doing.</summary>
	public enum WindowStatusBarState
	{
		Ready,
		Processing,
		Validating,
		Exporting
	}

	/// <summary>Where an application container is in its life.</summary>
	public enum AppContainerState
	{
		Created,
		Running,
		Closing,
		Closed
	}

	/// <summary>An item the model maker shows on its tree (variables, groups, the time item).</summary>
	public interface IModelMakerItem
	{
	}

	/// <summary>
	/// Counts which features are used: each use is logged (as a user action) and counted for the
	/// session.
	/// </summary>
	public static class FeatureAndEventReporter
	{
		private static readonly Dictionary<string, int> _uses = new Dictionary<string, int>();

		public static void FeatureUsed(string featureName)
		{
			if (string.IsNullOrEmpty(featureName)) { return; }
			lock (_uses)
			{
				_uses.TryGetValue(featureName, out int count);
				_uses[featureName] = count + 1;
			}
			Telemetry.LogUserAction("Feature used: " + featureName);
		}
	}
}
