/*
 * Shows a modal password prompt with an optional confirmation box and checks the entry when the
 * user closes the dialog with OK. A caller can attach validator delegates that receive the typed
 * password in a ClosingContext and can cancel the close. Without a validator, a visible
 * confirmation box must match the password exactly. A failed check shows an error, focuses the box
 * at fault and keeps the dialog open.
 */
using System;
using System.Windows.Forms;

internal class PasswordDialog : Form
{
	private DialogConverter converter;

	private PasswordValidator _validator;

	private OperationState _validatorState;

	private global::System.ComponentModel.IContainer _container;

	private System.Windows.Forms.TableLayoutPanel _tableLayoutPanelMain;

	private System.Windows.Forms.Label _labelPassword;

	private System.Windows.Forms.Label _labelConfirm;

	private System.Windows.Forms.TextBox _textBoxPassword;

	private System.Windows.Forms.TextBox _textBoxConfirm;

	private System.Windows.Forms.TableLayoutPanel _tableLayoutPanelButtons;

	private System.Windows.Forms.Button _buttonOK;

	private System.Windows.Forms.Button _buttonCancel;

	internal PasswordDialog(SpreadsheetGear.IWorkbookSet workbookSet)
	{
		this.converter = DialogConverter.FromWorkbookSet(workbookSet);
		this.InitializeComponent();
		UiUtils.ApplyResources(this);
		// Each text box selects all of its content on focus, so typing replaces the old entry.
		this.SelectAllOnFocus(this._textBoxPassword);
		this.SelectAllOnFocus(this._textBoxConfirm);
	}

	private DialogConverter _converter
	{
		get
		{
			return this.converter;
		}
	}

	internal string _ConfirmationText
	{
		get
		{
			return this._textBoxConfirm.Text;
		}
	}

	/// <summary>
	/// Shows or hides the confirmation box and its label together; while they are hidden, no match
	/// check runs on close.
	/// </summary>
	internal bool _ConfirmVisible
	{
		get
		{
			return this._textBoxConfirm.Visible;
		}
		set
		{
			this._textBoxConfirm.Visible = value;
			this._labelConfirm.Visible = value;
		}
	}

	/// <summary>
	/// True as soon as the confirmation box holds any text.
	/// </summary>
	internal bool _ConfirmedTextChanged
	{
		get
		{
			return this._textBoxConfirm.TextLength > 0;
		}
	}

	internal bool _TextChanged
	{
		get
		{
			return this._textBoxPassword.TextLength > 0;
		}
	}

	internal DialogResult _DialogResult
	{
		get
		{
			return this.DialogResult;
		}
	}

	internal string _Text
	{
		get
		{
			return this._textBoxPassword.Text;
		}
	}

	/// <summary>
	/// Fills both boxes with the same value, so the match check on OK passes for it.
	/// </summary>
	internal void _SetText(string value)
	{
		this._textBoxConfirm.Text = value;
		this._textBoxPassword.Text = value;
	}

	internal void _SetLabelText(string value)
	{
		this._labelPassword.Text = value;
	}

	internal void _Clear()
	{
		this._textBoxPassword.Clear();
		this._textBoxConfirm.Clear();
	}

	/// <summary>
	/// Null is ignored. Each call combines another validator into the chain, but the state tag
	/// passed to all of them is replaced by the latest one.
	/// </summary>
	internal void _SetValidatesDelegate(PasswordValidator validatesDelegate, OperationState callbackTag)
	{
		if (validatesDelegate != null)
		{
			this._validator = (PasswordValidator)Delegate.Combine(this._validator, validatesDelegate);
			this._validatorState = callbackTag;
		}
	}

	protected override void OnLoad(EventArgs e)
	{
		base.OnLoad(e);
		UiUtils.InitializeForm(this._converter, this, true);
	}

