/*
 * Runs the model-building window on its own single-threaded UI thread with its own WPF dispatcher,
 * and lets other threads reach it. Run starts RunCore on a new thread. RunCore sets up services,
 * creates the main window, runs the startup action that opens the project, shows the window, and
 * then stays in the dispatcher loop until shutdown. Callers on other threads use Invoke and
 * BeginInvoke, which wait on an initialization handle that RunCore sets once the window is shown
 * or start-up fails. Close and CloseCore reset and then set the static CloseWaitHandle, so others
 * can wait for a close to finish.
 */
using NetOffice.ExcelApi;
using NetOffice.OfficeApi.Enums;
using System;
using System.Threading;
using System.Windows;
using System.Windows.Threading;
using FenbeRo;
using ModelMaker.ViewServiceProvider;
using ModelMaker.Platform.WPF;
using UINext;
using UINext.Compatibility;
using Application = NetOffice.ExcelApi.Application;

namespace ModelMaker
{
    /// <summary>
    /// Each instance owns one UI thread. The thread is created in Run, not in the constructor, and
    /// each container can be run only once.
    /// </summary>
    public class AppContainer
    {
        /// <summary>
        /// Set by Run. Until then it is null, which makes IsRunning false and InvokeRequired true
        /// for every caller.
        /// </summary>
        private Thread _thread;
        /// <summary>
        /// Manual-reset handle that starts unset. Invoke and BeginInvoke block on it until RunCore
        /// sets it, either after showing the window or after an out-of-memory failure.
        /// </summary>
        private EventWaitHandle _initializationWaitHandle;
        private bool _hasRun;
        /// <summary>
        /// Created in RunCore on the UI thread. BeginInvoke hands its calls to this object rather
        /// than to the dispatcher directly.
        /// </summary>
        private DispatcherThrottle dispatcherThrottle;
        
        
        
        /// <summary>
        /// Holds one value per thread. RunCore assigns it on the container's thread and clears it
        /// when the dispatcher loop ends, so reads from any other thread see that thread's own
        /// value.
        /// </summary>
        [ThreadStatic] private static AppContainer _instance;
        public Dispatcher UIDispatcher { get; private set; }
        
        public static bool ViewerMode { get; set; }

        /// <summary>
        /// Set by AppContainerManager.TryRunAppContainer. Unlike Instance, it is shared across all
        /// threads.
        /// </summary>
        public static AppContainer ActiveContainer { get; set; }

        
        public static MsoLanguageID LanguageSetting { get; private set; }
        public static AppContainer Instance {
            get => _instance;
            private set => _instance = value;
        }
        public int Id { get; private set; }
        /// <summary>
        /// False before Run and again after RunCore returns, because the thread is then no longer
        /// alive.
        /// </summary>
        public bool IsRunning => _thread?.IsAlive ?? false;
        
        public AppContainerState State { get; set; }
        public bool InvokeRequired => Thread.CurrentThread != _thread;
       
        /// <summary>
        /// Setting it also reads the Excel UI language and caches it in LanguageSetting, so the
        /// assigned value must be a live application object.
        /// </summary>
        public static Application ExcelApplication
        { 
            get => _excelApplication;
            set
            {
                _excelApplication = value;
                LanguageSetting =
                    (MsoLanguageID)_excelApplication.LanguageSettings.LanguageID(MsoAppLanguageID
                        .msoLanguageIDUI);
            } 
        }
        /// <summary>
        /// Looked up from the thread on each read, so it is null while no dispatcher exists for
        /// that thread.
        /// </summary>
        public Dispatcher Dispatcher => Dispatcher.FromThread(_thread);
       
        public IMainWindowServiceProvider MainWindowServiceProvider => _mainWindowServiceProvider;


        /// <summary>
        /// Off the UI thread, the getter calls itself again through Invoke; that second evaluation
        /// runs on the UI thread and returns MainScreen.Instance from there. A null result from
        /// Invoke passes through the as cast.
        /// </summary>
        public MainScreen MainScreen => InvokeRequired ? Invoke(new Func<MainScreen>(() => MainScreen))as MainScreen : ModelMaker.MainScreen.Instance;

        /// <summary>
        /// Both this and IsMainWindowHidden report true before RunCore has created the window,
        /// while the provider is still null.
        /// </summary>
        public bool IsMainWindowClosed => _mainWindowServiceProvider == null || _mainWindowServiceProvider.IsClosed;

        public bool IsMainWindowHidden => _mainWindowServiceProvider == null || _mainWindowServiceProvider.IsHidden;

        public static bool IsImmortal => true;

