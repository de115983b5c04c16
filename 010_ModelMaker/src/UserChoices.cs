/*
 * Turns a message type and its fill-in strings into the text shown to the user, maps some message
 * types to help pages, and reads and writes the remembered answer for each type. Messaging uses
 * UserText and HelpURL to build its dialogs, and ChoiceForGivenMessageType to decide whether to
 * show them at all. A choice stored on a project wins over the global choice. The global choice
 * lives in the per-user Visual Basic settings store, keyed by the message type's enum name.
 * SetSetting and ResetAll write that store, and ResetAll sets every stored entry back to Ask
 * rather than deleting it.
 */
using Microsoft.VisualBasic;
using FenbeRo;
using System;
using System.Text;

namespace ModelMaker
{
   /// <summary>
   /// Builds user-facing message text and help links, and stores each message type's always, never
   /// or ask choice in the Visual Basic settings store under the Calmeto application and
   /// MessageChoices section.
   /// </summary>
   public static class UserChoices
   {
      /// <summary>
      /// These two names form the key path for every GetSetting, SaveSetting and GetAllSettings
      /// call here, so changing either leaves all choices saved earlier unreachable.
      /// </summary>
      const string appName = "Calmeto";
      const string section = "MessageChoices";

      /// <summary>
      /// Get ready for a very large switch statement, one for each UserMessageType, with some parameter fill-in needed.
      /// fillInText: the string parameters to exchange into the message for items like the failed variable name
      /// </summary>
      public static string UserText(UserMessageType msg, params string[] fillInText)
      {
         // Each case indexes fillInText directly, so the caller must pass at least as many strings
         // as the highest index used or an IndexOutOfRangeException is thrown. Cases without
         // fill-ins ignore the array.
         switch (msg)
         {
            case UserMessageType.CouldNotAccessSheet:

               // Uses one fill-in, the sheet name, in an interpolated string.
               return $"Could not access the sheet {fillInText[0]} to fix any #NAME errors. Proceeding with other sheets";

            case UserMessageType.SwitchingToBalanceButThereIsAFormula:
               // Index 0 appears twice. With ["Debt", "=A1+B1"] the text reads "Debt has the
               // formula '=A1+B1'.\n Do you want to keep it when Debt is converted to a
               // corkscrew?".
               return "" + fillInText[0] + " has the formula '" + fillInText[1] + "'.\n Do you want to keep it when " + fillInText[0] + " is converted to a corkscrew?";

            case UserMessageType.FlowThatLooksLikeBalance:
               return "" + fillInText[0] + " has the formula " + fillInText[1] + " which looks like a corkscrew formula. Do you want to convert it to a corkscrew?";

            case UserMessageType.DeleteUnusedSheets:
               return "Do you want to delete any unused sheets in the model?";

            case UserMessageType.UnusedPlaceholders:
               return "Since the report has been deleted, there are unused placeholders in the model including: " + fillInText[0] + ". Do you want to remove them?";

            case UserMessageType.ImportedComponentTimeline:
               // Index 0 names the secondary axis and index 1 the primary axis, matching the Yes
               // and No meaning of the question.
               return "The model has a primary and secondary timeline. Do you want to put the imported component on the secondary axis (" + fillInText[0] + ")? If you click No, it will be on the primary axis (" + fillInText[1] + ").";

            case UserMessageType.DuplicateLabelsBeforeIngesting:
               return "Calmeto found a number of duplicate labels in your model. This can cause serious issues when ingesting. Are you really sure you want to continue?";

            case UserMessageType.PrimaryUsedInSecondary:
               // The indexes are used in reverse order: index 1 is the item on the secondary axis
               // and index 0 the primary item it uses.
               return "'" + fillInText[1] + "' is on the secondary axis, but uses '" + fillInText[0] + "' which is on the primary axis. Is this OK?";

            case UserMessageType.PlaceholdersOnTimeSheet:
               return "You cannot have placeholders on the Time sheet in a model with two timelines. Do you want Calmeto to move them to Unallocated for now?";

            case UserMessageType.ApparentCircularity:
               // The newline comes before the full stop, so the stop starts the next line of the
               // message.
               return "The model appears to have a circularity including: " + fillInText[0] + "\n. Do you want to continue? If you do, Calmeto will create a spreadsheet and check whether the circularity is real.";

            case UserMessageType.ReplacingArray:
               return fillInText[0] + " has an array formula so cannot be edited to link it to the main Calmeto model. Do you want Calmeto to replace the array formula with a normal one?";

            case UserMessageType.NamedRangeNotValid:
               return "You asked Calmeto to insert named ranges for each item in the model. But " + fillInText[0] + " is not a valid named range. You can include letters, numbers, periods, dollar and currency signs, percentage signs, spaces and underscore characters. Do you want to use this name anyway?";

            case UserMessageType.UseNonStandardBalance:
               // Unlike most cases, every fill-in is listed one per line, so the array may hold
               // any number of entries. With none, the text is just the header, a blank line and
               // the question.
               StringBuilder outText = new StringBuilder();
               outText.AppendLine("Some of the balances in the model are not standard balance formulas, including: ");
               foreach (string s in fillInText)
               {
                  outText.AppendLine(s);
               }
               outText.AppendLine("");
               outText.AppendLine("Balance formulas should be just the sum of inflows and outflows, not anything more complex. Are you sure you want to continue?");
               return outText.ToString();

            case UserMessageType.DeleteDuplicatePlaceholders:
               return "There is more than one item in the model called " + fillInText[0] + " but some of them are placeholders. Do you want to delete the placeholders and continue?";

            case UserMessageType.CantFindOBXValuesArgument:
               return "Tried to link from an external cell - e.g. one in the Excel template - to the line item " + fillInText[0] + " but it was not found.";

            case UserMessageType.InsufficientMemory:
               return "There does not seem to be enough memory available to run Calmeto and/ or Excel. We suggest closing other applications and trying again.";

            case UserMessageType.RerunPreview:
               return "You need to create the preview again after you select scenarios. Do you want to do that now?";

            case UserMessageType.EmptySection:
               return "The section " + fillInText[0] + " is empty. Do you want to delete it?";

            case UserMessageType.TableInputsNotConstant:
               StringBuilder msg2 = new StringBuilder();
               // AppendLine adds its own line end after the two embedded newlines, so blank lines
               // separate the header from the listed inputs.
               msg2.AppendLine("Some table inputs are not constant: \n\n");
               foreach (string s2 in fillInText)
               {
                  msg2.AppendLine(s2);
               }
               msg2.AppendLine("");
               msg2.AppendLine("Do you want Calmeto to convert them to constants?");
               return msg2.ToString();

            case UserMessageType.DeleteActuals:
               return fillInText[0] + " is the actuals input for " + fillInText[1] + ". Deleting it will remove actuals from " + fillInText[1] + ". Are you sure you want to do this?";

            case UserMessageType.ItemsAlreadyExistWhenMerging:
               return "The following items already exist in the model: " + fillInText[0] + " \n\n Do you want to continue the paste? Calmeto will try to merge items where possible";

            case UserMessageType.ValidateAfterIngesting:
               return "Do you want to re-validate the model after reading in the formulas from Excel?";

            case UserMessageType.IterationNeededForPreview:
               // Index 0 is the iteration limit, inserted as text that is already formatted; no
               // number is parsed here.
               return "The model contains a copy/ paste block, because it is circular. Do you want Calmeto to try to solve the model by copying and pasting until it finds a solution? With your current settings, it will run up to " + fillInText[0] + " copy/ paste iterations.";

            case UserMessageType.BEGInNonBalance:
               return "The formula for " + fillInText[0] + " refers to the value at the beginning of the period, but it is not a balance. Do you want to convert it to a balance?";

            case UserMessageType.CorkScrewDoesNotContainBEG:
               // Needs two fill-ins, the item name and its formula, each shown on its own line.
               return "The formula for '" + fillInText[0] + "' is: \n" + fillInText[1] + "\n\nbut that does not contain a reference to the balance at the beginning of the period (using BEG()).\nDo you want to mark it as a balance anyway?";

            case UserMessageType.ModificationsNotApplied:
               return fillInText[0] + " has modifications which have not been applied to the Calmeto version of the model. They will be saved in the Excel file, and can be applied next time.";

            case UserMessageType.AutoCorrectBEG:
               // Index 0 is used both as the item name and inside BEG(...) to show the form the
               // user wrote, so one fill-in is enough.
               return "The formula for " + fillInText[0] + " contains BEG(" + fillInText[0] + ") but that should just be BEG(). Do you want Calmeto to correct this?";

            case UserMessageType.AddingBalancesAndNonBalances:
               return fillInText[0] + " adds values which are balances, and values which are not balances. This rarely makes sense. Click OK to continue or Cancel to stop and correct it.";

            case UserMessageType.ItemsOnUnallocated:
               return "There are still some line items not allocated. Inputs will be shown in an 'Unallocated' section on the input sheet, and calculations will be shown on the 'Unallocated' sheet.";

            case UserMessageType.ConstantsOnReport:
               return "Some items on the reports are constants, including:" + fillInText[0] + "\r\n\r\n These will not be included in sub-totals. If you want to include the value of the constant, we recommend using a flag to specify which period(s) the constant applies to.";

            case UserMessageType.SetMissingUnits:
               return "Do you want CalmeTo to set any missing units?";

            case UserMessageType.AddNewVariables:
               return "Some variables including " + fillInText[0] + " are not in the diagram. Would you like to add them?";

            case UserMessageType.FlowHasNoDimensions:
               // Needs four fill-ins: index 0 is the item without the dimension, index 1 the item
               // that has it, index 2 the dimension, and index 3 the inputs causing it.
               return "'" + fillInText[1] + "' varies by '" + fillInText[2] + "' because of the following inputs: \n" + fillInText[3] + ".\n But, '" + fillInText[0] + "' doesn't. Are you sure this is OK?";

            case UserMessageType.ExcelNotUsingSystemSeparators:
               return "Excel is not using the system decimal and thousands separators. Calmeto always uses the system separators, so you may see some differences in how numbers are displayed in the Calmeto preview versus how they are displayed in Excel.";

            case UserMessageType.TwoItemsSameName:
               // Needs three fill-ins. Index 2 is the new name the first item gets if the user
               // declines the merge.
               return "The model has one item called '" + fillInText[0] + "' and another called '" + fillInText[1] + "' which are the same except for spaces. Do you want to merge them? If you say no, the first item will be renamed to " + fillInText[2];

            case UserMessageType.TwoItemsSameExceptPunctuation:
               return "The model has one item called '" + fillInText[0] + "' and another called '" + fillInText[1] + "' which are the same except for spaces or punctuation. Do you want to merge them?";

            case UserMessageType.EmbeddedConstants:
               StringBuilder msg3 = new StringBuilder();
               msg3.AppendLine("WARNING! The following formulas contain embedded constants:");
               msg3.AppendLine("");
               // Uses the same list style as the balance case, but the closing question uses
               // Append, so the text ends without a line break.
               for (int i = 0; i < fillInText.Length; i++)
               {
                  msg3.AppendLine(fillInText[i]);
               }
               msg3.AppendLine("");
               msg3.Append("Do you want to ignore and continue?");
               return msg3.ToString();

            case UserMessageType.CannotEditThatPartOfPreview:
               return "You cannot edit headers, reports or non-Calmeto sheets in the preview.";

            case UserMessageType.ModelMoreGranularThanMonthly:
               return "Since the model time period is '" + fillInText[0] + "' the input for 'months per period' will be changed to NA(). You will need to update any formulas that depend on it.";

            case UserMessageType.InvalidUnits:
               return "Some of the units in the model are not as expected, including: \n" + fillInText[0];

            case UserMessageType.NewItemConstant:
               return "Do you want the new item " + fillInText[0] + " to be a constant?";

            case UserMessageType.NeedToRevalidateIfEnablingSecondaryAxis:
               return "You may need to re-validate the model (Shift+F9) after enabling the secondary axis.";

            case UserMessageType.FunctionThatIsDifferentInExcel:
               return "'" + fillInText[1] + "' uses the " + fillInText[0] + " function. " + fillInText[2] + "\n\n This might mean that you see slightly different results in the Calmeto preview window than Excel. In your final Excel model, the result will be exactly as in any Excel model.";

            case UserMessageType.CancelledAddingNames:
               return "You pressed Cancel and so Calmeto will not add any more named ranges to the model.";

            case UserMessageType.ArrayChanged:
               return "You need to rerun the preview to see the full model impact of changing the arrays for " + fillInText[0] + ". Do you want to do that now?";

            case UserMessageType.MergeItemsWithPos:
               // Needs four fill-ins read as two pairs: indexes 0 and 1 describe one item, and
               // indexes 2 and 3 the other.
               return "There are items in the model which seem to have a duplicate POS line: \n" + fillInText[0] + " \n" + fillInText[1] + "\n\nand \n" + fillInText[2] + "\n" + fillInText[3] + "\n\nDo you want to merge them?";

            case UserMessageType.SpecifiedVBAOrOptMacro:
               return "The model needs a copy/ paste macro to deal with a circular reference, but you have also specified that you want the following macro file included: \n\n" + fillInText[0] + "\n\n Do you want to include it instead of the standard copy/ paste macro? If you say no, both macros will be added.";

            case UserMessageType.ModelDidNotConverge:
               // Index 0 is the iteration count and index 1 the remaining difference, both
               // inserted as the text given.
               return "The model did not converge to a solution after " + fillInText[0] + " iterations. \nThere was a remaining difference between the copy & paste blocks of " + fillInText[1];

            case UserMessageType.BalanceHasMultipleFlags:
               return fillInText[0] + " \n(" + fillInText[1] + ")\n\ndepends on more than one flag. Are you sure this is OK?";

            case UserMessageType.StandardTimeItemsMissing:
               return "Some of the standard time items in the model are missing. In particular, " + fillInText[0] + "\n\nDo you want to add them automatically?";

            case UserMessageType.ShowAllItems:
               return "Some of the calculations or inputs in the model are hidden. Do you want to show them all?";

            case UserMessageType.SheetNameNotValid:
               return fillInText[0] + " is not a valid worksheet name in Excel. Sheet names may not start or end with a single quote (') character, and may not contain any of the following characters:[ ] * / : ? or \\ . \n Calmeto will remove these characters from the sheet name when sending to Excel.";

            case UserMessageType.ErrorsBuildingModel:
               return "Calmeto found errors in your model during validation that should be fixed. Do you still want to continue and create an Excel file from it?";

            case UserMessageType.CloseExistingModelBeforePasteScope:
               return "You have an open, unsaved model. If you paste a scope, it will be overwritten and you will lose unsaved changes. Do you want to proceed?";

            default:
               // Any message type without a case here throws, so a type needs text in this switch
               // before an alert can use it. helpURLPage instead falls back to an empty page.
               throw new ArgumentOutOfRangeException(nameof(msg));
         }
      }

