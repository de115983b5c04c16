using ModelMaker.ViewServiceProvider;
using FenbeRo;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using UINext;
using UINext.Compatibility;
using WpfWindows = System.Windows;
using Microsoft.VisualBasic;
using SpreadsheetGear;
using UINext.Views;

namespace ModelMaker
{
    /// <summary>
    /// Handles visible messages for the application UI
    /// </summary>
    public sealed class Messaging
   {
      /// <summary>
      /// Just an FYI message - not a warning or an error. Return ok.
      /// </summary>
      public static MsgBoxResult ShowInfo(string message)
      {
         return ShowAlert(message, MsgBoxStyle.Information);
      }

      /// <summary>
      /// Display a message, with the title Calmeto
      /// <param name="message">The message to display</param>
      /// </summary>
      public static MsgBoxResult ShowAlert(string message)
      {
         return ShowAlert(message, MsgBoxStyle.Exclamation);
      }

      /// <summary>
      /// Show a given user alert from the list in UserMessageType. Including FYI messages, warnings and instructions.
      /// <param name="msg">The message - e.g. UserMessageType.TransactionsTooLarge</param>
      /// <param name="fillInText">Filler text for userAlert.[FillIn] (if required by the message). Don't include plurals, etc.</param>
      /// <param name="showThisText">Text to show after an alert, if the user has said they always want to see that kind of alert.</param>
      /// </summary>
      public static MsgBoxResult ShowAlert(UserMessageType msg, string fillIn)
      {
         // Goes through the string overload, so it plays no help link and is suppressed in tests,
         // unlike the array overload, which always opens a UserMessage dialog.
         return ShowAlert(UserChoices.UserText(msg, new string[] { fillIn }));
      }

      public static MsgBoxResult ShowAlert(UserMessageType msg, params string[] fillIn)
      {
         // Does not check SuppressAlerts, so this dialog appears even when other alerts are
         // silenced.
         UserMessage userAlert = new UINext.UserMessage(UserChoices.UserText(msg, fillIn), false, UserChoices.HelpURL(msg));
         userAlert.ShowDialog();
         return MsgBoxResult.Ok;
      }

      public static MsgBoxResult ShowAlertWithButton(string message, MsgBoxStyle buttons)
      {
         return ShowAlert(message, buttons);
      }

      /// <summary>
      /// Display a message, with title Calmeto and buttons taken as Mic crosoft.VisualBasic.MsgBoxStyle
      /// <param name="message">The message to display</param>
      /// <param name="buttons">MsgBox style - can be used to change the buttons shown</param>
      /// </summary>
      public static MsgBoxResult ShowAlert(string message, MsgBoxStyle buttons)
      {
         // Usually don't show alerts when running unit tests
         if (UIGlobals.SuppressAlerts)
         {
            // When suppressed, the caller gets a fixed answer: Ok, Yes or Ignore, or Cancel for
            // RetryCancel.
            return defaultButton(buttons);
         }
         try
         {
            Telemetry.SubmitLog("Alert: " + message);
            return Interaction.MsgBox(message, buttons, "Calmeto");
         }
         catch (SEHException)
         {
            // An SEHException from the native message box is reported as Cancel, so callers take
            // the cautious path.
            return MsgBoxResult.Cancel;
         }
      }

      private static MsgBoxResult defaultButton(MsgBoxStyle buttons)
      {
         // Matches only the button part of the style value, so icon and other flags combined
         // with it, such as YesNo with Question, are ignored.
         switch (buttons & (MsgBoxStyle)0x7)
         {
            case MsgBoxStyle.OkOnly:
               return MsgBoxResult.Ok;

            case MsgBoxStyle.OkCancel:
               return MsgBoxResult.Ok;

            case MsgBoxStyle.AbortRetryIgnore:
               return MsgBoxResult.Ignore;

            case MsgBoxStyle.YesNoCancel:
               return MsgBoxResult.Yes;

            case MsgBoxStyle.YesNo:
               return MsgBoxResult.Yes;

            case MsgBoxStyle.RetryCancel:
               return MsgBoxResult.Cancel;

            case MsgBoxStyle.Critical:
            case MsgBoxStyle.Question:
            case MsgBoxStyle.Exclamation:
            case MsgBoxStyle.Information:
               return MsgBoxResult.Ok;

            default:
               throw new ArgumentOutOfRangeException(nameof(buttons), buttons, "Unhandled MsgBoxStyle value.");
         }
      }

      /// <summary>
      /// Alert the user, but don't make a noise and give them option of always hiding this type of alert
      /// <param name="message">The message to display if the user hasn't said they don't want to see this message</param>
      /// <param name="msg">The message type. E.g. UserAlert.TransactionsTooLarge</param>
      /// </summary>
      public static MsgBoxResult ShowAlertAllowHideAlways(UserMessageType msg, IProject proj)
      {
         return ShowAlertAllowHideAlways(msg, new string[] { }, proj);
      }