        /// <summary>
        /// Only stores the action and prepares the wait handle; no thread or window exists until
        /// Run. The Id is taken before the null check, so a rejected call still uses up a number.
        /// </summary>
        public AppContainer(Action startupAction)
        {
            Id = GetId();

            if (startupAction == null)
                throw new ArgumentNullException(nameof(startupAction));

            _startupAction = startupAction;

            _initializationWaitHandle = new EventWaitHandle(
                initialState: false,
                mode: EventResetMode.ManualReset);
        }

        private static int nextId = 1;
        private static Application _excelApplication;
        /// <summary>
        /// Hands out ids in order for the life of the process: the first container gets 1, the
        /// second gets 2. ToString and the thread name use the id, giving "AppContainer #1".
        /// </summary>
        private static int GetId()
        {
            int val = nextId;
            nextId++;
            return val;
        }

        public override string ToString() => $"{nameof(AppContainer)} #{Id}";

        /// <summary>
        /// Throws on a second call. Note that _hasRun is set only after the thread has started.
        /// </summary>
        public void Run()
        {
            if (_hasRun)
                throw new InvalidOperationException($"{nameof(AppContainer)} has already called {nameof(Run)}()");

            // Resetting the handle makes Invoke and BeginInvoke callers wait for this run's
            // initialization.
            _initializationWaitHandle.Reset();

            _thread = new Thread(RunCore);
            _thread.Name = $"{nameof(AppContainer)} #{Id}";
            // WPF windows need a thread in a single-threaded apartment.
            _thread.SetApartmentState(ApartmentState.STA);
            _thread.Start();

            _hasRun = true;
        }

        /// <summary>
        /// Installs a new WPF service provider as the global one and registers the bridge and
        /// project services on it. When replaceExisting is false and a provider already exists,
        /// nothing is created or registered.
        /// </summary>
        public static void InitApplicationServiceProvider(bool replaceExisting = true)
        {
            // Don't overwrite an already existing provider unless asked to.
            if (ApplicationServiceProvider.Instance != null && !replaceExisting)
                return;
            var wpfServiceProvider = new WPFServiceProvider();

            ApplicationServiceProvider.Instance = wpfServiceProvider;
            
            // Register any necessary services and providers here.
            wpfServiceProvider.Services[typeof(IModelMakerBridgeService)] = new ModelMakerBridgeService();
            wpfServiceProvider.Services[typeof(IProjectService)] = new ProjectService();
        }

        private IMainWindowServiceProvider _mainWindowServiceProvider; // See RunCore() for initialization.
        private Action _startupAction;

