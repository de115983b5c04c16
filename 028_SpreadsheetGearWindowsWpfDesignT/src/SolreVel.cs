using System;

using System.Windows.Threading;
using Microsoft.VisualStudio.DesignTools.Extensibility;
using Microsoft.VisualStudio.DesignTools.Extensibility.Interaction;
using Microsoft.VisualStudio.DesignTools.Extensibility.Metadata;
using Microsoft.VisualStudio.DesignTools.Extensibility.Features;
using Microsoft.VisualStudio.DesignTools.Extensibility.Model;

using System.Windows;

namespace SpreadsheetGear.Windows.Wpf.DesignTools
{
    public class CustomContextMenuProvider : PrimarySelectionContextMenuProvider 
    {
        // Executed whenever the Workbook Designer context menu option is selected in the authoring tool.
        private void ShowWorkbookDesigner_Execute(object sender, MenuActionEventArgs e)
        {
            // This becomes the target for every later send and timer tick.
            SelectedCtrl = e.Selection.PrimarySelection;

            SendSGDesignerProperty("ShowWorkbookDesigner", "SG Designer Show", delegate(string retValue)
            {
                // If the properties window is not closed (by the user), the ModelItem 
                // being selected and the properties is still valid. 
                // SG Designer can be activated.
                if (retValue == "SG DESIGNER ACTIVATED")
                {

                }
                // If the properties window is not closed (by the user), the ModelItem 
                // and its properties are still valid.
                // SG Designer was can be loaded, start the status check timer.
                else if (retValue == "SG DESIGNER LOADED")
                {
                    CheckStartTimer();
                }
                // SG Designer failed to load
                else if (retValue == "SG DESIGNER FAIL")
                {
                    CheckStopTimer();

                    // Shown only for the fail reply. Other replies leave the timer as it was.
                    MessageBox.Show("To use Workbook Designer at design-time please build your project and try again.", "SpreadsheetGear Workbook Designer", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                }
            });
        }

        // Executed when status check timer ticks (every 1 second).
        private void Timer_Tick(object sender, System.EventArgs e) 
        {
            // Get the property value and check its content to determine if
            // the state of the workbook has been modified. 
            SendSGDesignerProperty("Timer_Tick", "SG WorkbookSetState", delegate(string retValue)
            {
                // Workbook state has not been modified, stay in status check timer mode.
                if (retValue == "SG STATE UNMODIFIED")
                {
                }
                // Workbook state has been modified, update the control property.
                else if (retValue == "SG STATE MODIFIED")
                {
                    // Uses the control from the most recent menu action, not necessarily the one
                    // that started the timer.
                    ModelPropertyCollection properties = this.SelectedCtrl.Properties;

                    ModelProperty property = properties[SGWorkbookSetStateProperty];
                    if (property != null)
                    {
                        ModelItem modelItem = property.Value;
                        if (modelItem != null)
                        {
                            object obj = modelItem.GetCurrentValue();
                            if (obj != null)
                            {
                                string str = obj as string;
                                if (str != null && !string.IsNullOrEmpty(str))
                                {
                                    // Copies the value the live control holds into the design
                                    // model, so the edited workbook state is stored as the
                                    // property's value.
                                    properties[SGWorkbookSetStateProperty].SetValue(str);
                                }
                            }
                        }
                    }

                    // Clear Sg Designer Property
                    properties[SGDesignerProperty].SetValue("SG Finish");
                }
                // SG Designer window has been closed (by user window close etc.), stop timer.
                else if (retValue == "SG STATE STOP")
                {
                    CheckStopTimer();
                }
            });
        }

        private void CheckStartTimer()
        {
            // The timer and the Disposing handler are set up only once. Later calls just restart
            // the existing timer.
            if (null == Timer)
            {
                Timer = new DispatcherTimer();
                // A DispatcherTimer ticks on the thread that created it, so each one-second poll
                // touches the model on the designer's UI thread.
                Timer.Interval = new TimeSpan(0, 0, 1);
                Timer.Tick += new EventHandler(Timer_Tick);

                SelectedCtrl.Context.Disposing += new EventHandler(Context_Disposing);
            }

            Timer.Start(); 
        }

        // Executed when authoring tool disposing event occurs.
        private void Context_Disposing(object sender, System.EventArgs e) 
        {
            // The timer is stopped before the close command, so no poll runs against a context
            // that is going away.
            CheckStopTimer();

            SendSGDesignerProperty("Context_Disposing", "SG Designer Close", delegate(string retValue)
            {
                if (retValue == "SG DESIGNER CLOSED")
                {
                }
            });
        }

        private void CheckStopTimer()
        {
            DispatcherTimer timer = Timer;
            if (null != timer)
            {
                // The field is cleared before stopping, so a nested call from the tick handler or
                // the disposing handler sees null and returns at once.
                Timer = null;

                timer.Stop();
                timer.Tick -= new EventHandler(Timer_Tick);

                if (null != SelectedCtrl)
                {
                    // Removing a new delegate works because delegates compare equal by target and
                    // method.
                    SelectedCtrl.Context.Disposing -= new EventHandler(Context_Disposing);
                }
            }
        }

        /// <summary>
        /// Sends a command by writing val into the WorkbookDesign property, then reads the
        /// property's live value back as the control's reply. A null, non-string or empty reply
        /// never reaches the callback.
        /// </summary>
        private void SendSGDesignerProperty(string name, string val, Action<string> action)
        {
            // Without a selected control, nothing is sent and polling stops.
            if (null != SelectedCtrl)
            {
                ModelPropertyCollection properties = this.SelectedCtrl.Properties;
                
                try
                {
                    // Get designer property
                    ModelProperty property = properties[SGDesignerProperty];
                    if (property != null)
                    {
                        // Set property value
                        property.SetValue(val);

                        property = properties[SGDesignerProperty];
                        if (property != null)
                        {
                            ModelItem modelItem = properties[SGDesignerProperty].Value;
                            if (modelItem != null)
                            {
                                object obj = modelItem.GetCurrentValue();
                                if (obj != null)
                                {
                                    string str = obj as string;
                                    if (str != null && !string.IsNullOrEmpty(str))
                                    {
                                        // Handle return value
                                        action.Invoke(str);
                                    }
                                }
                            }
                        }
                    }
                }
                catch
                {
                    // Any failure while sending or handling the reply ends polling. The exception
                    // is swallowed, so the caller gets no callback.
                    CheckStopTimer();
                }
                finally
                {
                    // Runs after any exception as well, so every command leaves WorkbookDesign
                    // cleared and the next send starts from no value.
                    properties[SGDesignerProperty].ClearValue();
                }
            }
            else
            {
                CheckStopTimer();
            }
        }

        public CustomContextMenuProvider() 
        {
            // Define the option to appear in the context menu.
            MenuAction showWorkbookDesignerMenu = new MenuAction("Workbook Designer");
            showWorkbookDesignerMenu.Execute += new EventHandler<MenuActionEventArgs>(ShowWorkbookDesigner_Execute);

            MenuGroup workbookDesignerMenu = new MenuGroup("WorkbookDesignerGroup", "Workbook Designer");
            workbookDesignerMenu.Items.Add(showWorkbookDesignerMenu);

            Items.Add(workbookDesignerMenu);
        }

        ModelItem SelectedCtrl;
        DispatcherTimer Timer;

        // Control property names
        const string SGDesignerProperty = "WorkbookDesign";
        const string SGWorkbookSetStateProperty = "WorkbookSetState";
    }

