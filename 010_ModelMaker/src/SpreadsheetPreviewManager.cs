/*
 * Wraps the spreadsheet preview host that the main window's control service provider supplies,
 * passes the host's error and tab-change events on to the application, and switches the host's
 * visibility. The host is fixed once in the constructor, but the main window view model is looked
 * up through the application service provider on every use rather than cached. Show and Hide go
 * through one method that acts by host kind: an embedded host is driven through a view model flag,
 * a window host through WPF Show and Hide. That method then records the new state in IsVisible.
 */
using System;
using SpreadsheetGear;
using SpreadsheetGear.Windows.Controls;
using UINext;
using ModelMaker.ViewServiceProvider;
using UINext.Compatibility;
using UINext.ViewModels;
using UINext.Views;
using WpfWindows = System.Windows;
using FormulaBar = SpreadsheetGear.Windows.Controls.FormulaBar;

namespace ModelMaker
{
   public class SpreadsheetPreviewManager
   {
      private MainScreen _mainScreen;

      public ISpreadsheetPreviewHost SpreadsheetPreviewHost { get; private set; }

      /// <summary>
      /// Both Spreadsheet and FormulaBar read through the host on every access, so they always
      /// reflect the controls the current host exposes.
      /// </summary>
      public WorkbookView Spreadsheet => SpreadsheetPreviewHost.WorkbookView;

      public FormulaBar FormulaBar => SpreadsheetPreviewHost.FormulaBar;

       /// <summary>
       /// Resolved on each access from the main window's DataContext, and null when that is not a
       /// MainWindowViewModel.
       /// </summary>
       public SpreadsheetPreviewViewModel SpreadsheetPreviewViewModel => GetMainWindowViewModel()?.SpreadsheetPreviewViewModel;

       private bool _isVisible;

      public bool IsVisible
      {
         get => _isVisible;
         private set
         {
            _isVisible = value;
         }
      }

      /// <summary>
      /// The host kind defaults to Embedded. The constructor throws if the provider returns no
      /// host, so later members can dereference the host without checking.
      /// </summary>
      public SpreadsheetPreviewManager(MainScreen mainScreen, SpreadsheetHostKind previewHostKind = SpreadsheetHostKind.Embedded)
      {
         _mainScreen = mainScreen;

         SpreadsheetPreviewHost = GetMainWindowControlServiceProvider().GetSpreadsheetPreviewHost(previewHostKind);

         if (SpreadsheetPreviewHost is null)
         {
            throw new InvalidOperationException("SpreadsheetPreviewHost is null.");
         }

         // Handlers are attached once here and are never detached in this class.
         Spreadsheet.ShowError += Spreadsheet_ShowError;
         Spreadsheet.ActiveTabChanged += Spreadsheet_ActiveTabChanged;

      }

      private IMainWindowControlServiceProvider GetMainWindowControlServiceProvider()
      {
         return ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().MainWindowServiceProvider.MainWindowControlServiceProvider;
      }

      private MainWindowViewModel GetMainWindowViewModel()
      {
         return GetMainWindowControlServiceProvider().DataContext as MainWindowViewModel;
      }


      private void Spreadsheet_ShowError(object sender, ShowErrorEventArgs args)
      {
         // Messages are compared in lower case, so casing in the library's text does not matter,
         // but only exact whole-message matches are caught.
         switch (args.Message.ToLowerInvariant())
         {
            case "operation is not valid on locked cells.":
               args.Handled = true;  // Just ignore this - it's so user can't accidentally change output cells
               break;
            case "locked cells cannot be modified when protection is enabled.":
               args.Handled = true;  // Just ignore this - it's so user can't accidentally change output cells
               break;
            // Treated like the locked-cell cases: the message is marked handled and no alert is
            // shown.
            case "invalid range reference or defined name.":
               // Might happen when user clicks on some local form of the name
               args.Handled = true;
               break;
            // Both of these messages get one fixed paste-advice alert in place of the library's
            // text.
            case "index was outside the bounds of the array":
            case "unable to read unsupported function 268":
               Messaging.ShowAlert("Sorry, there was an unexpected issue pasting. This is likely related to formatting in your workbook. We recommend doing a paste special values into a new, clean, workbook then pasting that into the Calmeto preview window.");
               args.Handled = true;
               break;
            // Any other message is shown as it is in an exclamation alert, and Handled is left
            // unset.
            default:
               Messaging.ShowAlert(args.Message, Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
               break;
         }
      }

      private void Spreadsheet_ActiveTabChanged(object sender, ActiveTabChangedEventArgs args)
      {
         try
         {
            var vm = GetMainWindowViewModel();
            // Returns quietly when the main window view model or its preview view model is not
            // available, so those tab changes are ignored.
            if (vm is null || vm.SpreadsheetPreviewViewModel is null)
               return;

            // Any exception from this update is swallowed below, so a failing view model update
            // does not propagate out of the event handler.
            vm.SpreadsheetPreviewViewModel.ActiveSheet = args.Sheet;
         }
         catch (Exception)
         {
            // Crazy things can happen in SpreadsheetGear preview - but I don't want to break the addon for that.
         }

      }

      public void Show()
      {
         SetVisibleState(true);
      }

      public void Hide()
      {
         SetVisibleState(false);
      }

      /// <summary>
      /// Visibility is applied by host kind. For any other kind nothing changes on screen, but
      /// IsVisible is still updated at the end.
      /// </summary>
      private void SetVisibleState(bool visible)
      {
         var type = SpreadsheetPreviewHost.HostKind;
         switch (type)
         {
            case SpreadsheetHostKind.Embedded:
               SpreadsheetPreviewViewModel.IsVisible = visible;
               break;
            case SpreadsheetHostKind.Window:
               if (SpreadsheetPreviewHost is WpfWindows::Window spw)
               {
                  if(visible)
                  {
                     // Show is called only when the window is hidden or collapsed, and Hide only
                     // when it is visible, so a call that matches the current state does nothing
                     // on screen.
                     if (spw.Visibility == WpfWindows::Visibility.Hidden || spw.Visibility == WpfWindows::Visibility.Collapsed)
                        spw.Show();
                  }
                  else
                  {
                     if (spw.Visibility == WpfWindows::Visibility.Visible)
                        spw.Hide();
                  }
               }
               else
               {
                  // A host reporting the Window kind that is not a WPF window is treated as a
                  // setup error.
                  throw new InvalidOperationException("SpreadsheetPreviewHost Window is null");
               }
               break;
         }

         IsVisible = visible;
      }
   }
}
