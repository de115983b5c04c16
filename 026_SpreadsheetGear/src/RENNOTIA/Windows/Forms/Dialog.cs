/*
 * A Windows Forms dialog base that is bound to a workbook set's UI manager and registers itself
 * with that manager's dialog manager when it is constructed. Load starts a deferred initialization
 * job. That job optionally runs pending state validation and then calls InitEx, and the
 * initializing flag blocks the apply path until the job finishes. State-change events can mark the
 * dialog dirty, and ValidateStateEx runs once per dirty period. The apply and validation paths
 * wrap subclass hooks between the UI manager's 谵 and 謮 calls and report exceptions through it.
 */
using SpreadsheetGear;
using SpreadsheetGear.Commands;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Drawing;
using RENNOTIA.Windows.Forms;

namespace RENNOTIA.Windows.Forms
{
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class Dialog : Form, 㑫, 읔
	{
		/// <summary>
		/// Position comes from Location, but size comes from SettingSize, which is Size.Empty
		/// unless overridden, so a subclass that keeps the defaults reports zero width and height.
		/// </summary>
		void 㑫.訧(out int x, out int y, out int width, out int height, out int defaultWidth, out int defaultHeight, out bool scaleDPI)
		{
			Point location = Location;
			Size settingSize = SettingSize;
			Size settingDefaultSize = SettingDefaultSize;
			x = location.X;
			y = location.Y;
			width = settingSize.Width;
			height = settingSize.Height;
			defaultWidth = settingDefaultSize.Width;
			defaultHeight = settingDefaultSize.Height;
			scaleDPI = SettingScaleDPI;
		}

		/// <summary>
		/// A minimized dialog is restored to Normal first, so Activate brings forward a visible
		/// window.
		/// </summary>
		void 㑫.鑭()
		{
			if (base.WindowState == FormWindowState.Minimized)
			{
				base.WindowState = FormWindowState.Normal;
			}
			base.Activate();
		}

		void 㑫.訧(object owner)
		{
			쌸.訧(UIManager, owner, this, this.ActivateInfo);
		}

		private ErrorProvider errorProvider;

		private 絜 uiManager;

		private ActivationInfo activateInfo;

		private Control exceptionControl;

		private bool stateDirty;

		private bool validatingEntry;

		private bool initializing;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public Dialog()
		{
		}

		/// <summary>
		/// uiManager must be assigned before DialogManager is read, because that property goes
		/// through UIManager. stateDirty starts true, so the first ValidateStateIfDirty call runs
		/// ValidateStateEx. The parameterless constructor sets none of this and leaves uiManager
		/// null.
		/// </summary>
		internal Dialog(IWorkbookSet A_0)
		{
			this.uiManager = 絜.訧(A_0);
			this.DialogManager.謮((㑫)this);
			this.stateDirty = true;
			base.Load += this.Form_Load;
			base.FormClosing += this.Form_Closing;
			base.FormClosed += this.Form_Closed;
			base.Shown += this.Form_Shown;
		}

		protected override void Dispose(bool disposing)
		{
			// The error provider is created lazily, so it is disposed only if something has read
			// ErrorProvider.
			bool flag = disposing && this.errorProvider != null;
			if (flag)
			{
				this.errorProvider.Dispose();
			}
			base.Dispose(disposing);
		}

		internal ErrorProvider ErrorProvider
		{
			get
			{
				bool flag = this.errorProvider == null;
				if (flag)
				{
					// Created on first access, with this dialog set as its container between
					// BeginInit and EndInit.
					this.errorProvider = new ErrorProvider();
					((ISupportInitialize)this.errorProvider).BeginInit();
					this.errorProvider.ContainerControl = this;
					((ISupportInitialize)this.errorProvider).EndInit();
				}
				return this.errorProvider;
			}
		}

		internal virtual Size SettingDefaultSize
		{
			get
			{
				return base.MinimumSize;
			}
		}

		internal virtual bool SettingScaleDPI
		{
			get
			{
				return false;
			}
		}

		internal virtual Size SettingSize
		{
			get
			{
				return Size.Empty;
			}
			set
			{
			}
		}

		internal string Title
		{
			get
			{
				return base.Text;
			}
			set
			{
				base.Text = value;
			}
		}

		internal void 訧(object A_0, 썜 A_1)
		{
		}

		internal 쁇 訧(Control A_0, bool A_1)
		{
			// Uses the same control for both control arguments of the three-argument overload.
			return this.訧(A_0, A_0, A_1);
		}

		internal 쁇 訧(Control A_0, Control A_1, bool A_2)
		{
			return new 쁇(this.UIManager, this.ErrorProvider, A_0, A_1, new 뽀(this.訧), new 븹(this.谵), A_2);
		}

		internal 쉕 訧(Control A_0, Control A_1, 쀣 A_2, double A_3, double A_4)
		{
			return new 쉕(this.UIManager, this.ErrorProvider, A_0, A_1, new 봲(this.訧), A_2, A_3, A_4);
		}

		internal 셎 訧(Control A_0, 쀣 A_1, double A_2, double A_3)
		{
			return new 셎(this.UIManager, this.ErrorProvider, A_0, A_0, new 봲(this.訧), new 븹(this.谵), A_1, A_2, A_3);
		}

		internal void 訧(ListControl A_0, int A_1)
		{
			// Only ComboBox is handled; any other ListControl passes through unchanged. Each call
			// adds another DropDown handler, so calling this twice on one box subscribes twice.
			ComboBox comboBox = A_0 as ComboBox;
			bool flag = comboBox != null;
			if (flag)
			{
				comboBox.MaxDropDownItems = A_1;
				comboBox.DropDown += this.ComboBox_DropDown;
			}
		}

		internal void 訧(TextBox A_0)
		{
			// Focusing the text box selects all of its text.
			A_0.GotFocus += this.TextBox_GotFocus;
		}

		internal void 谵(object A_0, EventArgs A_1)
		{
		}

		private void ComboBox_DropDown(object A_0, EventArgs A_1)
		{
			쌸.訧(A_0 as ComboBox, (List<string>)null);
		}

		private void TextBox_GotFocus(object A_0, EventArgs A_1)
		{
			(A_0 as TextBox).SelectAll();
		}

		internal void 訧(밫 A_0, bool A_1)
		{
			// Nothing happens when 訧() is false. When both 鉟() and 鑭() are true, nothing is
			// applied and the dialog only closes if A_1 is set. Otherwise the value from 鮞() goes
			// through the apply method, with A_1 deciding whether to close.
			bool flag = !A_0.訧();
			if (!flag)
			{
				bool flag2 = A_0.鉟() && A_0.鑭();
				if (!flag2)
				{
					this.訧((object)A_0.鮞(), A_1);
				}
				else
				{
					bool flag3 = A_1;
					if (flag3)
					{
						this.Close();
					}
				}
			}
		}

		internal void 訧(object A_0, CancelEventArgs A_1)
		{
			// validatingEntry stays true while ValidateEx runs. If ValidateEx throws, the
			// exception goes to the UI manager and Cancel keeps its earlier value. The finally
			// block clears the flag and calls 謮 to pair with the 谵 above.
			this.validatingEntry = true;
			this.谵();
			try
			{
				A_1.Cancel = !this.ValidateEx(A_0);
			}
			catch (Exception e)
			{
				this.UIManager.訧(e);
			}
			finally
			{
				this.validatingEntry = false;
				this.謮();
			}
		}

		internal virtual void Form_Closing(object sender, FormClosingEventArgs e)
		{
		}

		internal virtual void Form_Closed(object sender, FormClosedEventArgs e)
		{
			쌸.訧(this.UIManager, sender, e);
		}

		internal virtual void Form_Load(object sender, EventArgs e)
		{
			쌸.訧(this.UIManager, sender, e);
			// Starts initialization with validation first; the resulting task is handed to 袅.訧.
			袅.訧(this.訧(true));
		}

		internal virtual void Form_Shown(object sender, EventArgs e)
		{
			// Subclasses pick the initial focus by overriding FocusControl; the default null
			// leaves focus alone.
			bool flag = this.FocusControl != null;
			if (flag)
			{
				this.FocusControl.Focus();
			}
		}

		protected virtual void InitializeHighDpi()
		{
			쌸.訧((ContainerControl)this);
		}

		internal ActivationInfo ActivateInfo
		{
			get
			{
				return this.activateInfo;
			}
			set
			{
				this.activateInfo = value;
			}
		}

		internal IRange ActiveCell
		{
			get
			{
				// ActiveCell and the other workbook properties below are looked up through the
				// command manager's active validator on every read and are not cached.
				return this.ActiveValidator.䁓();
			}
		}

		internal 釄 ActiveValidator
		{
			get
			{
				return this.CommandManager.ActiveValidator;
			}
		}

		internal CommandManager CommandManager
		{
			get
			{
				return this.UIManager.륩();
			}
		}

		internal __nada31f3b968b8920ecec9859 DialogManager
		{
			get
			{
				return this.UIManager.ꓝ();
			}
		}

		internal Control ExceptionControl
		{
			get
			{
				return this.exceptionControl;
			}
			set
			{
				this.exceptionControl = value;
			}
		}

		internal virtual Control FocusControl
		{
			get
			{
				return null;
			}
		}

		internal bool Initializing
		{
			get
			{
				return this.initializing;
			}
		}

		internal IRange RangeSelection
		{
			get
			{
				return this.ActiveValidator.__n80c36b9fda3038c4155341ff();
			}
		}

		internal 絜 UIManager
		{
			get
			{
				return this.uiManager;
			}
		}

		internal bool ValidatingEntry
		{
			get
			{
				return this.validatingEntry;
			}
		}

		internal 며 WorkbookViewManager
		{
			get
			{
				return ((륩)this.UIManager).蹃();
			}
		}

		internal IWorksheet Worksheet
		{
			get
			{
				return this.ActiveValidator.颉();
			}
		}

		internal IWorkbook Workbook
		{
			get
			{
				return this.ActiveValidator.骗();
			}
		}

		internal IWorkbookSet WorkbookSet
		{
			get
			{
				return ((륩)this.UIManager).訧;
			}
		}

		internal global::System.Threading.Tasks.Task 訧(bool A_0)
		{
			Dialog.InitializationRunner runner = new Dialog.InitializationRunner();
			runner.validateFirst = A_0;
			runner.dialog = this;
			// initializing is set before the job is queued, so apply calls are ignored until
			// InitializationRunner.Run clears the flag in its finally block.
			this.initializing = true;
			// Run is queued as a Deferred job on the UI manager.
			return 蝾.謮(false, this.UIManager.訧(虷.訧.Deferred, new Func<虷, global::System.Threading.Tasks.Task>(runner.Run)));
		}

		internal virtual void InitEx()
		{
		}

		internal virtual void LoadSettings()
		{
		}

		internal virtual void SaveSettings()
		{
		}

		internal bool 訧(Command A_0)
		{
			return this.CommandManager.Execute(A_0);
		}

		internal void 谵()
		{
			((륩)this.UIManager).谵();
		}

		internal void 謮()
		{
			((륩)this.UIManager).謮();
		}

		internal void 訧(object A_0, bool A_1)
		{
			// Does nothing at all while initialization is pending.
			bool initializing = this.Initializing;
			if (!initializing)
			{
				this.谵();
				try
				{
					// Cleared before SetEx so that a failing SetEx can name the control to focus.
					// Close runs only after SetEx returns; on an exception the dialog stays open
					// and focus moves to ExceptionControl if one was set.
					this.ExceptionControl = null;
					this.SetEx(A_0);
					bool flag = A_1;
					if (flag)
					{
						this.Close();
					}
				}
				catch (Exception e)
				{
					this.UIManager.訧(e);
					bool flag2 = this.ExceptionControl != null;
					if (flag2)
					{
						this.ExceptionControl.Focus();
					}
				}
				finally
				{
					this.謮();
				}
			}
		}

		internal virtual void SetEx(object sender)
		{
		}

		internal virtual bool ValidateEx(object sender)
		{
			return true;
		}

		internal virtual void ValidateStateEx()
		{
		}

		internal virtual bool CheckStateChange(땍 e)
		{
			// These nine kinds always count as relevant. EditMode counts only when the new mode is
			// Ready, and every other kind returns false.
			switch (e.ꃁ())
			{
			case 뙔.ActiveCell:
			case 뙔.Selection:
			case 뙔.ActiveWorksheet:
			case 뙔.ActiveWorkbook:
			case 뙔.WorkbookOpened:
			case 뙔.WorkbookClosed:
			case 뙔.WorksheetAdded:
			case 뙔.WorksheetDeleted:
			case 뙔.WorkbookSet:
				break;
			case 뙔.EditMode:
				return e.鉟() == 엡.Ready;
			default:
				return false;
			}
			return true;
		}

		internal virtual void OnStateChange(땍 e)
		{
			// For non-Refresh events the result is ORed into stateDirty, so an earlier dirty mark
			// survives an irrelevant event. Validation runs only when 쌸.訧(e) is true; for example,
			// an ActiveCell change for which it returns false stays dirty until a later Refresh.
			bool flag = e.ꃁ() != 뙔.Refresh;
			if (flag)
			{
				this.stateDirty |= this.CheckStateChange(e);
				bool flag2 = 쌸.訧(e);
				if (flag2)
				{
					this.ValidateStateIfDirty();
				}
			}
			else
			{
				this.ValidateStateIfDirty();
			}
		}

		ActivationInfo 㑫.訧()
		{
			return this.ActivateInfo;
		}

		void 㑫.訧(ActivationInfo value)
		{
			this.ActivateInfo = value;
		}

		string 㑫.酘()
		{
			return base.GetType().Name;
		}

		void 㑫.鉟()
		{
			this.Close();
		}

		void 㑫.鍦()
		{
			this.LoadSettings();
		}

		void 㑫.訧(int width, int height)
		{
			// The size is stored before SaveSettings, so the save sees the new width and height.
			this.SettingSize = new Size(width, height);
			this.SaveSettings();
		}

		void 㑫.訧(object sender, 祀 e)
		{
		}

		void 㑫.訧(虷 uiJob, object sender, 땍 e)
		{
			this.OnStateChange(e);
		}

		private void ValidateStateIfDirty()
		{
			bool flag = this.stateDirty;
			if (flag)
			{
				// The flag is cleared before ValidateStateEx runs, so if that call throws, the
				// state is not retried until another relevant change marks it dirty.
				this.stateDirty = false;
				this.ValidateStateEx();
			}
		}

		int 㑫.謮()
		{
			return base.Bottom;
		}

		int 㑫.谵()
		{
			return base.Height;
		}

		void 㑫.訧(int value)
		{
			base.Height = value;
		}

		int 㑫.贼()
		{
			return base.Left;
		}

		void 㑫.謮(int value)
		{
			base.Left = value;
		}

		int 㑫.蹃()
		{
			return base.Right;
		}

		int 㑫.轊()
		{
			return base.Top;
		}

		void 㑫.谵(int value)
		{
			base.Top = value;
		}

		int 㑫.遑()
		{
			return base.Width;
		}

		void 㑫.贼(int value)
		{
			base.Width = value;
		}

		void 㑫.镴()
		{
			base.Show();
		}

		private sealed class InitializationRunner
		{
			public bool validateFirst;

			public Dialog dialog;

			/// <summary>
			/// Exceptions from validation or InitEx are swallowed, and initializing is always reset
			/// so apply calls work again. The method returns 蝾.訧 in every case.
			/// </summary>
			internal global::System.Threading.Tasks.Task Run(虷 A_0)
			{
				try
				{
					bool flag = this.validateFirst;
					if (flag)
					{
						this.dialog.ValidateStateIfDirty();
					}
					this.dialog.InitEx();
				}
				catch (Exception)
				{
				}
				finally
				{
					this.dialog.initializing = false;
				}
				return 蝾.訧;
			}
		}
	}
}
