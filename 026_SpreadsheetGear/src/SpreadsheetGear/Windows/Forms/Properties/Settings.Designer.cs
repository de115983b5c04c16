#pragma warning disable 1591

namespace SpreadsheetGear.Windows.Forms.Properties {
    
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.10.0.0")]
    internal sealed class Settings : global::System.Configuration.ApplicationSettingsBase {

		private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

		public Settings() {
		} // Settings

		static Settings() {
		} // Settings

		public override object this[string propertyName] {
			get {
				return base[propertyName];
			} // get

			set {
				base[propertyName] = value;
			} // set
		} // this

		// DontRemoveProperties:
		//   This function should never be called.  It is used to insure that
		//   various setting values are not removed by the VS2013 IDE.
		internal static string DontRemoveProperties(Settings settings, string str) {
			settings.AltStartupPath = str;
			settings.CalculateOnDemand = false;
			settings.ChartExplorerLocation = new System.Drawing.Point();
			settings.ChartExplorerSize = new System.Drawing.Size();
			settings.ChartExplorerSplitterDistance = 0;
			settings.ChartExplorerTreeViewState = "";
			settings.ColWidthDialogLocation = new System.Drawing.Point();
			settings.DataSeriesDialogLocation = new System.Drawing.Point();
			settings.DefaultFontName = str;
			settings.DefaultFontSize = str;
			settings.DeleteCellsDialogLocation = new System.Drawing.Point();
			settings.DisplayFormulaStrip = false;
			settings.DisplayStatusStrip = false;
			settings.DisplayToolStripStandard = false;
			settings.FindList = null;
			settings.FindReplaceDialogLocation = new System.Drawing.Point();
			settings.FindReplaceDialogSize = new System.Drawing.Size();
			settings.FindWithin = 0;
			settings.FindLookIn = 0;
			settings.FindSearchOrder = 0;
			settings.FindCaseSensitive = false;
			settings.FindWholeCells = false;
			settings.GoalSeekDialogLocation = new System.Drawing.Point();
			settings.GotoDialogLocation = new System.Drawing.Point();
			settings.GotoDialogSize = new System.Drawing.Size();
			settings.GroupDialogLocation = new System.Drawing.Point();
			settings.InsertCellsDialogLocation = new System.Drawing.Point();
			settings.OptionsDialogLocation = new System.Drawing.Point();
			settings.PasteSpecialDialogLocation = new System.Drawing.Point();
			settings.PrintPreviewLocation = new System.Drawing.Point();
			settings.PrintPreviewSize = new System.Drawing.Size();
			settings.PrintPreviewWindowState = System.Windows.Forms.FormWindowState.Normal;
			settings.RangeExplorerLocation = new System.Drawing.Point();
			settings.RangeExplorerSize = new System.Drawing.Size();
			settings.RangeExplorerSplitterDistance = 0;
			settings.RangeExplorerTreeViewState = "";
			settings.RecentFileList = null;
			settings.RecentFileListMaxEntries = 0;
			settings.ReplaceList = null;
			settings.RowHeightDialogLocation = new System.Drawing.Point();
			settings.ShapeExplorerLocation = new System.Drawing.Point();
			settings.ShapeExplorerSize = new System.Drawing.Size();
			settings.ShapeExplorerSplitterDistance = 0;
			settings.ShapeExplorerTreeViewState = "";
			settings.SheetProtectionDialogLocation = new System.Drawing.Point();
			settings.SheetProtectionDialogSize = new System.Drawing.Size();
			settings.SheetsInNewWorkbook = 0;
			settings.SortExplorerLocation = new System.Drawing.Point();
			settings.SortExplorerSize = new System.Drawing.Size();
			settings.SortExplorerSplitterDistance = 0;
			settings.SortExplorerTreeViewState = "";
			settings.StandardWidthDialogLocation = new System.Drawing.Point();
			settings.UndoLimit = 0;
			settings.UngroupDialogLocation = new System.Drawing.Point();
			settings.WorkbookDesignerForms = null;
			settings.WorkbookDesignerLocation = new System.Drawing.Point();
			settings.WorkbookDesignerSize = new System.Drawing.Size();
			settings.WorkbookDesignerWindowState = System.Windows.Forms.FormWindowState.Normal;
			settings.WorkbookExplorerLocation = new System.Drawing.Point();
			settings.WorkbookExplorerSize = new System.Drawing.Size();
			settings.WorkbookExplorerSplitterDistance = 0;
			settings.WorkbookExplorerTreeViewState = "";
			settings.WorkbookWindowWindowState = System.Windows.Forms.FormWindowState.Normal;
			return
				settings.AltStartupPath +
				settings.CalculateOnDemand.ToString() +
				settings.ChartExplorerLocation.ToString() +
				settings.ChartExplorerSize.ToString() +
				settings.ChartExplorerSplitterDistance.ToString() +
				settings.ChartExplorerTreeViewState +
				settings.ColWidthDialogLocation.ToString() +
				settings.DataSeriesDialogLocation.ToString() +
				settings.DefaultFontName +
				settings.DefaultFontSize +
				settings.DeleteCellsDialogLocation.ToString() +
				settings.DisplayFormulaStrip.ToString() +
				settings.DisplayStatusStrip.ToString() +
				settings.DisplayToolStripStandard.ToString() +
				settings.FindList?.ToString() +
				settings.FindReplaceDialogLocation.ToString() +
				settings.FindReplaceDialogSize.ToString() +
				settings.FindWithin.ToString() +
				settings.FindLookIn.ToString() +
				settings.FindSearchOrder.ToString() +
				settings.FindCaseSensitive.ToString() +
				settings.FindWholeCells.ToString() +
				settings.GoalSeekDialogLocation.ToString() +
				settings.GotoDialogLocation.ToString() +
				settings.GotoDialogSize.ToString() +
				settings.GroupDialogLocation.ToString() +
				settings.InsertCellsDialogLocation.ToString() +
				settings.OptionsDialogLocation.ToString() +
				settings.PasteSpecialDialogLocation.ToString() +
				settings.PrintPreviewLocation.ToString() +
				settings.PrintPreviewSize.ToString() +
				settings.PrintPreviewWindowState.ToString() +
				settings.RangeExplorerLocation.ToString() +
				settings.RangeExplorerSize.ToString() +
				settings.RangeExplorerSplitterDistance.ToString() +
				settings.RangeExplorerTreeViewState +
				settings.RecentFileList?.ToString() +
				settings.RecentFileListMaxEntries.ToString() +
				settings.ReplaceList?.ToString() +
				settings.RowHeightDialogLocation.ToString() +
				settings.ShapeExplorerLocation.ToString() +
				settings.ShapeExplorerSize.ToString() +
				settings.ShapeExplorerSplitterDistance.ToString() +
				settings.ShapeExplorerTreeViewState +
				settings.SheetProtectionDialogLocation.ToString() +
				settings.SheetProtectionDialogSize.ToString() +
				settings.SheetsInNewWorkbook.ToString() +
				settings.SortExplorerLocation.ToString() +
				settings.SortExplorerSize.ToString() +
				settings.SortExplorerSplitterDistance.ToString() +
				settings.SortExplorerTreeViewState +
				settings.StandardWidthDialogLocation.ToString() +
				settings.UndoLimit.ToString() +
				settings.UngroupDialogLocation.ToString() +
				settings.WorkbookDesignerForms?.ToString() +
				settings.WorkbookDesignerLocation.ToString() +
				settings.WorkbookDesignerSize.ToString() +
				settings.WorkbookDesignerWindowState.ToString() +
				settings.WorkbookExplorerLocation.ToString() +
				settings.WorkbookExplorerSize.ToString() +
				settings.WorkbookExplorerSplitterDistance.ToString() +
				settings.WorkbookExplorerTreeViewState +
				settings.WorkbookWindowWindowState.ToString();
		} // DontRemoveProperties