	/// <summary>
	/// Only an OK result is checked, so Cancel and other closes pass straight through; when a
	/// validator exists, the confirmation box is not compared.
	/// </summary>
	private void PasswordDialog_FormClosing(object sender, FormClosingEventArgs e)
	{
		if (this._DialogResult == System.Windows.Forms.DialogResult.OK)
		{
			if (this._validator != null)
			{
				ClosingContext context = new ClosingContext();
				context.SetPassword(this._Text);
				this._validator(this._validatorState, this, context);
				if (context.Cancel)
				{
					UiUtils.ShowError(this, "You have entered an invalid password.");
					this._textBoxPassword.Focus();
					e.Cancel = true;
					return;
				}
			}
			else
			{
				// object.Equals compares the two strings by exact value, so case and spaces
				// matter.
				if (this._ConfirmVisible && !object.Equals(this._Text, this._ConfirmationText))
				{
					UiUtils.ShowError(this, "Confirmation password must be identical to password.");
					this._textBoxConfirm.Focus();
					e.Cancel = true;
					return;
				}
			}
		}
	}

	private void SelectAllOnFocus(System.Windows.Forms.TextBox textBox)
	{
		textBox.GotFocus += new System.EventHandler(this.TextBox_GotFocus);
	}

	private void TextBox_GotFocus(object sender, System.EventArgs e)
	{
		((System.Windows.Forms.TextBox)sender).SelectAll();
	}

	/// <summary> 
	/// Clean up any resources being used.
	/// </summary>
	protected override void Dispose(bool disposing)
	{
		if (disposing && (_container != null))
		{
			_container.Dispose();
		}
		base.Dispose(disposing);
	}

