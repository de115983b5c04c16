/*
 * A modal WPF message box that shows a caption, a message, an optional icon and a chosen set of
 * buttons, then returns the user's choice. ShowMessage builds the dialog, calls Initialize to set
 * the owner, the icon, which buttons show and which is the default, then blocks in ShowDialog.
 * Each button handler, and the Escape key, stores a MessageResult and closes the window. OnClosing
 * turns a result still at None into Cancel, and OnDialogLoaded moves focus to the default button.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

internal partial class MessageDialog : Window
{
    /// <summary>
    /// Set by Initialize and focused by OnDialogLoaded, so Initialize has to run before the window
    /// loads.
    /// </summary>
    Button defaultButton;

    public MessageDialog ( )
        {
        InitializeComponent ( );
        }

    internal static MessageResult ShowMessage(object owner, string message, string caption , MessageButtons buttons , MessageIcon icon , MessageDefaultButton defaultChoice )
        {
        var dialog = new MessageDialog ( );
        // Initialize runs before ShowDialog because ShowDialog blocks until the window closes, and
        // the focus handler reads DefaultButton.
        dialog.Initialize(owner , message , caption , buttons , icon , defaultChoice );
        dialog.ShowDialog ( );
        // Read after the window has closed, by which point OnClosing has replaced a None result
        // with Cancel.
        return dialog.Result;
        }

    protected override void OnClosing(System . ComponentModel . CancelEventArgs e )
        {
        base.OnClosing(e );
        // Closing from the title bar runs no button handler, so Result is still None here and is
        // reported as Cancel.
        if (Result == MessageResult .None )
            {
            Result = MessageResult .Cancel;
            }
        }

    protected override void OnKeyDown(KeyEventArgs e )
        {
        base.OnKeyDown(e );
        if (e.Key == Key .Escape )
            {
            Cancel ( );
            // Marking the key handled stops Escape from going on to other handlers.
            e .Handled = true ;
            }
        }

    Button DefaultButton
        {
        get
            {
            return defaultButton;
            }
        set
            {
            defaultButton = value;
            }
        }

    MessageResult Result { get; set; }

    void Initialize(object owner , string message , string caption , MessageButtons buttons , MessageIcon icon , MessageDefaultButton defaultChoice )
        {
        // The owner may be a WPF Window, a native window handle boxed as IntPtr, or something
        // else; "as" yields null for anything but a Window.
        Owner = owner as Window;
        Image image;
        bool showOK = false , showRetry = false , showYes = false , showNo = false , showCancel = false ;
        if (Owner == null )
            {
            // A raw handle cannot go into Owner, so it is attached through WindowInteropHelper to
            // keep the dialog tied to that native window.
            if (owner is IntPtr )
                {
                var handle = (IntPtr )owner;
                var helper = new System . Windows . Interop . WindowInteropHelper(this );
                helper .Owner = handle;
                }
            else
                {
                // With no usable owner, Topmost keeps the dialog from being hidden behind other
                // windows.
                Topmost = true ;
                }
            }
        labelMessage .Text = message;
        Title = caption;
        switch (icon )
            {
            case MessageIcon .Stop :
                image = IconLoader.LoadImage("alertStop_Image.png");
                break;
            case MessageIcon .Warning :
                image = IconLoader.LoadImage("alertWarn_Image.png");
                break;
            case MessageIcon .Information :
                image = IconLoader.LoadImage("alertInfo_Image.png");
                break;
            // Any other MessageIcon leaves image null, so contentAlert shows nothing.
            default :
                image = null;
                break;
            }
        if (image != null )
            {
            image .Width = 32.0;
            image .Height = 32.0;
            }
        contentAlert .Content = image;
        switch (buttons )
            {
            case MessageButtons .OKCancel :
                showOK = showCancel = true ;
                // Button1 picks the first button and every other value picks the second, so
                // OKCancel with Button3 defaults to Cancel.
                DefaultButton = defaultChoice == MessageDefaultButton .Button1 ? buttonOK : buttonCancel;
                break;
            case MessageButtons .RetryCancel :
                showRetry = showCancel = true ;
                DefaultButton = defaultChoice == MessageDefaultButton .Button1 ? buttonRetry : buttonCancel;
                break;
            case MessageButtons .YesNo :
                showYes = showNo = true ;
                DefaultButton = defaultChoice == MessageDefaultButton .Button1 ? buttonYes : buttonNo;
                break;
            case MessageButtons .YesNoCancel :
                showYes = showNo = showCancel = true ;
                // Button2 maps to No, Button3 to Cancel, and Button1 or any other value to Yes.
                switch (defaultChoice )
                    {
                    case MessageDefaultButton .Button2 :
                        DefaultButton = buttonNo;
                        break;
                    case MessageDefaultButton .Button3 :
                        DefaultButton = buttonCancel;
                        break;
                    default :
                        DefaultButton = buttonYes;
                        break;
                    }
                break;
            default :
                // Any MessageButtons value not matched above shows OK alone.
                showOK = true ;
                DefaultButton = buttonOK;
                break;
            }
        // All five buttons are set explicitly, so only the chosen set is visible whatever the XAML
        // defaults are.
        ControlHelper.SetVisible(buttonOK , showOK );
        ControlHelper.SetVisible(buttonRetry , showRetry );
        ControlHelper.SetVisible(buttonYes , showYes );
        ControlHelper.SetVisible(buttonNo , showNo );
        ControlHelper.SetVisible(buttonCancel , showCancel );
        }

    void OnDialogLoaded(object sender , RoutedEventArgs e )
        {
        DefaultButton .Focus ( );
        }

    void OnOKClick(object sender , RoutedEventArgs e )
        {
        AcceptOK ( );
        }

    void OnRetryClick(object sender , RoutedEventArgs e )
        {
        Retry ( );
        }

    void OnYesClick(object sender , RoutedEventArgs e )
        {
        AnswerYes ( );
        }

    void OnNoClick(object sender , RoutedEventArgs e )
        {
        AnswerNo ( );
        }

    void OnCancelClick(object sender , RoutedEventArgs e )
        {
        Cancel ( );
        }

    /// <summary>
    /// Each answer stores Result before Close, so OnClosing sees a value other than None and keeps
    /// it.
    /// </summary>
    void AcceptOK ( )
        {
        Result = MessageResult .OK;
        Close ( );
        }

    void Retry ( )
        {
        Result = MessageResult .Retry;
        Close ( );
        }

    void AnswerYes ( )
        {
        Result = MessageResult .Yes;
        Close ( );
        }

    void AnswerNo ( )
        {
        Result = MessageResult .No;
        Close ( );
        }

    void Cancel ( )
        {
        Result = MessageResult .Cancel;
        Close ( );
        }
}