		public override void Save() {
			base.Save();
		} // Save

		private void SettingChangingEventHandler(object sender, global::System.Configuration.SettingChangingEventArgs e) {
		}

		private void SettingsSavingEventHandler(object sender, global::System.ComponentModel.CancelEventArgs e) {
		}

		public static Settings Default {
			get {
				return defaultInstance;
			}
		}

        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::System.Drawing.Point WorkbookDesignerLocation {
            get {
                return ((global::System.Drawing.Point)(this["WorkbookDesignerLocation"]));
            }
            set {
                this["WorkbookDesignerLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Drawing.Size WorkbookDesignerSize {
            get {
                return ((global::System.Drawing.Size)(this["WorkbookDesignerSize"]));
            }
            set {
                this["WorkbookDesignerSize"] = (global::System.Drawing.Size)(value);
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Normal")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Windows.Forms.FormWindowState WorkbookDesignerWindowState {
            get {
                return ((global::System.Windows.Forms.FormWindowState)(this["WorkbookDesignerWindowState"]));
            }
            set {
                this["WorkbookDesignerWindowState"] = (global::System.Windows.Forms.FormWindowState)(value);
            }
        }
        
        [global::System.Configuration.DefaultSettingValueAttribute("Maximized")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::System.Windows.Forms.FormWindowState WorkbookWindowWindowState {
            get {
                return ((global::System.Windows.Forms.FormWindowState)(this["WorkbookWindowWindowState"]));
            }
            set {
                this["WorkbookWindowWindowState"] = (global::System.Windows.Forms.FormWindowState)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Collections.Specialized.StringCollection RecentFileList {
            get {
                return ((global::System.Collections.Specialized.StringCollection)(this["RecentFileList"]));
            }
            set {
                this["RecentFileList"] = (global::System.Collections.Specialized.StringCollection)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public bool DisplayFormulaStrip {
            get {
                return ((bool)(this["DisplayFormulaStrip"]));
            }
            set {
                this["DisplayFormulaStrip"] = (bool)(value);
            }
        }
        
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public bool DisplayStatusStrip {
            get {
                return ((bool)(this["DisplayStatusStrip"]));
            }
            set {
                this["DisplayStatusStrip"] = (bool)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public bool DisplayToolStripStandard {
            get {
                return ((bool)(this["DisplayToolStripStandard"]));
            }
            set {
                this["DisplayToolStripStandard"] = (bool)(value);
            }
        }
        
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::System.Drawing.Point InsertCellsDialogLocation {
            get {
                return ((global::System.Drawing.Point)(this["InsertCellsDialogLocation"]));
            }
            set {
                this["InsertCellsDialogLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Collections.Specialized.StringCollection WorkbookDesignerForms {
            get {
                return ((global::System.Collections.Specialized.StringCollection)(this["WorkbookDesignerForms"]));
            }
            set {
                this["WorkbookDesignerForms"] = (global::System.Collections.Specialized.StringCollection)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Drawing.Point DeleteCellsDialogLocation {
            get {
                return ((global::System.Drawing.Point)(this["DeleteCellsDialogLocation"]));
            }
            set {
                this["DeleteCellsDialogLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Drawing.Point WorkbookExplorerLocation {
            get {
                return ((global::System.Drawing.Point)(this["WorkbookExplorerLocation"]));
            }
            set {
                this["WorkbookExplorerLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Drawing.Size WorkbookExplorerSize {
            get {
                return ((global::System.Drawing.Size)(this["WorkbookExplorerSize"]));
            }
            set {
                this["WorkbookExplorerSize"] = (global::System.Drawing.Size)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("180")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public int WorkbookExplorerSplitterDistance {
            get {
                return ((int)(this["WorkbookExplorerSplitterDistance"]));
            }
            set {
                this["WorkbookExplorerSplitterDistance"] = (int)(value);
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        public global::System.Drawing.Point RangeExplorerLocation {
            get {
                return ((global::System.Drawing.Point)(this["RangeExplorerLocation"]));
            }
            set {
                this["RangeExplorerLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        public global::System.Drawing.Size RangeExplorerSize {
            get {
                return ((global::System.Drawing.Size)(this["RangeExplorerSize"]));
            }
            set {
                this["RangeExplorerSize"] = (global::System.Drawing.Size)(value);
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("180")]
        public int RangeExplorerSplitterDistance {
            get {
                return ((int)(this["RangeExplorerSplitterDistance"]));
            }
            set {
                this["RangeExplorerSplitterDistance"] = (int)(value);
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        public global::System.Drawing.Point GotoDialogLocation {
            get {
                return ((global::System.Drawing.Point)(this["GotoDialogLocation"]));
            }
            set {
                this["GotoDialogLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Drawing.Size GotoDialogSize {
            get {
                return ((global::System.Drawing.Size)(this["GotoDialogSize"]));
            }
            set {
                this["GotoDialogSize"] = (global::System.Drawing.Size)(value);
            }
        }
        
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::System.Drawing.Point SheetProtectionDialogLocation {
            get {
                return ((global::System.Drawing.Point)(this["SheetProtectionDialogLocation"]));
            }
            set {
                this["SheetProtectionDialogLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        public global::System.Drawing.Size SheetProtectionDialogSize {
            get {
                return ((global::System.Drawing.Size)(this["SheetProtectionDialogSize"]));
            }
            set {
                this["SheetProtectionDialogSize"] = (global::System.Drawing.Size)(value);
            }
        }
        
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::System.Drawing.Point RowHeightDialogLocation {
            get {
                return ((global::System.Drawing.Point)(this["RowHeightDialogLocation"]));
            }
            set {
                this["RowHeightDialogLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        public global::System.Drawing.Point ColWidthDialogLocation {
            get {
                return ((global::System.Drawing.Point)(this["ColWidthDialogLocation"]));
            }
            set {
                this["ColWidthDialogLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::System.Drawing.Point StandardWidthDialogLocation {
            get {
                return ((global::System.Drawing.Point)(this["StandardWidthDialogLocation"]));
            }
            set {
                this["StandardWidthDialogLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::System.Drawing.Point OptionsDialogLocation {
            get {
                return ((global::System.Drawing.Point)(this["OptionsDialogLocation"]));
            }
            set {
                this["OptionsDialogLocation"] = (global::System.Drawing.Point)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("3")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public int SheetsInNewWorkbook {
            get {
                return ((int)(this["SheetsInNewWorkbook"]));
            }
            set {
                this["SheetsInNewWorkbook"] = (int)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("8")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public int RecentFileListMaxEntries {
            get {
                return ((int)(this["RecentFileListMaxEntries"]));
            }
            set {
                this["RecentFileListMaxEntries"] = (int)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string AltStartupPath {
            get {
                return ((string)(this["AltStartupPath"]));
            }
            set {
                this["AltStartupPath"] = (string)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        public bool CalculateOnDemand {
            get {
                return ((bool)(this["CalculateOnDemand"]));
            }
            set {
                this["CalculateOnDemand"] = (bool)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("16")]
        public int UndoLimit {
            get {
                return ((int)(this["UndoLimit"]));
            }
            set {
                this["UndoLimit"] = (int)(value);
            }
        }
        
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
		public global::System.Drawing.Point PasteSpecialDialogLocation {
			get {
				return ((global::System.Drawing.Point)(this["PasteSpecialDialogLocation"]));
			}
			set {
				this["PasteSpecialDialogLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		public global::System.Drawing.Point ShapeExplorerLocation {
			get {
				return ((global::System.Drawing.Point)(this["ShapeExplorerLocation"]));
			}
			set {
				this["ShapeExplorerLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		public global::System.Drawing.Size ShapeExplorerSize {
			get {
				return ((global::System.Drawing.Size)(this["ShapeExplorerSize"]));
			}
			set {
				this["ShapeExplorerSize"] = (global::System.Drawing.Size)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("180")]
		[global::System.Configuration.UserScopedSettingAttribute()]
		public int ShapeExplorerSplitterDistance {
			get {
				return ((int)(this["ShapeExplorerSplitterDistance"]));
			}
			set {
				this["ShapeExplorerSplitterDistance"] = (int)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public global::System.Drawing.Point GroupDialogLocation {
			get {
				return ((global::System.Drawing.Point)(this["GroupDialogLocation"]));
			}
			set {
				this["GroupDialogLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		[global::System.Configuration.UserScopedSettingAttribute()]
		public global::System.Drawing.Point UngroupDialogLocation {
			get {
				return ((global::System.Drawing.Point)(this["UngroupDialogLocation"]));
			}
			set {
				this["UngroupDialogLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("Default")]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public string DefaultFontName {
			get {
				return ((string)(this["DefaultFontName"]));
			}
			set {
				this["DefaultFontName"] = (string)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		public global::System.Drawing.Point FindReplaceDialogLocation {
			get {
				return ((global::System.Drawing.Point)(this["FindReplaceDialogLocation"]));
			}
			set {
				this["FindReplaceDialogLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("")]
		[global::System.Configuration.UserScopedSettingAttribute()]
		public string RangeExplorerTreeViewState {
			get {
				return ((string)(this["RangeExplorerTreeViewState"]));
			}
			set {
				this["RangeExplorerTreeViewState"] = (string)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("")]
		public string ShapeExplorerTreeViewState {
			get {
				return ((string)(this["ShapeExplorerTreeViewState"]));
			}
			set {
				this["ShapeExplorerTreeViewState"] = (string)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("")]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public string WorkbookExplorerTreeViewState {
			get {
				return ((string)(this["WorkbookExplorerTreeViewState"]));
			}
			set {
				this["WorkbookExplorerTreeViewState"] = (string)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		public global::System.Drawing.Point SortExplorerLocation {
			get {
				return ((global::System.Drawing.Point)(this["SortExplorerLocation"]));
			}
			set {
				this["SortExplorerLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		public global::System.Drawing.Size SortExplorerSize {
			get {
				return ((global::System.Drawing.Size)(this["SortExplorerSize"]));
			}
			set {
				this["SortExplorerSize"] = (global::System.Drawing.Size)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("150")]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public int SortExplorerSplitterDistance {
			get {
				return ((int)(this["SortExplorerSplitterDistance"]));
			}
			set {
				this["SortExplorerSplitterDistance"] = (int)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("")]
		public string SortExplorerTreeViewState {
			get {
				return ((string)(this["SortExplorerTreeViewState"]));
			}
			set {
				this["SortExplorerTreeViewState"] = (string)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		public global::System.Drawing.Size FindReplaceDialogSize {
			get {
				return ((global::System.Drawing.Size)(this["FindReplaceDialogSize"]));
			}
			set {
				this["FindReplaceDialogSize"] = (global::System.Drawing.Size)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public global::System.Collections.Specialized.StringCollection FindList {
			get {
				return ((global::System.Collections.Specialized.StringCollection)(this["FindList"]));
			}
			set {
				this["FindList"] = (global::System.Collections.Specialized.StringCollection)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		public global::System.Collections.Specialized.StringCollection ReplaceList {
			get {
				return ((global::System.Collections.Specialized.StringCollection)(this["ReplaceList"]));
			}
			set {
				this["ReplaceList"] = (global::System.Collections.Specialized.StringCollection)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("0")]
		public int FindWithin {
			get {
				return ((int)(this["FindWithin"]));
			}
			set {
				this["FindWithin"] = (int)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("0")]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public int FindLookIn {
			get {
				return ((int)(this["FindLookIn"]));
			}
			set {
				this["FindLookIn"] = (int)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("0")]
		public int FindSearchOrder {
			get {
				return ((int)(this["FindSearchOrder"]));
			}
			set {
				this["FindSearchOrder"] = (int)(value);
			}
		}

		[global::System.Configuration.DefaultSettingValueAttribute("False")]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		public bool FindCaseSensitive {
			get {
				return ((bool)(this["FindCaseSensitive"]));
			}
			set {
				this["FindCaseSensitive"] = (bool)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("False")]
		public bool FindWholeCells {
			get {
				return ((bool)(this["FindWholeCells"]));
			}
			set {
				this["FindWholeCells"] = (bool)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("Default")]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public string DefaultFontSize {
			get {
				return ((string)(this["DefaultFontSize"]));
			}
			set {
				this["DefaultFontSize"] = (string)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		public global::System.Drawing.Point ChartExplorerLocation {
			get {
				return ((global::System.Drawing.Point)(this["ChartExplorerLocation"]));
			}
			set {
				this["ChartExplorerLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		[global::System.Configuration.UserScopedSettingAttribute()]
		public global::System.Drawing.Size ChartExplorerSize {
			get {
				return ((global::System.Drawing.Size)(this["ChartExplorerSize"]));
			}
			set {
				this["ChartExplorerSize"] = (global::System.Drawing.Size)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("180")]
		public int ChartExplorerSplitterDistance {
			get {
				return ((int)(this["ChartExplorerSplitterDistance"]));
			}
			set {
				this["ChartExplorerSplitterDistance"] = (int)(value);
			}
		}

		[global::System.Configuration.DefaultSettingValueAttribute("")]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		public string ChartExplorerTreeViewState {
			get {
				return ((string)(this["ChartExplorerTreeViewState"]));
			}
			set {
				this["ChartExplorerTreeViewState"] = (string)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		[global::System.Configuration.UserScopedSettingAttribute()]
		public global::System.Drawing.Point DataSeriesDialogLocation {
			get {
				return ((global::System.Drawing.Point)(this["DataSeriesDialogLocation"]));
			}
			set {
				this["DataSeriesDialogLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public global::System.Drawing.Point GoalSeekDialogLocation {
			get {
				return ((global::System.Drawing.Point)(this["GoalSeekDialogLocation"]));
			}
			set {
				this["GoalSeekDialogLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("100, 100")]
		[global::System.Configuration.UserScopedSettingAttribute()]
		public global::System.Drawing.Point PrintPreviewLocation {
			get {
				return ((global::System.Drawing.Point)(this["PrintPreviewLocation"]));
			}
			set {
				this["PrintPreviewLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public global::System.Drawing.Size PrintPreviewSize {
			get {
				return ((global::System.Drawing.Size)(this["PrintPreviewSize"]));
			}
			set {
				this["PrintPreviewSize"] = (global::System.Drawing.Size)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("Normal")]
		[global::System.Configuration.UserScopedSettingAttribute()]
		public global::System.Windows.Forms.FormWindowState PrintPreviewWindowState {
			get {
				return ((global::System.Windows.Forms.FormWindowState)(this["PrintPreviewWindowState"]));
			}
			set {
				this["PrintPreviewWindowState"] = (global::System.Windows.Forms.FormWindowState)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		public global::System.Drawing.Point AutoFilterCustomDialogLocation {
			get {
				return ((global::System.Drawing.Point)(this["AutoFilterCustomDialogLocation"]));
			}
			set {
				this["AutoFilterCustomDialogLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public global::System.Drawing.Size AutoFilterCustomDialogSize {
			get {
				return ((global::System.Drawing.Size)(this["AutoFilterCustomDialogSize"]));
			}
			set {
				this["AutoFilterCustomDialogSize"] = (global::System.Drawing.Size)(value);
			}
		}

		[global::System.Configuration.DefaultSettingValueAttribute("-1, -1")]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public global::System.Drawing.Point AutoFilterTop10DialogLocation {
			get {
				return ((global::System.Drawing.Point)(this["AutoFilterTop10DialogLocation"]));
			}
			set {
				this["AutoFilterTop10DialogLocation"] = (global::System.Drawing.Point)(value);
			}
		}

		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.Configuration.UserScopedSettingAttribute()]
		[global::System.Configuration.DefaultSettingValueAttribute("0")]
		public int WorkbookDesignerControlType {
			get {
				return ((int)(this["WorkbookDesignerControlType"]));
			}
			set {
				this["WorkbookDesignerControlType"] = (int)(value);
			}
		}
	}
}

#pragma warning restore 1591