      public static MsgBoxResult ShowAlertAllowHideAlways(UserMessageType msg, string fillIn, IProject proj)
      {
         return ShowAlertAllowHideAlways(msg, new string[] { fillIn }, proj);

      }

      public static MsgBoxResult ShowAlertAllowHideAlways(WpfWindows::Window parentWindow, UserMessageType msg, IProject proj)
      {
         return ShowAlertAllowHideAlways(parentWindow, msg, new string[] { }, proj);
      }

      internal static MsgBoxResult ShowAlertAllowHideAlways(WpfWindows::Window parentWindow, UserMessageType msg, string fillIn, IProject proj)
      {
         return ShowAlertAllowHideAlways(parentWindow, msg, new string[] { fillIn }, proj);
      }

      public static MsgBoxResult ShowAlertAllowHideAlways(UserMessageType msg, string[] fillIn, IProject proj)
      {
         // Suppressed alerts are answered here, before any WPF window type is touched, so they
         // also work where WPF is missing (Mono).
         return UIGlobals.SuppressAlerts ? MsgBoxResult.Ok : hideAlwaysInCurrentWindow(msg, fillIn, proj);
      }

      [MethodImpl(MethodImplOptions.NoInlining)] // Mono would load the WPF Window type to inline it, and say so on stdout
      private static MsgBoxResult hideAlwaysInCurrentWindow(UserMessageType msg, string[] fillIn, IProject proj) =>
         ShowAlertAllowHideAlways(currentWindow(), msg, fillIn, proj);
      /// <summary>
      /// Always returns Ok or Cancel: Ok when suppressed, hidden by the user, without a parent
      /// window or after the window closes; Cancel only when the dialog is dismissed or an
      /// SEHException occurs.
      /// </summary>
      internal static MsgBoxResult ShowAlertAllowHideAlways(WpfWindows::Window parentWindow, UserMessageType msg, string[] fillIn, IProject proj)
      {
         // Don't show message if user doesn't want it
         if (UIGlobals.SuppressAlerts)
         {
            return MsgBoxResult.Ok;
         }
         // Only DontAsk hides this alert; project choices are taken into account through
         // ChoiceForGivenMessageType.
         if (UserChoices.ChoiceForGivenMessageType(msg, proj) == UserMessageChoice.DontAsk)
         {  // For this message type, user doesn't want to see any messages
            return MsgBoxResult.Ok;
         }

         try
         {
            if (parentWindow is null)
            {
               Telemetry.SubmitLog("Parent window is null in ShowAlertAllowHideAlways");
               return MsgBoxResult.Ok;
            }
            // Runs on the parent window's dispatcher, so callers on other threads can use this
            // too.
            return parentWindow.Dispatcher.Invoke(() =>
            {
               UserAllowHideAlways userAlert = new UserAllowHideAlways(UserChoices.UserText(msg, fillIn), proj, UserChoices.HelpURL(msg));
               userAlert.Owner = parentWindow;
               userAlert.WindowStartupLocation = WpfWindows::WindowStartupLocation.CenterOwner;
               if (userAlert.ShowDialog() == true)
               {
                  if (userAlert.HideAlwaysPressed)
                     UserChoices.SetSetting(msg, UserMessageChoice.DontAsk);
                  // The project-level flag is written as MessageChoice.Ignore; it takes effect
                  // only if that maps to a non-Ask UserMessageChoice value.
                  if (userAlert.HideForThisProjectPressed && proj != null)
                     proj.SetMessagesChoice(msg.ToString(), (int)MessageChoice.Ignore);
                  return MsgBoxResult.Ok;
               }
               else
               {  // Cross or clicked outside window
                  return MsgBoxResult.Cancel;
               }

            });
         }
         catch (InvalidOperationException)
         {
            // Typically this is because the UI/parent window has been closed
            return MsgBoxResult.Ok;
         }
         // Be prepared for an assert(false) if we are in a non-UI thread
         catch (SEHException)
         {
            return MsgBoxResult.Cancel;
         }
      }

      /// <summary>
      /// The main window of the active container, or null if there is no active container.
      /// </summary>
      /// <returns></returns>
      private static WpfWindows::Window currentWindow()
      {
         var container = AppContainer.ActiveContainer;
         if (container is null)
            return null;
         return container.MainWindowServiceProvider.GetWindow();
      }

      internal static MsgBoxResult ShowAlertAllowAlwaysNever(UserMessageType msg, string fillIns, IProject proj)
      {
         return ShowAlertAllowAlwaysNever(msg, new string[] { fillIns }, proj);
      }