        /// <summary>
        /// Body of the UI thread, and the order of its steps matters. The dispatcher, Instance and
        /// services must exist before the main window is created, and the window and services must
        /// exist before the startup action builds the project. The wait handle is set only after
        /// the window is shown, and the method then stays in Dispatcher.Run until the dispatcher is
        /// shut down.
        /// </summary>
        private void RunCore()
        {
            WaitForm.ShowWaitForm("Starting model creation...", 0, 3, false, false);
            
            // CurrentDispatcher creates the dispatcher for this new thread, so every object
            // created afterwards on this thread is bound to it.
            var disp = Dispatcher.CurrentDispatcher;
            disp.UnhandledException += Dispatcher_UnhandledException;

            dispatcherThrottle = new DispatcherThrottle(disp);
            
            Instance = this;

            InitApplicationServiceProvider(true);
            
            WaitForm.SetProgressValueAndMessage(1,"Starting model creation...");
            // WPF-specific start-up code.
            var mainWindowServiceProvider = (IMainWindowServiceProvider)ApplicationServiceProvider.Instance.GetService<IWindowService>()
                .CreateWindow(WindowKinds.MainWindow,AppContainerManager.AIReviewEnabled);
            _mainWindowServiceProvider = mainWindowServiceProvider;

            // The dispatcher is set up here, before the main screen is created.
            UIDispatcher = _mainWindowServiceProvider.UIDispatcher;
            
            WaitForm.SetProgressValueAndMessage(2, "Reviewing the component library for changes since last run...");
            try
            {
                // The index behind the component suggestions and the new-model window's component list.
                ComponentMenuHandler.CreateComponentIndex(new System.IO.DirectoryInfo(ModelMakerOptions.LibraryLocation));
            }
            catch (ArgumentException)
            {
                // No library folder: the program starts without component suggestions.
            }
            // WinForms-specific initialization code
            _startupAction(); // This creates or opens the project (active model); all necessary services must be set up before this.
            // Hands the MainScreen created by the startup action the window it should use.
            ModelMaker.MainScreen.Instance.WpfWindow = mainWindowServiceProvider;
            
            WaitForm.SetProgressValueAndMessage(3, "Creating model...");
            System.Windows.Window window = (System.Windows.Window)mainWindowServiceProvider;
            // Closing the window shuts down the dispatcher, which ends Dispatcher.Run below;
            // hiding the window triggers WpfWindowOnIsVisibleChanged.
            window.Closed += MainWindowClosed;
            window.IsVisibleChanged += WpfWindowOnIsVisibleChanged;
            
            // An InvalidOperationException while showing is only reported. Start-up continues, and
            // the handle is still set below.
            try
            {
                window.WindowState = WindowState.Maximized;
                window.Show();
            }
            catch (System.InvalidOperationException e)//Syncfusion - can't find bug but it happens sometimes
            {
                Telemetry.SubmitIssue("Could not show the wpf window because of the Syncfusion issue");
            }
            catch (OutOfMemoryException e)
            {
                Telemetry.ReportException(e, null);
                try
                {
                    WaitForm.CloseWaitForm();
                    Messaging.ShowAlert(
                        "Sorry Openbox cannot start because of a lack of system resources. We recommend you save your work, then close and restart Excel to resolve this problem.",
                        Microsoft.VisualBasic.MsgBoxStyle.Critical);
                }
                catch (Exception ex)
                {
                    //just eat the exception-we don't want this message creating more errors
                }
                // The dispatcher is shut down and the wait handle set before returning, so callers
                // waiting in Invoke or BeginInvoke are released rather than blocked.
                disp.InvokeShutdown();
                _initializationWaitHandle.Set();
                return;
            }


            // This and the out-of-memory branch are the only places the handle is released, so
            // Invoke callers never run against a window that has not yet been shown.
            _initializationWaitHandle.Set();
            WaitForm.CloseWaitForm();
            // bratelix's live session (open_in_openbox) reaches the open model over a named pipe while the window runs.
            var liveSession = ModelMakerOptions.EnableMCPServer ? new LiveSessionPipeServer(new LiveSessionTarget(this)) : null;
            liveSession?.Start();
            try
            {
                // Runs this thread's message loop until InvokeShutdown or BeginInvokeShutdown is
                // called. Exceptions that escape it are reported, and the cleanup below still
                // runs.
                Dispatcher.Run();//Syncfusion RibonWindow throws a TargetParameterCountException after loading sometimes
            }
            catch (System.Reflection.TargetParameterCountException tEx)
            {
                Telemetry.ReportException(tEx, null);
                Messaging.ShowAlert("There was a problem starting Openbox. This may be a known issue with 32-bit Excel. It has been reported.");
            }
            catch (Exception ex)
            {
                Telemetry.SubmitIssue("Syncfusion issue");
                Telemetry.ReportException(ex, null);
            }

            
            // Cleanup after the loop ends: Instance is cleared for this thread, the pipe server is
            // disposed, and CloseWaitHandle is set so that anyone waiting on it is released.
            Instance = null;
            liveSession?.Dispose();
            CloseWaitHandle.Set();
            if (disp != null)
                disp.UnhandledException -= Dispatcher_UnhandledException;
        }

