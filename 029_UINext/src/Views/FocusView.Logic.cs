/*
 * Keeps the focus view able to take keyboard focus and links it to a data context that signals
 * context switches. Whenever the data context implements IFocusVmServiceProvider,
 * Context_SwitchedTo is subscribed through the provider. It is unsubscribed on data context
 * change, unload and finalization. When a switch is signalled, the view enables itself and takes
 * focus. Each arrange pass and each grid size change hands the view to the provider's Arrange.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using UINext.Services.VmServiceProvider;
using UINext.ViewModels;

namespace UINext.Views
{
    public partial class FocusView
    {
        /// <summary>
        /// Provider the handler is subscribed to; it is replaced on every DataContext change and is
        /// null when the data context does not implement the interface.
        /// </summary>
        private IFocusVmServiceProvider _serviceProvider;

        public FocusView()
        {
            InitializeComponent();

            Loaded += FocusView_Loaded;
            Unloaded += FocusView_Unloaded;

            // Register Context_SwitchedTo event if possible
            _serviceProvider = DataContext as FocusViewViewModel;
            if (_serviceProvider != null)
                RegisterServiceTo_Context_SwitchedTo(EventAction.Subscribe);
        }

        private void FocusView_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // NewFocus is null when focus leaves to no element; taking it back keeps keyboard
            // input routed to this view.
            if (e.NewFocus == null)
            {
                Keyboard.Focus(this);
            }
        }

        private void FocusView_IsVisibileChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                // Keyboard.Focus cannot land on a non-focusable element, so Focusable is set
                // first.
                Focusable = true;
                Keyboard.Focus(this);
            }
        }

        private void FocusView_IsKeyboardFocusedChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var haveKeyboardFocus = IsKeyboardFocused;
        }

        private void FocusView_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Unregister from the previous provider first
            if (_serviceProvider != null)
                RegisterServiceTo_Context_SwitchedTo(EventAction.Unsubscribe);

            // Register Context_SwitchedTo event if possible
            _serviceProvider = DataContext as IFocusVmServiceProvider;
            if (_serviceProvider != null)
                RegisterServiceTo_Context_SwitchedTo(EventAction.Subscribe);
        }

        ~FocusView()
        {
            // Unregister Context_SwitchedTo event if possible
            if (_serviceProvider != null)
                RegisterServiceTo_Context_SwitchedTo(EventAction.Unsubscribe);
        }

        private void FocusView_Loaded(object sender, RoutedEventArgs e)
        {
            if (_serviceProvider == null)
                return;
            // Unsubscribing first means a Loaded that follows a subscription made in the
            // constructor or on a DataContext change does not attach the handler twice.
            RegisterServiceTo_Context_SwitchedTo(EventAction.Unsubscribe);
            RegisterServiceTo_Context_SwitchedTo(EventAction.Subscribe);
        }

        private void FocusView_Unloaded(object sender, RoutedEventArgs e)
        {
            if (_serviceProvider != null)
                RegisterServiceTo_Context_SwitchedTo(EventAction.Unsubscribe);
        }

        private void RegisterServiceTo_Context_SwitchedTo(EventAction action)
        {
            _serviceProvider?.Context_SwitchedTo(Context_SwitchedTo, action);
        }

        private void Context_SwitchedTo(object sender, System.EventArgs e)
        {
            Focusable = true;
            IsEnabled = true;
            Focus();
            var b = IsKeyboardFocusWithin;
        }

        /// <summary>
        /// The provider arranges after the base pass so it sees the finished layout; the base
        /// result is returned unchanged.
        /// </summary>
        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            var value = base.ArrangeOverride(arrangeBounds);

            (DataContext as IFocusVmServiceProvider)?.Arrange(this);

            return value;
        }

        private void MainGrid_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            (DataContext as IFocusVmServiceProvider)?.Arrange(this);
        }
        private void UIElement_OnLostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // A node control whose DataContext is the disconnected sentinel has been detached from
            // its item, so the focus it held is moved back onto the view.
            if (sender is EquationNodeControl equationNodeControl
                && equationNodeControl.DataContext == BindingOperations.DisconnectedSource)
            {
                Keyboard.Focus(this);
            }
        }
    }
}
