using System;
using FenbeRo;

namespace UINext.Compatibility
{
	/// <summary>
	/// What the WPF view models ask of the controller (MainScreen) for reports and time settings.
	/// </summary>
	public interface IMainScreenProxy
	{
		bool ViewerMode { get; }
		Action<ITimeNode> TimeSettingsUpdatedAction { get; set; }
		void ShowTimeSettings();
		IReport DuplicateReportPage(IReport report, bool duplicateFormula);
		void RemoveReportPage(IReport report, bool askUserForConfirmation = true);
		IReportLine ReportAddItem(IReport report);
		IReportLine ReportAddItemFromEquationNode(IReport report, IEquationNode equationNode);
		IReportLine ReportAddBalance(IReport report);
		IReportLine ReportAddHeader(IReport report);
		IReportLine ReportAddSubHeader(IReport report);
		void ReportSumOfAbove(IReportLine reportLine);
		/// <summary>
		/// Closes the model as the window closes (ForceClose: without the chance to cancel);
		/// false when the user kept it open.
		/// </summary>
		bool CloseCore(bool ForceClose, bool CreateRecoveryFileOnQuit);
		void Reset();
	}
}
