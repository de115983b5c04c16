/// <summary>
/// Implements the clipboard service on the WinForms Clipboard class. It reads clipboard data by
/// format or as text and writes a DataObject holding native data, optional text and alternate data.
/// It also creates print commands. isAvailable changes only through the two void members that set
/// it true or false.
/// </summary>
internal class WindowsClipboardService : IClipboardService {
	private bool isAvailable;
	[global::System.Runtime.CompilerServices.SpecialName]
	bool IClipboardService.酘() {
		return false;
	}
	[global::System.Runtime.CompilerServices.SpecialName]
	bool IClipboardService.遑() {
		return true;
	}
	[global::System.Runtime.CompilerServices.SpecialName]
	bool IClipboardService.鉟() {
		return isAvailable;
	}
	void IClipboardService.鍦() {
		isAvailable = true;
	}
	void IClipboardService.鑭() {
		isAvailable = false;
	}
	SpreadsheetGear.Commands.Command IClipboardService.遑(SpreadsheetGear.ISheet sheet, SpreadsheetGear.Printing.PrintWhat printWhat, bool firstOption, bool secondOption) {
		return new SpreadsheetGear.Windows.Forms.CommandPrint(sheet, printWhat, firstOption, secondOption);
	}
	SpreadsheetGear.Commands.Command IClipboardService.遑(global::System.Collections.Generic.ICollection<SpreadsheetGear.IPrintable> printables, bool firstOption, bool secondOption) {
		return new SpreadsheetGear.Windows.Forms.CommandPrint(printables, firstOption, secondOption);
	}
	global::System.Threading.Tasks.Task<object> IClipboardService.遑(string format) {
		return 蝾.訧<object>(global::System.Windows.Forms.Clipboard.GetData(format));
	}
	global::System.Threading.Tasks.Task<string> IClipboardService.镴() {
		// When the clipboard holds no text, the task carries null rather than an empty string.
		if (global::System.Windows.Forms.Clipboard.ContainsText()) {
			return 蝾.訧<string>(global::System.Windows.Forms.Clipboard.GetText());
		}
		return 蝾.訧<string>(null);
	}
	object IClipboardService.酘(string format) {
		// The synchronous read reuses the task-returning overload with the same format.
		return 袅.訧<object>(((IClipboardService)this).遑(format));
	}
	void IClipboardService.遑(object nativeData, string text, string alternateData) {
		global::System.Windows.Forms.DataObject dataObject = new global::System.Windows.Forms.DataObject();
		dataObject.SetData(邽.訧, nativeData);
		// Plain text is added only when non-empty, so an empty string puts no text format on the
		// clipboard.
		if (text.Length != 0) {
			dataObject.SetText(text);
		}
		dataObject.SetData(邽.謮, alternateData);
		global::System.Windows.Forms.Clipboard.SetDataObject(dataObject);
	}
}