	#region Windows Form Designer generated code
	/// <summary>
	/// Required method for Designer support - do not modify
	/// the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{
		this._tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this._tableLayoutPanelButtons = new System.Windows.Forms.TableLayoutPanel();
		this._buttonOK = new System.Windows.Forms.Button();
		this._buttonCancel = new System.Windows.Forms.Button();
		this._labelPassword = new System.Windows.Forms.Label();
		this._labelConfirm = new System.Windows.Forms.Label();
		this._textBoxConfirm = new System.Windows.Forms.TextBox();
		this._textBoxPassword = new System.Windows.Forms.TextBox();
		this._tableLayoutPanelMain.SuspendLayout();
		this._tableLayoutPanelButtons.SuspendLayout();
		this.SuspendLayout();
		// 
		// tableLayoutPanelMain
		// 
		this._tableLayoutPanelMain.AutoSize = true;
		this._tableLayoutPanelMain.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this._tableLayoutPanelMain.ColumnCount = 1;
		this._tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this._tableLayoutPanelMain.Controls.Add(this._tableLayoutPanelButtons, 0, 6);
		this._tableLayoutPanelMain.Controls.Add(this._labelPassword, 0, 0);
		this._tableLayoutPanelMain.Controls.Add(this._labelConfirm, 0, 3);
		this._tableLayoutPanelMain.Controls.Add(this._textBoxConfirm, 0, 4);
		this._tableLayoutPanelMain.Controls.Add(this._textBoxPassword, 0, 1);
		this._tableLayoutPanelMain.Location = new System.Drawing.Point(10, 10);
		this._tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(10);
		this._tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this._tableLayoutPanelMain.RowCount = 7;
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this._tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this._tableLayoutPanelMain.Size = new System.Drawing.Size(293, 133);
		this._tableLayoutPanelMain.TabIndex = 0;
		// 
		// tableLayoutPanelButtons
		// 
		this._tableLayoutPanelButtons.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
		this._tableLayoutPanelButtons.AutoSize = true;
		this._tableLayoutPanelButtons.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this._tableLayoutPanelButtons.ColumnCount = 2;
		this._tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this._tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this._tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this._tableLayoutPanelButtons.Controls.Add(this._buttonOK, 0, 0);
		this._tableLayoutPanelButtons.Controls.Add(this._buttonCancel, 1, 0);
		this._tableLayoutPanelButtons.Location = new System.Drawing.Point(131, 101);
		this._tableLayoutPanelButtons.Margin = new System.Windows.Forms.Padding(3, 3, 0, 3);
		this._tableLayoutPanelButtons.Name = "tableLayoutPanelButtons";
		this._tableLayoutPanelButtons.RowCount = 1;
		this._tableLayoutPanelButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this._tableLayoutPanelButtons.Size = new System.Drawing.Size(162, 29);
		this._tableLayoutPanelButtons.TabIndex = 4;
		// 
		// buttonOK
		// 
		this._buttonOK.AutoSize = true;
		this._buttonOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this._buttonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
		this._buttonOK.Location = new System.Drawing.Point(3, 3);
		this._buttonOK.MinimumSize = new System.Drawing.Size(75, 0);
		this._buttonOK.Name = "buttonOK";
		this._buttonOK.Size = new System.Drawing.Size(75, 23);
		this._buttonOK.TabIndex = 0;
		this._buttonOK.Text = "OK";
		this._buttonOK.UseVisualStyleBackColor = true;
		// 
		// buttonCancel
		// 
		this._buttonCancel.AutoSize = true;
		this._buttonCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this._buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
		this._buttonCancel.Location = new System.Drawing.Point(84, 3);
		this._buttonCancel.MinimumSize = new System.Drawing.Size(75, 0);
		this._buttonCancel.Name = "buttonCancel";
		this._buttonCancel.Size = new System.Drawing.Size(75, 23);
		this._buttonCancel.TabIndex = 1;
		this._buttonCancel.Text = "Cancel";
		this._buttonCancel.UseVisualStyleBackColor = true;
		// 
		// labelPassword
		// 
		this._labelPassword.AutoSize = true;
		this._labelPassword.Location = new System.Drawing.Point(3, 0);
		this._labelPassword.Name = "labelPassword";
		this._labelPassword.Size = new System.Drawing.Size(56, 13);
		this._labelPassword.TabIndex = 0;
		this._labelPassword.Text = "&Password:";
		// 
		// labelConfirm
		// 
		this._labelConfirm.AutoSize = true;
		this._labelConfirm.Location = new System.Drawing.Point(3, 49);
		this._labelConfirm.Name = "labelConfirm";
		this._labelConfirm.Size = new System.Drawing.Size(93, 13);
		this._labelConfirm.TabIndex = 2;
		this._labelConfirm.Text = "&Confirm password:";
		// 
		// textBoxConfirm
		// 
		this._textBoxConfirm.Dock = System.Windows.Forms.DockStyle.Fill;
		this._textBoxConfirm.Location = new System.Drawing.Point(3, 65);
		this._textBoxConfirm.Name = "textBoxConfirm";
		this._textBoxConfirm.Size = new System.Drawing.Size(287, 20);
		this._textBoxConfirm.TabIndex = 3;
		this._textBoxConfirm.UseSystemPasswordChar = true;
		// 
		// textBoxPassword
		// 
		this._textBoxPassword.Dock = System.Windows.Forms.DockStyle.Fill;
		this._textBoxPassword.Location = new System.Drawing.Point(3, 16);
		this._textBoxPassword.Name = "textBoxPassword";
		this._textBoxPassword.Size = new System.Drawing.Size(287, 20);
		this._textBoxPassword.TabIndex = 1;
		this._textBoxPassword.UseSystemPasswordChar = true;
		// 
		// PasswordDialog
		// 
		this.AcceptButton = this._buttonOK;
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.AutoSize = true;
		this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.CancelButton = this._buttonCancel;
		this.ClientSize = new System.Drawing.Size(323, 189);
		this.Controls.Add(this._tableLayoutPanelMain);
		this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
		this.MaximizeBox = false;
		this.MinimizeBox = false;
		this.Name = "PasswordDialog";
		this.ShowIcon = false;
		this.ShowInTaskbar = false;
		this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
		this.Text = "Password";
		this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.PasswordDialog_FormClosing);
		this._tableLayoutPanelMain.ResumeLayout(false);
		this._tableLayoutPanelMain.PerformLayout();
		this._tableLayoutPanelButtons.ResumeLayout(false);
		this._tableLayoutPanelButtons.PerformLayout();
		this.ResumeLayout(false);
		this.PerformLayout();
	}
	#endregion
}
