/*
 * Decides which AppContainer a new or opened model goes into, then starts or reuses it. Each
 * CreateAppContainer overload wraps its MainScreen constructor call in a startup action and passes
 * it to GetOrCreateAppContainer. That method either makes a new container or queues the action on
 * the active running one. TryRunAppContainer then starts the container or, if the active one is
 * only hidden, shows its window again. The overload that takes the timeline dialog turns the
 * user's choices into time nodes and picks one of the other overloads according to the chosen
 * template.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using FenbeRo;
using NetOffice.ExcelApi;
using NetOffice.OfficeApi.Enums;
using UINext;
using UINext.ViewModels;
using UINext.Views;
using Component = UINext.ViewModels.Component;

namespace ModelMaker
{
    public static class AppContainerManager
    {
        /// <summary>
        /// Returns false when the caller should not create a container. With IsImmortal true it
        /// returns true at once. Otherwise it waits for any close in progress and returns false if
        /// the active window is still visible afterwards.
        /// </summary>
        private static bool WaitOnClose()
        {
            if (AppContainer.IsImmortal)
            {
                return true;
            }
            
            //wait until any close operations are complete
            AppContainer.CloseWaitHandle.WaitOne(); 
            
            //check that the close operation was successful
            if (AppContainer.ActiveContainer != null && !AppContainer.ActiveContainer.IsMainWindowHidden) 
                return false;
            
            return true;
        }

        /// <summary>
        /// Blank-model start that returns null when WaitOnClose refuses. The financial year end is
        /// 1 January of the following year, so a call made during year Y passes 1 January of Y+1.
        /// </summary>
        public static AppContainer CreateAppContainer(Application xlApp)
        {
            if (!WaitOnClose()) 
                return null;

            return GetOrCreateAppContainer(()=>
            {
                var fyEnd = Microsoft.VisualBasic.DateAndTime.DateSerial(
                    Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.DateAndTime.Now)+1, 1,1);
                new MainScreen(xlApp, true, "", fyEnd, timeStep.Year, 10,12,"",
                    new ObservableCollection<Component>(), true);
            });
        }

        /// <summary>
        /// The MainScreen is not built here: it is created when the container's thread runs the
        /// action.
        /// </summary>
        public static AppContainer CreateAppContainer(Application xlApp, string projectDescription, bool viewerMode, bool treatAsFileName = false)
        {
            if (!WaitOnClose()) 
                return null;

            return GetOrCreateAppContainer(()=>
            {
                new MainScreen(xlApp, projectDescription, treatAsFileName, viewerMode);
            });
        }

        public static AppContainer CreateAppContainer(Application excelApp, DateTime startDate, DateTime finCloseDate, float constructionMonths, float operationalYears,
        int financialYearEndMonth, string defaultUnit, string templateFileName, ObservableCollection<UINext.ViewModels.Component> extraComponents,
        ITimeNode primaryTimeNode, ITimeNode secondaryTimeNode, DateTime? lastActualsDate)
        {
            
            if (!WaitOnClose()) 
                return null;

            // AddActuals runs after the constructor inside the same action, so both run on the
            // container's thread and in that order.
            return GetOrCreateAppContainer(()=>{
            new MainScreen(excelApp, startDate, finCloseDate,constructionMonths, operationalYears,
                    financialYearEndMonth, defaultUnit, templateFileName, extraComponents, primaryTimeNode,  secondaryTimeNode, true);
            if (lastActualsDate.HasValue)
                    MainScreen.AddActuals((DateTime) lastActualsDate, true);
            }); 
        }

        public static AppContainer CreateAppContainer(Application excelApp, bool addTimeNode, string defaultUnits,
            DateTime startDate,
            timeStep modelPeriodicity, int modelDuration, int financialYearEndMonth, string templateName,
            ObservableCollection<UINext.ViewModels.Component> extraComponents, DateTime? lastActualsDate)
        {
            if (!WaitOnClose())
                return null;
            return GetOrCreateAppContainer(() =>
            {
                //the preview screen will still show but not be created off the end of this method
                var oldAutoCreatePreview = FenbeRo.ModelMakerOptions.AutoCreatePreviewForNewModel;
                FenbeRo.ModelMakerOptions.AutoCreatePreviewForNewModel = false;//we show it as a screen instead
                new MainScreen(excelApp, addTimeNode, defaultUnits, startDate, modelPeriodicity, modelDuration,
                    financialYearEndMonth, templateName,
                    extraComponents, true);
                if (lastActualsDate.HasValue)
                    MainScreen.AddActuals((DateTime) lastActualsDate, true);
                // Restoring the option after the screen is built means later models use the saved
                // setting again.
                FenbeRo.ModelMakerOptions.AutoCreatePreviewForNewModel = oldAutoCreatePreview;

            });
        }

        /// <summary>
        /// Steps finer than monthly keep the exact start date from the form; monthly and coarser
        /// steps use the start month.
        /// </summary>
        private static ITimeNode getPrimaryTimeNode(TimeLineForNewModelForm pForm)
        {
            var newNode = new TimeNode();
            newNode.TimeStep = pForm.DurationChosen;
            newNode.NumberOfPeriods = (int) pForm.NumberOfPeriods;
            if (newNode.IsMoreGranularThanMonthly)
                newNode.StartDate = pForm.StartDate;
            else newNode.StartDate = pForm.StartMonth;
            newNode.Axis = TimeAxis.Primary;
            return newNode;
        }

        /// <summary>
        /// Always monthly and starting at the start month. Its length is the smallest multiple of
        /// 12 greater than the whole construction months. For example, 18 months gives Int(18/12 +
        /// 1) = Int(2.5) = 2, so 24 periods; 24 months gives 3, so 36 periods; 0 months gives 12.
        /// </summary>
        private static ITimeNode getSecondaryTimeNode(TimeLineForNewModelForm pForm)
        {
            var newNode = new TimeNode();
            newNode.NumberOfPeriods = (int)(12 * Microsoft.VisualBasic.Conversion.Int(
                                         Microsoft.VisualBasic.Conversion.Int(pForm.ConstructionMonths) / 12 + 1));
            newNode.StartDate = pForm.StartMonth;
            newNode.Axis = TimeAxis.Secondary;
            newNode.TimeStep = timeStep.Month;
            return newNode;
        }

        /// <summary>
        /// Set by the dialog overload before anything else and read by RunCore when it creates the
        /// main window, so it must be set before the container runs.
        /// </summary>
        public static bool AIReviewEnabled { get; private set; }

        /// <summary>
        /// Returns null when WaitOnClose refuses or the user cancels the dialog. Otherwise it
        /// builds the primary node and dispatches on the chosen template.
        /// </summary>
        public static AppContainer CreateAppContainer(Application excelApp, TimeLineForNewModelForm timeForm, bool AIReviewAllowed)
        {
            AppContainer cont = null;
            AIReviewEnabled = AIReviewAllowed;
            if (!WaitOnClose()) return null;
            if (timeForm.ShowDialog().GetValueOrDefault())
            {
                ITimeNode primaryTimeNode = getPrimaryTimeNode(timeForm);
                var templateModel = timeForm.SelectedTemplate;
                switch (templateModel)
                {
                    case TemplateSelected.ProjectFinance:
                        ITimeNode secondaryTimeNode = null;
                        // A monthly secondary axis is added only when the primary axis does not
                        // step monthly.
                        if (primaryTimeNode.TimeStep != timeStep.Month)
                            secondaryTimeNode = getSecondaryTimeNode(timeForm);
                        cont = AppContainerManager.CreateAppContainer(excelApp, timeForm.StartMonth, timeForm.FinancialCloseDate, timeForm.ConstructionMonths, timeForm.OperationalYears, timeForm.FinancialYearEndMonth,
                            timeForm.DefaultUnits, timeForm.TemplateModel, timeForm.ExtraComponents, primaryTimeNode, secondaryTimeNode, timeForm.LastActualsDate);
                        break;
                    // With no template, an empty template name is passed; the Other case passes
                    // the form's template instead.
                    case TemplateSelected.noTemplate:
                        cont = AppContainerManager.CreateAppContainer(excelApp, true, timeForm.DefaultUnits, primaryTimeNode.StartDate, primaryTimeNode.TimeStep,
                            primaryTimeNode.NumberOfPeriods, timeForm.FinancialYearEndMonth, "", timeForm.ExtraComponents, timeForm.LastActualsDate);
                        break;
                    case TemplateSelected.Other:
                        cont = AppContainerManager.CreateAppContainer(excelApp, true, timeForm.DefaultUnits, primaryTimeNode.StartDate,
                            primaryTimeNode.TimeStep, primaryTimeNode.NumberOfPeriods,
                            timeForm.FinancialYearEndMonth, timeForm.TemplateModel, timeForm.ExtraComponents, timeForm.LastActualsDate);
                        break;
                    default:
                        throw new InvalidOperationException("An unknown template was selected");
                }
            }
            return cont;
        }
       
        /// <summary>
        /// With IsImmortal true, the active container is reused while its thread is alive, and the
        /// startup action is queued on it. A missing or stopped container is replaced by a new one
        /// that is not yet running, which the caller must pass to TryRunAppContainer.
        /// </summary>
        internal static AppContainer GetOrCreateAppContainer(Action startupAction)
        {
            if (AppContainer.IsImmortal)
            {
                AppContainer newApp = AppContainer.ActiveContainer;
                if(newApp == null)
                    newApp = new AppContainer(startupAction);
                else if (!newApp.IsRunning)
                {
                    Telemetry.SubmitIssue("Had to restart a non running container");
                    newApp = new AppContainer(startupAction);
                }
                else
                {
                    newApp.BeginInvoke(startupAction);
                }

                return newApp;
            }
            
            return new AppContainer(startupAction);
            
        }

        /// <summary>
        /// Starts the given container and makes it the active one, returning false only for null.
        /// If the active container is running with a hidden window, that window is shown again and
        /// app is not run. If app is already the active container, nothing more happens.
        /// </summary>
        public static bool TryRunAppContainer(AppContainer app)
        {
            if (app == null) 
                return false;

            if (AppContainer.IsImmortal && (AppContainer.ActiveContainer?.IsRunning??false))
            {
                if (AppContainer.ActiveContainer?.IsMainWindowHidden??false)
                {
                    WaitForm.ShowWaitForm("Starting model creation...", 0, 3, true, false);
                    // Show must run on the UI thread, so from another thread the steps are queued
                    // there, with the wait form updated before and after Show.
                    if (AppContainer.ActiveContainer.InvokeRequired)
                    {
                        WaitForm.SetProgressValueAndMessage(1,"Starting model creation...");
                        Action act = new Action(() =>
                        {
                            WaitForm.SetProgressValueAndMessage(2, "Reviewing the component library for changes since last run...");
                            AppContainer.ActiveContainer.MainWindowServiceProvider.Show();
                            WaitForm.SetProgressValueAndMessage(3, "Creating model...");
                            WaitForm.CloseWaitForm();
                        });
                        AppContainer.ActiveContainer.BeginInvoke(act);
                    }
                    else
                        AppContainer.ActiveContainer.MainWindowServiceProvider.Show();
                    return true;
                }
            }
            if (AppContainer.ActiveContainer == app)
                return true;
            AppContainer.ActiveContainer = app;
            app.Run();
            return true;
        }
        
        /// <summary>
        /// Closes the active container only when forced or when containers are not immortal. With
        /// no active container it does nothing.
        /// </summary>
        public static void TryCloseAppContainer(bool saveChanges, bool forceCloseImmortal)
        {
            if (AppContainer.ActiveContainer == null) 
                return;
    
            if (forceCloseImmortal || !AppContainer.IsImmortal)
                AppContainer.ActiveContainer.Close(saveChanges);
        }
    }
}