        /// <summary>
        /// Sorts dispatcher exceptions by type and message text into telemetry reports. Only the
        /// quota case shows the user a message, and any failure while reporting is swallowed.
        /// </summary>
        private void Dispatcher_UnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            // Every exception is marked as handled so the dispatcher keeps running.
            try
            {
                if (e.Exception is System.InvalidOperationException)
                    Telemetry.SubmitIssue("An unhandled exception from the runcore dispatcher: "+e.Exception.Message);
                else if (e.Exception is ArgumentException && e.Exception.Message.Contains("MinWidth"))
                    Telemetry.SubmitIssue("Seems to be SpreadsheetGear MinWidth issue again.Ignoring");
                else if (e.Exception is System.ComponentModel.Win32Exception &&
                         e.Exception.Message.Contains("Not enough quota"))
                {
                    Telemetry.SubmitIssue("Quota issue - reported to user");
                    Messaging.ShowAlert(UserMessageType.InsufficientMemory, "");
                }
                else if ((e.Exception is System.IO.IOException || e.Exception is UnauthorizedAccessException) &&
                         e.Exception.Message.Contains("RibbonState.dat"))
                {
                    //we tried to save the ribbon state again
                    Telemetry.SubmitIssue("Syncfusion couldn't save the ribbon state. ignoring");
                }
                else
                {
                    Telemetry.SubmitIssue("An unhandled exception from the runcore dispatcher");
                    Telemetry.ReportException(e.Exception, null);
                }
            }
            catch (Exception ex)
            {
                // don't let reporting create more errors
            }
            finally
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Acts only when the window becomes hidden, not when it is shown; the new value is checked
        /// to be a bool before it is unboxed.
        /// </summary>
        private void WpfWindowOnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue is bool && !(bool)e.NewValue)
            {
                //this is a better way to handle a double-click on thumbnail
                //but not a complete answer
                GetProcessBusinessLogic().StartProcess();
            }
                
        }

        private static ProcessBusinessLogic _processBusinessLogic;
        /// <summary>
        /// Creates the shared instance on the first call and returns that same instance on every
        /// later call.
        /// </summary>
        public static ProcessBusinessLogic GetProcessBusinessLogic()
        {
            ProcessBusinessLogic tLogic = _processBusinessLogic ?? new ProcessBusinessLogic();
            _processBusinessLogic = tLogic;
            return tLogic;
        }
        
        private void MainWindowClosed(object sender, EventArgs args)
        {
            Dispatcher.InvokeShutdown();
        }

        /// <summary>
        /// Runs the delegate synchronously on the UI thread and returns its result. It throws if
        /// the thread is not alive and blocks until initialization is complete. It returns null
        /// when the call fails with a parameter-count mismatch, so callers cannot tell that failure
        /// from a genuine null result.
        /// </summary>
        public object Invoke(Delegate method, params object[] args)
        {
            object returnVal = null;
            if (!IsRunning)
                throw new Exception("AppContainer is not running.");

            if (_initializationWaitHandle.WaitOne())
            {
                try
                {
                    returnVal = Dispatcher.Invoke(method, args);
                }
                catch (System.Reflection.TargetParameterCountException tEx)
                {
                    Telemetry.SubmitIssue("Invoke failed on " + method.Method.Name);
                    Telemetry.ReportException(tEx, null);
                }
            }
            return returnVal;
        }

        /// <summary>
        /// Queues the delegate through the throttle and returns without waiting for it to run, but
        /// still blocks until initialization is complete.
        /// </summary>
        public void BeginInvoke(Delegate method, params object[] args)
        {
            if (!IsRunning)
                throw new Exception("AppContainer is not running.");
            
            if (_initializationWaitHandle.WaitOne())
                dispatcherThrottle.BeginInvoke(method,args);
        }

        /// <summary>
        /// Queues the shutdown at Normal priority, so work already queued at a higher priority runs
        /// first.
        /// </summary>
        public void BeginInvokeShutdown()
        {
            Dispatcher.BeginInvokeShutdown(DispatcherPriority.Normal);
        }

        /// <summary>
        /// Resets CloseWaitHandle before closing, so waiters block until CloseCore sets it again.
        /// When called off the UI thread, the close is queued and this method returns before it
        /// happens.
        /// </summary>
        public void Close(bool saveChanges = false)
        {
            if (!IsRunning)
                throw new Exception("AppContainer is not running.");

            CloseWaitHandle.Reset();

            if (InvokeRequired)
                BeginInvoke(new Action(() => CloseCore(saveChanges, true)));
            else CloseCore(saveChanges, true);
        }

        /// <summary>
        /// Activates the window, then force-closes it when appClosing is true and closes it
        /// normally otherwise. The finally block sets CloseWaitHandle on every path, including the
        /// early return when the window's dispatcher is already gone.
        /// </summary>
        private void CloseCore(bool saveChanges, bool appClosing = false)
        {
            try
            {
                MainWindowServiceProvider.Activate();
            
                if (appClosing)
                    MainWindowServiceProvider.ForceClose(); // WPF Close()
                else 
                    MainWindowServiceProvider.Close(); // WPF Close()
            }
            catch (System.InvalidOperationException)
            {
                //Dispatcher is gone - form probably already closed.
                return;
            }
            finally
            {
                CloseWaitHandle.Set();
            }
           
        }

        /// <summary>
        /// Uses the calling thread's Instance, and does nothing when that is null or its thread has
        /// stopped.
        /// </summary>
        public static void TryBringToFront()
        {
            if (Instance == null || !Instance.IsRunning)
                return;

            Instance.MainWindowServiceProvider.Activate();
        }

        /// <summary>
        /// Static and shared by all containers. It starts in the set state, so waiting while no
        /// close is in progress returns at once.
        /// </summary>
        public static EventWaitHandle CloseWaitHandle { get; private set; } =
            new EventWaitHandle(initialState: true, mode: EventResetMode.ManualReset);

        
    }
}
