/*
 * Hosts the ribbon shell of the application and exposes it through service interfaces that forward
 * to the base Window members. Closing is intercepted: OnClosing first asks the main screen proxy
 * to close its content. Unless ForceClose set physicallyClose beforehand, the window is then only
 * hidden and reset, so the same instance can be shown again. Show and Hide track IsHidden. The
 * attached RefreshCommand lets content controls have a command run when a ribbon drop-down opens.
 */
using ModelMaker.ViewServiceProvider;
using ModelMaker;
using FenbeRo;
using Syncfusion.Windows.Tools.Controls;
using System;
using System.Diagnostics;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using UINext.Compatibility;
using UINext.Services.VmServiceProvider;

namespace UINext.Views
{
    public partial class MainWindow : RibbonWindow, IMainWindowServiceProvider, IWindow, IView
    {
        #region Public Events
        #endregion

        #region Public Properties
        #endregion

        #region Internal Properties
        #endregion

        #region Constructors
        #endregion
        void IMainWindowServiceProvider.Activate()
        {
            base.Activate();
        }

        /// <summary>
        /// Closing through this interface still runs the OnClosing override below, so the window is
        /// only hidden unless ForceClose was used.
        /// </summary>
        void IMainWindowServiceProvider.Close()
        {
            base.Close();
        }

        void IMainWindowServiceProvider.Show()
        {
            ShowWindow();
        }
        /// <summary>
        /// Setting physicallyClose before Close makes OnClosing let the close go ahead instead of
        /// cancelling it and hiding the window.
        /// </summary>
        public void ForceClose()
        {
            physicallyClose = true;
            base.Close();
        }

        object IMainWindowServiceProvider.DataContext
        {
            get => base.DataContext;
            set => base.DataContext = value;
        }

        public IMainWindowControlServiceProvider MainWindowControlServiceProvider
        {
            get
            {
                return MainWindowControl;
            }
        }
        public Window GetWindow()
        {
            return this;
        }

        public Ribbon GetMainRibbon()
        {
            return MainRibbon;
        }

        /// <summary>
        /// True when keyboard focus is anywhere inside the reports tab control of the hosted
        /// content.
        /// </summary>
        public bool FocusOnReportView => this.MainWindowControl.ReportsTabControl.IsKeyboardFocusWithin;

        public MainWindowControl MainWindowControl => this.ChildContentControl;

        public ReportsTabControl MainReportsTabControl => this.ChildContentControl.MainReportsTabControl;

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            // Changes to ShowKeyboardCues are dropped before they reach the base class; every
            // other property change passes through.
            if (e.Property?.Name == "ShowKeyboardCues")
            {
                return;
            }

            base.OnPropertyChanged(e);
        }

        public bool IsClosed { get; private set; }
        public bool IsHidden { get; private set; }

        private bool physicallyClose = false;

        /// <summary>
        /// Captured from this window in the constructor, so it is the dispatcher of the thread that
        /// created the window.
        /// </summary>
        public System.Windows.Threading.Dispatcher UIDispatcher { get; }

        /// <summary>
        /// Attached to content controls; DropDownOpening reads it and executes it with a null
        /// parameter.
        /// </summary>
        public static readonly DependencyProperty RefreshCommandProperty =
            DependencyProperty.RegisterAttached("RefreshCommand", typeof(ICommand),
                typeof(MainWindow),
                new PropertyMetadata(default(ICommand)));

        #region Constructor

        static MainWindow()
        {
            // A static constructor runs once, before the first MainWindow is created.
            SyncFusionLicenceChecker.CheckSyncfusionLicence();
        }

        public MainWindow(bool allowAIReview)
        {
            Trace.WriteLine("in the main window constructor");
            // Set only when none is assigned, so an existing resource assembly is kept.
            if (Application.ResourceAssembly == null)
                Application.ResourceAssembly = typeof(MainWindow).Assembly;

            Exceptionless.ExceptionlessClientExtensions.SubmitSessionStart(Exceptionless.ExceptionlessClient.Default);
            Trace.WriteLine("did the assembly thing");
            InitializeComponent();
            Trace.WriteLine("main window initialized");
            // Ribbon state is loaded after InitializeComponent, because the MainRibbon field is
            // only assigned once the XAML is loaded.
            MainRibbon.LoadRibbonState();
            UIDispatcher = this.Dispatcher;

        }

        #endregion