    public class WorkbookViewDefaultInitializer : DefaultInitializer
    {
        public override void InitializeDefaults(ModelItem item)
        {
            // The defaults of 288 by 162 give a 16:9 area, because 288 / 162 = 1.78.
            item.Properties["Height"].SetValue("162");
            item.Properties["Width"].SetValue("288");

            // Pass on handling to base initializer.
            base.InitializeDefaults(item);
        }
    }

    public class FormulaBarDefaultInitializer : DefaultInitializer
    {
        public override void InitializeDefaults(ModelItem item)
        {
            // Only the width gets a default here. The height is left to the base initializer.
            item.Properties["Width"].SetValue("288");

            // Pass on handling to base initializer.
            base.InitializeDefaults(item);
        }
    }

    public class RegisterMetaData : IProvideAttributeTable 
    {
        public AttributeTable AttributeTable
        {
            get
            {
                AttributeTableBuilder attTableBuilder = new AttributeTableBuilder();

                // The types are named by string, so building this table needs no compile-time
                // reference to the control assembly.
                string WorkbookViewType = "SpreadsheetGear.Windows.Controls.WorkbookView";
                string FormulaBarType = "SpreadsheetGear.Windows.Controls.FormulaBar";

                // Designer WorkbookView option
                attTableBuilder.AddCustomAttributes(WorkbookViewType, new ToolboxBrowsableAttribute(true));
                // Only WorkbookView gets the context menu. FormulaBar gets just the toolbox entry
                // and a default width.
                attTableBuilder.AddCustomAttributes(WorkbookViewType, new FeatureAttribute(typeof(CustomContextMenuProvider)));
                attTableBuilder.AddCustomAttributes(WorkbookViewType, new FeatureAttribute(typeof(WorkbookViewDefaultInitializer)));

                // Designer FormulaBar option
                attTableBuilder.AddCustomAttributes(FormulaBarType, new ToolboxBrowsableAttribute(true));
                attTableBuilder.AddCustomAttributes(FormulaBarType, new FeatureAttribute(typeof(FormulaBarDefaultInitializer)));

                return attTableBuilder.CreateTable();
            }
        }
    }

}