      /// <summary>
      /// Delete all alert settings - user will now see all alert messages
      /// </summary>
      public static void ResetAll()
      {
         // Get all settings in the Calmeto section
         string[,] allChoices = Interaction.GetAllSettings(appName, section);
         // GetAllSettings returns null when the section holds nothing, so with no stored choices
         // there is nothing to reset and no alert is shown.
         if (allChoices == null)
            return;

         // Each row of the two-column result is one stored key. Column 0 holds the key name, which
         // is passed back unchanged so the same entry is overwritten with Ask. Choices stored on a
         // project are not touched here.
         for (int i = allChoices.GetLowerBound(0); i <= allChoices.GetUpperBound(0); i++)
         {
            setSetting(allChoices[i, 0], UserMessageChoice.Ask);

         }
         // Goes through Messaging.ShowAlert, which returns without a dialog when alerts are
         // suppressed.
         Messaging.ShowAlert("Messages reset. Calmeto will now show you all warning and information messages, even if you have previously told it not to.", Microsoft.VisualBasic.MsgBoxStyle.Information);
      }

      /// <summary>
      ///    Get the user choice (alawys, never, or ask each time) for a given  message type - e.g. UserMessageType.PrimaryUsedInSecondary
      /// </summary>
      /// <param name="settingID"></param>
      /// <returns></returns>
      internal static UserMessageChoice ChoiceForGivenMessageType(UserMessageType settingID, IProject project)
      {
         // Receives the parsed value only when TryParse succeeds.
         UserMessageChoice cType;

         // Is there a setting for just this project? If so, it overrides the global setting
         if (project != null)
         {
            // The project returns its choice as an int. Any value other than the integer of
            // UserMessageChoice.Ask is cast straight back and returned, so a project-level answer
            // overrides the global one.
            int thisProjChoice = project.MessagesChoice(settingID.ToString());
            if (thisProjChoice != (int)UserMessageChoice.Ask)
            {
               return (UserMessageChoice)thisProjChoice;
            }
         }
         // The key is the enum name, the same key SetSetting writes. A missing setting yields the
         // empty default, which TryParse rejects, so control falls through to Ask. For example,
         // with no project choice and a stored "Never", Never is returned.
         if (Enum.TryParse(Interaction.GetSetting(appName, section, Enum.GetName(typeof(UserMessageType), settingID), ""), out cType))
         {
            return cType;
         }
         // Also reached when the stored text cannot be parsed as a UserMessageChoice.
         return UserMessageChoice.Ask;
      }