        #region Overridden Methods

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            //this code first sees if the application wants to close (asks the user for save input), then sees if the place is already destroyed
            //and if its destroyed, it allows the close
            try
            {
                // An UnauthorizedAccessException from the base closing chain is ignored, so the
                // main screen proxy below still gets to close.
                base.OnClosing(e);
            }
            catch (UnauthorizedAccessException)
            {
                //ignore, part of cruddiness in the chain of external events
            }
            var mainScreenProxy = (UINext.Compatibility.IMainScreenProxy)ModelMaker.ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().MainScreenInstance;
            bool clean = mainScreenProxy.CloseCore(ForceClose: true, CreateRecoveryFileOnQuit: false);
            // A false result from the proxy cancels the window close and leaves everything else as
            // it was.
            if (clean == false)
            {
                e.Cancel = true;
                return;
            }

            var vm = DataContext as IMainWindowVmServiceProvider;
            // Only after ForceClose does the window really close; the project is marked clean and
            // the Exceptionless session is ended first.
            if (physicallyClose)
            {
                vm?.MakeProjectClean();
                Exceptionless.ExceptionlessClientExtensions.SubmitSessionEnd(Exceptionless.ExceptionlessClient.Default);
            }
            else
            {
                // A normal close is cancelled here. The window is hidden, recovery backup is
                // turned off and the main screen is reset, leaving this instance for Show to
                // display again.
                e.Cancel = true;
                if (clean)
                {
                    vm?.MakeProjectClean();
                    Exceptionless.ExceptionlessClientExtensions.SubmitSessionEnd(Exceptionless.ExceptionlessClient.Default);
                    Hide();
                    vm?.TurnOffRecoveryBackup();
                    mainScreenProxy.Reset();
                }
            }
            // Set on both paths that get this far, including the one where the close was cancelled
            // and the window only hidden.
            IsClosed = true;
        }

        /// <summary>
        /// Hides Window.Hide with new, so calls through a MainWindow reference also set IsHidden
        /// and close the backstage, while calls through a Window reference skip both.
        /// </summary>
        public new void Hide()
        {
            base.Hide();
            IsHidden = true;

            try // required as we could be outside of the context of a task (if a task is using this code from an async method) 
            { //and that caused an exception
                MainRibbon.HideBackStage();
            }
            catch (NullReferenceException)
            {
                // swallow and continue.
            }
        }

        public new void Show()
        {
            ShowWindow();
        }

        /// <summary>
        /// Used by both Show and the service Show: it shows the window, clears IsHidden and brings
        /// the window forward with Activate.
        /// </summary>
        private void ShowWindow()
        {
            base.Show();
            IsHidden = false;
            Activate();
        }

        #endregion

        #region Public Methods

        #endregion

        #region Private Methods
        public static ICommand GetRefreshCommand(ContentControl contentControl)
        {
            return (ICommand)contentControl.GetValue(RefreshCommandProperty);
        }

        public static void SetRefreshCommand(ContentControl contentControl, ICommand value)
        {
            contentControl.SetValue(RefreshCommandProperty, value);
        }

        #endregion

        #region Event Handlers

        private void DropDownOpening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (sender is ContentControl cc)
            {
                // Only content controls can carry the RefreshCommand, and a control without one is
                // skipped by the null check.
                GetRefreshCommand(cc)?.Execute(null);
            }
        }


        /// <summary>
        /// Auto units take the model's time unit, which MainScreen reads when clicked.
        /// </summary>
        private void AutoUnits_Click(object sender, RoutedEventArgs e)
        {
            MainScreen.Instance?.cmdAutoUnits();
        }

        private void MainBackstage_OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (sender is not UIElement ue)
            {
                return;
            }
            bool newIsVisible;
            // A change whose new value is not a bool is ignored.
            if (e.NewValue is bool v)
            {
                newIsVisible = v;
            }
            else
            {
                return;
            }

            // Focus follows the backstage: it moves into the backstage when it appears and back to
            // the main content when it closes.
            if (newIsVisible)
            {
                ue.Focus();
            }
            else
            {
                this.ChildContentControl.Focus();
            }
        }

        private void MainBackstage_OnLostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Keeps focus inside the backstage while it is visible by taking focus back whenever
            // it is lost.
            if (sender is UIElement ue && ue.IsVisible)
            {
                ue.Focus();
            }
        }

        #endregion

        void IWindow.Close()
        {
            Close();
        }

        object IView.DataContext
        {
            get => base.DataContext;
            set => base.DataContext = value;
        }
    }
}