      internal static MsgBoxResult ShowAlertAllowAlwaysNever(UserMessageType msg, string[] fillIn, IProject proj)
      {
         // As in ShowAlertAllowHideAlways: suppressed alerts are answered before any WPF type is touched.
         return UIGlobals.SuppressAlerts ? MsgBoxResult.Yes : alwaysNeverInCurrentWindow(msg, fillIn, proj);
      }

      [MethodImpl(MethodImplOptions.NoInlining)] // Mono would load the WPF Window type to inline it, and say so on stdout
      private static MsgBoxResult alwaysNeverInCurrentWindow(UserMessageType msg, string[] fillIn, IProject proj) =>
         ShowAlertAllowAlwaysNever(currentWindow(), msg, fillIn, proj);

      /// <summary>
      /// Yes means go ahead: Always gives Yes and Never gives No without asking, and suppressed
      /// alerts also answer Yes.
      /// </summary>
      internal static MsgBoxResult ShowAlertAllowAlwaysNever(WpfWindows::Window parentWindow, UserMessageType msg, string[] fillIn, IProject proj)
      {
         // Don't show message if user doesn't want it
         if (UIGlobals.SuppressAlerts)
         {
            return MsgBoxResult.Yes;
         }
         var userChoice = UserChoices.ChoiceForGivenMessageType(msg, proj);

         if (userChoice == UserMessageChoice.Always)
         {
            return MsgBoxResult.Yes;
         }
         else if (userChoice == UserMessageChoice.Never)
         {
            return MsgBoxResult.No;
         }

         // Ask but show a window with tick box
         try
         {
            UserQuestion alwaysNeverAlert = new UserQuestion(UserChoices.UserText(msg, fillIn), proj, UserChoices.HelpURL(msg));
            // parentWindow may be null here, and this runs on the calling thread rather than
            // through the dispatcher.
            alwaysNeverAlert.Owner = parentWindow;
            alwaysNeverAlert.WindowStartupLocation = WpfWindows::WindowStartupLocation.CenterOwner;
            if (alwaysNeverAlert.ShowDialog() == true)
            {
               if (alwaysNeverAlert.AlwaysNeverPressed.HasValue)
               {
                  if (alwaysNeverAlert.AlwaysNeverPressed == true)
                  {
                     // A project-only choice with no project is not saved anywhere, but this
                     // answer is still returned.
                     if (alwaysNeverAlert.OnlyForThisProject)
                     {
                        if (proj != null)
                           proj.SetMessagesChoice(msg.ToString(), (int)MessageChoice.Yes);
                     }
                     else
                        UserChoices.SetSetting(msg, UserMessageChoice.Always);
                     return MsgBoxResult.Yes;
                  }
                  else
                  {
                     if (alwaysNeverAlert.OnlyForThisProject)
                     {
                        if (proj != null)
                           proj.SetMessagesChoice(msg.ToString(), (int)MessageChoice.No);
                     }
                     else
                        UserChoices.SetSetting(msg, UserMessageChoice.Never);
                     return MsgBoxResult.No;
                  }
               }
               else
               {
                  // Pressed yes or no, without hiding
                  if (alwaysNeverAlert.Yes)
                  {
                     return MsgBoxResult.Yes;
                  }
                  else
                     return MsgBoxResult.No;
               }
            }
            else
               return MsgBoxResult.Cancel;

         }
         // Be prepared for an assert(false) if we are in a non-UI thread
         catch (SEHException)
         {
            return MsgBoxResult.Cancel;
         }
      }

      /// <summary>
      /// Shows an Excel-like InputBox
      /// Once the user clicks OK, the validator (if any) checks the value. If it is not valid, the error message is shown and the user is asked again.
      /// </summary>
      /// <param name="message">The question to show in the box</param>
      /// <param name="defaultValue">The default value - usually a blank string</param>
      /// <param name="validator">Optional function to check whether the user entered value is valid. Return a Boolean, True if valid.</param>
      /// <param name="project">Optional IProject, passed to the validator</param>
      /// <param name="errorMessage">The message to show to the user if their input was invalid</param>
      internal static string ShowInput(string message, string defaultValue, Func<string, IProject, bool> validator = null, IProject project = null, string errorMessage = "")
      {
         // Get the user input one time. 
         string userInput = Interaction.InputBox(message, "Calmeto", defaultValue);
         // Cancel and an empty entry both return "", so callers cannot tell them apart.
         if (string.IsNullOrEmpty(userInput))
         {  // User pressed cancel or closed the window - we should stop. 
            // Or there was an empty string put in, so we shouldn't allow it. 
            return ""; 
         }

         if(validator is null)
         {
            return userInput;
         }
         
         // Is the user input valid? If not, show a warning and prompt for user input again.
         if (!validator(userInput, project))
         {
            ShowAlert(errorMessage);
            // Prompts again with the original default value, not with what the user typed.
            return ShowInput(message, defaultValue, validator, project, errorMessage);
         }

         // User input is valid
         return userInput;
      }
   }
}