      /// <summary>
      /// Store a choice of 'always', 'never' or 'ask' for messages of the given type.
      /// </summary>
      /// <param name="settingID"></param>
      /// <param name="settingValue"></param>
      internal static void SetSetting(UserMessageType settingID, UserMessageChoice settingValue)
      {
         // Uses the enum name as the key, so ChoiceForGivenMessageType and ResetAll find the same
         // entry.
         setSetting(Enum.GetName(typeof(UserMessageType), settingID), settingValue);
      }

      private static void setSetting(string settingName, UserMessageChoice settingValue)
      {
         // Stores the choice's name, which Enum.TryParse in ChoiceForGivenMessageType turns back
         // into the value.
         Interaction.SaveSetting(appName, section, settingName, settingValue.ToString());
      }

      /// <summary>
      /// for URL to internet help page for a given message (if it exists)
      /// </summary>
      internal static string HelpURL(UserMessageType msg)
      {
         string helpPage = helpURLPage(msg);
         // A type without a page yields an empty string rather than the bare base address, so it
         // gets no link at all.
         if (string.IsNullOrEmpty(helpPage))
         {
            return "";
         }
         // The page fragment is appended to a fixed base address as given, with no further
         // encoding.
         return "https://docs.example/documentation/" + helpPage;
      }

