/*
 * Packages part of a project as a reusable component file and loads components or reports back in.
 * Saving optionally checks the whole diagram, selects everything except the special groups and
 * built-in time nodes, copies that selection into a new project, strips sub-total items and
 * report-line links from the copy, and writes it through a save dialog. Loading opens an import
 * window rooted at the last component folder or the library folder, and returns either a project,
 * a report read from an .obr file, or null. Return values are plain objects, so callers must check
 * the type.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Forms;

using FenbeRo;

using UISupport;

using IDialogWindow = UINext.IDialogWindow;
using IWindowService = UINext.IWindowService;
using WindowKinds = UINext.WindowKinds;
using ImportComponentViewModel = UINext.ViewModels.ImportComponentViewModel;


namespace ModelMaker
{
    internal class ModuleMaker
    {
        /// <summary>
        /// Searches nested groups recursively; any equation node that is not a built-in time node
        /// counts as an input. A group with no children, or holding only time nodes and input-free
        /// subgroups, gives false.
        /// </summary>
        private bool moduleHasInputs(IGroupNode iNode)
        {
            if (iNode.HasChildren)
            {
                foreach (object child in iNode.Children)
                {
                    if ((child is IGroupNode && moduleHasInputs((IGroupNode)child)))
                    {
                        return true;
                    }
                    else if (child is IEquationNode)
                    {
                        if (!((IEquationNode)child).IsBuiltInTimeNode)
                        {
                            return true;
                        }
                    }
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// Each node is first deselected and then set by the rules that follow, with later rules
        /// overriding earlier ones. Groups are kept unless they are the unallocated, inputs or
        /// time-and-flags group, links are always kept, and equation nodes are kept unless they are
        /// built-in time nodes.
        /// </summary>
        private static void selectAllExceptSpecial(IProject pDiag)
        {
            pDiag.Selection.DeselectAllItems();
            foreach (INode node in pDiag.Nodes)
            {
                node.Selected = false;

                if (node is IGroupNode)
                {
                    IGroupNode groupNode = (IGroupNode)node;
                    node.Selected = !groupNode.IsUnallocatedGroup && !groupNode.IsInputsGroup && !groupNode.IsTimeAndFlagsGroup;
                }

                if (node is IMMLink)
                {
                    node.Selected = true;
                }

                IEquationNode equationNode = node as IEquationNode;
                if (equationNode != null)
                {
                    node.Selected = !equationNode.IsBuiltInTimeNode;
                }
            }
        }

        /// <summary>
        /// Finds the equation node named unNegatedName, or creates a variable in the unallocated
        /// group when none exists. The report line is then pointed at it, so calling twice with the
        /// same name reuses the node made by the first call.
        /// </summary>
        internal static void CreateOrLinkReportLineToSchematic(IReportLine tline, string unNegatedName, ModelMaker.Models.Project project)
        {
            IEquationNode precedent = project.FindEqnNodeByName(unNegatedName, false);
            if (precedent == null)
            {
                precedent = NodeFactory.Instance.VariableNode(project);
                project.UnallocatedGroup.Children.Add(precedent);
                precedent.Name = unNegatedName; //should be fine to do this here - NEEDED as not created through GUI
            }

            tline.AssociatedSchematicNode = precedent;
        }

        /// <summary>
        /// Returns null on success and a list of messages on failure. Both whole-diagram checks run
        /// before returning, so the caller sees every problem at once. When saveAll is false the
        /// user's current selection is saved unchanged and left selected.
        /// </summary>
        public List<string> SaveDiagramAs(IProject diagToSave, UINext.Compatibility.ISchematicReportHandler diagHandler, bool saveAll, string description)
        {
            IGroupNode unallocGroup = diagToSave.UnallocatedGroup;
            List<string> errorMessage = new List<string>();
            if (saveAll)
            {
                if (unallocGroup.HasChildren)
                {
                    errorMessage.Add("There are unallocated items on this diagram. Modules cannot have unallocated items.");
                }
                if (moduleHasInputs(diagToSave.InputsGroup))
                {
                    errorMessage.Add("There are inputs on this diagram. Modules can only have placeholders. Move the inputs to another group.");
                }
            }
            if (errorMessage.Count == 0)
            {
                if (saveAll)
                {
                    selectAllExceptSpecial(diagToSave);
                }
                // Returns null only when pasting into the new project fails, which becomes a
                // generic error message.
                IProject toSaveDiag = ExtractSelectionAsNewProject(diagToSave);

                if (toSaveDiag == null)
                {
                    errorMessage.Add("There was a problem saving the component.");
                    return errorMessage;
                }

                toSaveDiag.Description = description;

                saveModuleToFile(toSaveDiag);
                if (saveAll)
                {
                    // Clears the selection made by selectAllExceptSpecial so the diagram is not
                    // left fully selected.
                    diagToSave.Selection.DeselectAllItems(true);
                }
            }
            if (errorMessage.Count == 0)
            {
                return null;//All went well                
            }
            else
            {
                return errorMessage;//Error happened so send this back
            }
        }

        /// <summary>
        /// The selection is copied and pasted into an empty project, and the clean-up steps run
        /// only on that new project.
        /// </summary>
        public static IProject ExtractSelectionAsNewProject(IProject diagToSave)
        {
            IProject newProject = new ModelMaker.Models.Project();
            SelectionCopy selectionToCopy = diagToSave.CopySelection();

            var selectionIfPasted = newProject.PasteSelection(selectionToCopy);


            if (selectionIfPasted != null)
            {
                removeSumOfAboveItems(newProject);
                removeReportLinks(newProject);
                return newProject;
            }
            else
            {
                return null;
            }
        }

        private static void removeReportLinks(IProject moduleDiag)
        {
            // Every report-line item in the copy loses its report lines, so the component carries
            // no links to report layouts.
            List<IEquationNode> reportLinks = moduleDiag.EquationNodes().ToList();
            if (reportLinks.Any())
            {
                for (int i = 0, loopTo = reportLinks.Count - 1; i <= loopTo; i++)
                {
                    if (reportLinks[i].IsReportLineItem)
                    {
                        reportLinks[i].ReportLines.Clear();
                    }
                }
            }
        }

        private static void removeSumOfAboveItems(IProject diag)
        {
            // The query is turned into a list before the loop, because the loop removes items from
            // Nodes and a lazy query over that collection would be enumerated while it changes.
            List<IEquationNode> sumOfAboveItems = diag.EquationNodes().Where(x => x.IsSumOfAbove).ToList();
            if (sumOfAboveItems.Any())
            {
                foreach (IEquationNode sumOfAboveItem in sumOfAboveItems)
                {
                    diag.Nodes.Remove(sumOfAboveItem);
                    // The item is also removed from its group, since removing it from Nodes alone
                    // leaves it among the group's children.
                    if (sumOfAboveItem.Group != null && sumOfAboveItem.Group.HasChildren)
                    {
                        sumOfAboveItem.Group.RemoveChild(sumOfAboveItem);
                    }
                }
            }
        }

        private static void saveModuleToFile(IProject proj)
        {
            // When alerts are suppressed no dialog is shown and the component is written to a
            // fresh temporary file.
            if (UIGlobals.SuppressAlerts)
            {
                proj.Save(System.IO.Path.GetTempFileName(), false);
                return;
            }

            using (SaveFileDialog saveFileDialog = new SaveFileDialog())
            {
                saveFileDialog.InitialDirectory = ModelMakerOptions.LastComponentSaveLocation;
                saveFileDialog.Filter = "Openbox components|*.obc";
                saveFileDialog.OverwritePrompt = true;
                saveFileDialog.Title = "Save Openbox component";
                if (saveFileDialog.ShowDialog() == DialogResult.OK)
                {
                    // The dialog's own OverwritePrompt has already asked about replacing an
                    // existing file.
                    bool userWantsOverwrite = false;

                    if (proj.Save(saveFileDialog.FileName, userWantsOverwrite) == false)
                    {
                        Messaging.ShowAlert("There was a problem saving under that name. Most likely, the file of that name is being used by another program. Please check and try again");
                    }
                    // The folder is remembered even when saving fails, so the next dialog opens in
                    // the same place.
                    ModelMakerOptions.LastComponentSaveLocation = System.IO.Path.GetDirectoryName(saveFileDialog.FileName);
                }
            }
        }

        public static Object GetModuleToLoad()
        {
            IProject loadedModel = null;
            string initialDirectoryToUse;
            string lastComponentsSaveLocation = ModelMakerOptions.LastComponentSaveLocation;
            // Falls back to the library folder when no previous component folder is stored or that
            // folder no longer exists.
            if (string.IsNullOrEmpty(lastComponentsSaveLocation) || !Directory.Exists(lastComponentsSaveLocation))
            {
                initialDirectoryToUse = ModelMakerOptions.LibraryLocation;
            }
            else
            {
                initialDirectoryToUse = lastComponentsSaveLocation;
            }

            var choose = (IDialogWindow)ApplicationServiceProvider.Instance.GetService<IWindowService>().CreateWindow(WindowKinds.ImportComponent, initialDirectoryToUse);
            var viewModel = choose.DataContext as ImportComponentViewModel;

            // The chosen folder can still be missing if the library location is wrong; the window
            // then shows all locations instead of rooting at it.
            if (!Directory.Exists(initialDirectoryToUse))
            {
                Messaging.ShowAlert(initialDirectoryToUse + " does not exist. Please check your options settings.");
                viewModel.ShowAllLocations = true;
            }
            else
            {
                viewModel.VirtualRootDirectory = initialDirectoryToUse;
            }

            viewModel.FileFilter = "*.obc|*.obr";

            // ShowDialog returns a nullable bool, and null is treated like Cancel.
            if (choose.ShowDialog() ?? false)
            {
                loadedModel = viewModel.Diagram;
                var pathToSaveUnder = "";

                // No diagram was loaded: an .obr selection is read as a report, and anything else
                // gives null.
                if (loadedModel == null)
                {
                    if ((string.IsNullOrEmpty(viewModel.SelectedFilePath) == false) && Path.GetExtension(viewModel.SelectedFilePath) == ".obr")
                    {
                        return Report.FromJson(viewModel.SelectedFilePath);
                    }

                    return null;
                }

                // With a diagram but no selected path, null is returned and the diagram is
                // dropped.
                string selFile = viewModel.SelectedFilePath;
                if (string.IsNullOrEmpty(selFile))
                {
                    return null;
                }
                // A failure while reading the folder is reported, but the loaded diagram is still
                // returned.
                try
                {
                    pathToSaveUnder = System.IO.Path.GetDirectoryName(selFile);
                    ModelMakerOptions.LastComponentSaveLocation = pathToSaveUnder;
                }
                catch (Exception e)
                {
                    Messaging.ShowAlert("There was a problem accessing this file: " + selFile);
                    Telemetry.SubmitLog("Could not load the model at " + pathToSaveUnder + ". Selected path is: " + selFile);
                    Telemetry.ReportException(e);
                }
            }
            return loadedModel;
        }
    }
}