      /// <summary>
      /// the help page on the Calmeto web site that relates to a given message
      /// </summary>
      internal static string helpURLPage(UserMessageType msg)
      {
         // Only the listed types have a help page, and some share one, such as the two BEG cases
         // and the two same-name cases.
         switch (msg)
         {
            case UserMessageType.ItemsOnUnallocated:
               return "items-on-unallocated-warning/";

            case UserMessageType.ConstantsOnReport:
               return "constants-on-reports-warning";

            case UserMessageType.SetMissingUnits:
               return "set-missing-units/";

            case UserMessageType.NamedRangeNotValid:
               return "nam/";

            case UserMessageType.UnusedItems:
               return "unused-items";

            case UserMessageType.InvalidUnits:
               return "units-avoiding-conversion-errors/";

            case UserMessageType.AddingBalancesAndNonBalances:
               return "adding-balances-and-non-balances/";

            case UserMessageType.AutoCorrectBEG:
               return "auto-correct-the-beg-function/";

            case UserMessageType.CorkScrewDoesNotContainBEG:
               return "beg-function-in-balances/";

            case UserMessageType.BEGInNonBalance:
               return "beg-function-in-balances/";

            case UserMessageType.TwoItemsSameName:
            case UserMessageType.TwoItemsSameExceptPunctuation:
               return "items-with-the-same-name/";

            case UserMessageType.EmbeddedConstants:
               return "embedded-constants/";

            case UserMessageType.CantFindOBXValuesArgument:
               return "linking-from-a-dashboard-or-other-sheet-to-the-calmeto-part-of-a-spreadsheet/";

            case UserMessageType.FunctionThatIsDifferentInExcel:
               return "function-that-is-different-in-excel/";

            case UserMessageType.ModelDidNotConverge:
               return "warning-message-the-model-did-not-converge-to-a-solution/";

            // Every other message type has no help page.
            default:
               return "";
         }
      }
   }
}
