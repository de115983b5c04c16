using System;
using System.Collections.Generic;
using System.Linq;
using FenbeRo;

namespace ModelMaker
{
    /// <summary>
    /// Class to manage the creation and removal of factors considered by
    /// CalmeTo to be special: flags, standard nodes and factors.
    /// </summary>
    public class FactorFactory : IFactorFactory
    {
        private string _flagsPath;
        private const string afterSpecifiedFlagFile = "after specified date.obc";
        private const string untilSpecifiedFlagFile = "until specified date.obc";
        private const string betweenSpecifiedFlagFile = "between specified dates.obc";
        private const string onSpecifiedFlagFile = "on specified date.obc";
        private const string periodicFlagFile = "periodic.obc";
        private const string escalationStartOrMidFile = "escalation start or mid period.obc";
        private const string escalationMidFile = "escalation mid period.obc";
        private const string escalationStartFile = "escalation start period.obc";
        private const string discountFile = "discount rate.obc";
        /// <summary>
        /// Load the eqn node that is a factor in an escalation with escalation flags.
        /// </summary>
        /// <param name="type">A specification of the required escalation.</param>
        /// <param name="diagToCopyTo">The project (model) to copy the flag into.</param>
        /// <returns>The equation node in the new flag that is the flag itself.</returns>
        public IGroupNode LoadEscalationOfType(IEscalationDescription type, IProject diagToCopyTo)
        {
            // A null type is rejected inside loadEscalationOfType.
            if (diagToCopyTo == null) { throw new ArgumentNullException(nameof(diagToCopyTo)); }

            return loadEscalationOfType(type, diagToCopyTo, _flagsPath);
        }

        /// <summary>
        /// Load the eqn node that is the discount factor (or percent discount) in a discounting group.
        /// </summary>
        /// <param name="type">A specification of the required escalation.</param>
        /// <param name="diagToCopyTo">The project (model) to copy the flag into.</param>
        /// <returns>The equation node in the new flag that is the factor itself.</returns>
        public IGroupNode LoadDiscountOfType(IDiscountDescription type, IProject diagToCopyTo)
        {
            if (type == null) { throw new ArgumentNullException(nameof(type)); }
            if (diagToCopyTo == null) { throw new ArgumentNullException(nameof(diagToCopyTo)); }

            return loadDiscountOfType(type, diagToCopyTo, _flagsPath);
        }

        private Dictionary<StandardNameEnum, IGroupNode> _actualsFlagGroups;

        /// <summary>
        /// Constructor to allow inclusion into engine code..
        /// </summary>
        /// <param name="libraryPath">The location of the flag files.</param>
        public FactorFactory(string libraryPath)
        {
            // For example, "C:\\Lib" gives "C:\\Lib\\Flags\\".
            _flagsPath = System.IO.Path.Combine(libraryPath, "Flags") + System.IO.Path.DirectorySeparatorChar;
        }

        /// <summary>
        /// Load the flag factor (a bool) in an escalation or flagging group.
        /// </summary>
        /// <param name="type">A specification of the required flag.</param>
        /// <param name="diagToCopyTo">The project (model) to copy the flag into.</param>
        /// <returns>The equation node in the new flag that is the flag itself.</returns>
        public IEquationNode LoadFlagOfType(IFlagDescription type, IProject diagToCopyTo)
        {
            return loadFlagOfType(type, diagToCopyTo, _flagsPath);
        }

        /// <summary>
        /// Only append flag if the user didn't provide one, since many modellers
        /// have the naming convention themselves
        /// </summary>
        /// <param name="nodeName">The node name to check</param>
        /// <returns>the new node name</returns>
        public string AppendFlagAsNecessary(string nodeName)
        {
            // Both null and empty are rejected with ArgumentNullException before the suffix check.
            if (string.IsNullOrEmpty(nodeName)) { throw new ArgumentNullException(nameof(nodeName)); }

            return AppendFlagIfNecessary(nodeName);
        }

        /// <summary>
        /// Dictionary of groups by standard node enum type.
        /// </summary>
        public Dictionary<StandardNameEnum, IGroupNode> ActualsFlags => _actualsFlagGroups;
        /// <summary>
        /// true in all flags that apply on or before the final actuals date, false otherwise.
        /// </summary>
        public IEquationNode ActualsPeriodFlagNode { get; private set; }
        /// <summary>
        /// true only in the last period where the flag isActualsPeriodFlag is true.
        /// </summary>
        public IEquationNode LastActualsPeriodFlagNode { get; private set; }
        /// <summary>
        /// true after the final actuals date, false otherwise.
        /// </summary>
        public IEquationNode ForecastPeriodFlagNode { get; private set; }

        /// <summary>
        /// Load the flag nodes that determine which time periods are actuals and which are forecasts.
        /// Should be called when a model without all of its flags is loaded.
        /// This function also sets the accessible ActualsFlags for use elsewhere in the codebase.
        /// </summary>
        /// <param name="diagToCopyTo">The project (model) to which to add the actuals flags.</param>
        /// <param name="LastActualsDate">The node representing the final date that has actuals.</param>
        /// <param name="FirstForecastDate">The node representing the first date in the forecast(s).</param>
        public void LoadActualsFlags(IProject diagToCopyTo, IEquationNode LastActualsDate, IEquationNode FirstForecastDate)
        {
            if (diagToCopyTo == null) { throw new ArgumentNullException(nameof(diagToCopyTo)); }

            // The dictionary is recreated on every call, so ActualsFlags only reflects the most
            // recent load. Add throws if a key is added twice within one call.
            _actualsFlagGroups = new Dictionary<StandardNameEnum, IGroupNode>();

            // in correct order for recalc
            LastActualsPeriodFlagNode = loadLastActualsFlag(diagToCopyTo, LastActualsDate, _flagsPath);
            _actualsFlagGroups.Add(StandardNameEnum.LastActualsPeriod, LastActualsPeriodFlagNode.Group);
            ActualsPeriodFlagNode = loadActualsFlag(diagToCopyTo, LastActualsDate, _flagsPath);
            _actualsFlagGroups.Add(StandardNameEnum.ActualsPeriod, ActualsPeriodFlagNode.Group);

            var groupToAddNodesTo = loadForecastFlag(diagToCopyTo, FirstForecastDate, _flagsPath);
            // Moving the supplied first-forecast-date node to index 0 of the forecast flag group
            // puts it first among that group's children, so it ends up inside the group rather
            // than outside it.
            FirstForecastDate.MoveToGroup(groupToAddNodesTo, 0);
            var ffPeriodFlagnode = groupToAddNodesTo.Children.OfType<IEquationNode>()
                .Where(x => x.Name == StandardNodeNames.StandardNameForNode(StandardNameEnum.ForecastPeriodFlag) + " flag")
                .FirstOrDefault();
            // ForecastPeriodFlagNode is only assigned when a node named "<standard name> flag"
            // exists in the group. Otherwise it keeps whatever value it had from an earlier call.
            if (ffPeriodFlagnode != null) { ForecastPeriodFlagNode = ffPeriodFlagnode; }
            _actualsFlagGroups.Add(StandardNameEnum.ForecastPeriodFlag, groupToAddNodesTo);
        }

        /// <summary>
        /// Load the flag for forecast periods.
        /// </summary>
        /// <param name="diagToCopyTo">The project to add the flag to</param>
        /// <param name="firstForecastDate">The node specifying when forecasts start date</param>
        /// <param name="flagsPath">The physical path to the library of flags</param>
        /// <returns>The group containing the flag</returns>
        private static IGroupNode loadForecastFlag(IProject diagToCopyTo,
            IEquationNode firstForecastDate, string flagsPath)
        {
            IGroupNode newGroup;
            var name = StandardNodeNames.StandardNameForNode(StandardNameEnum.ForecastPeriodFlag);

            // If a forecast flag group of the standard name is already in the model, it is reused
            // as it is. It is not re-linked to the period standard nodes and no new template is
            // pasted.
            if (diagToCopyTo.ContainsGroupNodeOfName(name)) {
                newGroup = diagToCopyTo.GetGroupOfName(name, false);
            } else {
                newGroup = loadFlagOfType(new FlagDescription(name,
                    FlagType.AfterDate, firstForecastDate, "", new ModelMaker.Models.Project()), diagToCopyTo, flagsPath).Group;
                resetPeriodStartEnd(newGroup);
            }

            return newGroup;
        }

        private static IEquationNode loadLastActualsFlag(IProject diagToCopyTo,
            IEquationNode lastActualsDate, string flagsPath)
        {
            var nodeToReturn = loadFlagOfType(new FlagDescription(
                StandardNodeNames.StandardNameForNode(StandardNameEnum.LastActualsPeriod),
                FlagType.OnDate, lastActualsDate, "", new ModelMaker.Models.Project()), diagToCopyTo, flagsPath);
            resetPeriodStartEnd(nodeToReturn.Group);

            return nodeToReturn;
        }

        private static IEquationNode loadActualsFlag(IProject diagToCopyTo,
            IEquationNode lastActualsDate, string flagsPath)
        {
            var nodeToReturn = loadFlagOfType(new FlagDescription(
                StandardNodeNames.StandardNameForNode(StandardNameEnum.ActualsPeriod),
                FlagType.UntilDate, lastActualsDate, "", new ModelMaker.Models.Project()), diagToCopyTo, flagsPath);
            resetPeriodStartEnd(nodeToReturn.Group);
            return nodeToReturn;
        }
       
        /// <summary>
        /// Change the nodes that represent the period start and end to be the standard nodes from the 
        /// diagram into which the flag or escalation is pasted. This works because all of the netural 
        /// flag and escalation factor nodes use period standard nodes for the start and end dates.
        /// The formulae thus all refer to the dates explicitly. If there is no path to the standard node
        /// it means the whole node is not there, so we don't go to the trouble of constructing a path to
        /// it. The whole factor needs to be removed from the model.
        /// </summary>
        /// <param name="pGroup">The group that needs to be modified</param>
        private static void resetPeriodStartEnd(IGroupNode pGroup)
        {
            // A group with no parent or no children is left untouched, so its equations keep the
            // [PERIODSTART], [PERIODEND] and [TIME] placeholders.
            if (pGroup.Parent == null || !pGroup.HasChildren) { return; }

            foreach (var equation in pGroup.Children.OfType<IEquationNode>())
            {
                replaceTextInEquation(equation, "[PERIODSTART]", StandardNameEnum.ModelPeriodStart);
                replaceTextInEquation(equation, "[PERIODEND]", StandardNameEnum.ModelPeriodEnd);
                replaceTextInEquation(equation, "[TIME]", StandardNameEnum.PeriodNumber);
            }
        }

        private static void replaceTextInEquation(IEquationNode tNode, string textToFind,
            StandardNameEnum standardNameToReplaceWith)
        {
            var eqn = tNode.EquationOBXInternal;
            // Equations that are empty or lack the placeholder are skipped without any lookup.
            // This avoids a telemetry report for nodes that never refer to a period date.
            if (string.IsNullOrEmpty(eqn)) { return; }

            if (!eqn.Contains(textToFind)) { return;  }
            try
            {
                // The placeholder is replaced by the standard node found from the equation's
                // parent. If that lookup returns null, the resulting NullReferenceException is
                // reported to telemetry and the equation keeps the placeholder text.
                tNode.EquationOBXInternal = eqn.Replace(textToFind,
                    tNode.Parent.FindStandardNode(standardNameToReplaceWith, true, false).VarNameInEquationFormat);
            }
            catch (System.NullReferenceException e)
            {
                Telemetry.SubmitIssue("Could not find " + textToFind + " in the formula for " + tNode.Name);
                Telemetry.ReportException(e, false);
            }
        }

        /// <summary>
        /// Copy the flag into the correct group and rename all the nodes if necessary
        /// to ensure uniqueness and also the correct naming convention re internal use.
        /// <para>Append Flag to name of nodes where the user hasn't.</para>
        /// </summary>
        /// <param name="type">What kind of flag to load, including its formula.</param>
        /// <param name="diagToCopyTo">The diagram (project) to copy the flag into.</param>
        /// <param name="flagsPath">The path to all of the flag structures (golden copies).</param>
        /// <returns>The flag node in the new group.</returns>
        /// <exception cref="ArgumentNullException">If the description or the diagram is missing.</exception>
        /// <exception cref="ArgumentOutOfRangeException">Attempt to load a flag of unknown type.</exception>
        /// <exception cref="ArgumentException">In the event that one of the flag templates is damaged.</exception>
        /// <exception cref="NameExistsException">If the name of the new flag is already in use.</exception>
        /// <exception cref="InvalidOperationException">Unexpected error in Paste.</exception>
        private static IEquationNode loadFlagOfType(IFlagDescription type, IProject diagToCopyTo, string flagsPath)
        {
            if (type == null) { throw new ArgumentNullException(nameof(type)); }
            if (diagToCopyTo == null) { throw new ArgumentNullException(nameof(diagToCopyTo)); }

            var toPasteIn = diagToCopyTo;
            string pathAndFile = null;
            string nodeNameToChange = null;
            var newFlagGroupName = type.Name;
            string newFlagNodeName = "";
            IGroupNode flagGroup;

            IEquationNode newFlagHeadNode = null;
            string flagNodeName = null;

            // get the most up to date flag template
            switch (type.Type)
            {
                case FlagType.AfterDate:
                    pathAndFile = flagsPath + afterSpecifiedFlagFile;
                    break;
                case FlagType.UntilDate:
                    pathAndFile = flagsPath + untilSpecifiedFlagFile;
                    break;
                case FlagType.BetweenDate:
                    pathAndFile = flagsPath + betweenSpecifiedFlagFile;
                    break;
                case FlagType.OnDate:
                    pathAndFile = flagsPath + onSpecifiedFlagFile;
                    break;
                case FlagType.Periodic:
                    pathAndFile = flagsPath + periodicFlagFile;
                    break;
                default:
                    throw new ArgumentOutOfRangeException("unknown flag type");
            }

            IProject tempDiagram = null;
            try { tempDiagram = ModelMaker.Models.Project.Load(pathAndFile, false, false); }
            catch (System.Exception) { } // if it throws it is often because it can't solve due to the presence of a custom function in the model.
            if (tempDiagram == null) { throw new ArgumentException("The flag template at " + pathAndFile + " appears to be damaged. Please reinstall CalmeTo"); }
            // Linking to existing inputs rewrites the template's own date inputs to the user's
            // date nodes before any renaming. This has to happen while the template's original
            // names are still in place.
            if (type.LinkToExistingInputs)
            {
                linkTempDiagEquationsToExistingInputs(tempDiagram, type);
            }

            // Copy the flag into the correct group in the main diagram
            flagGroup = tempDiagram.Nodes.OfType<IGroupNode>().First();
            // UnusedGroupName makes the group name unique in the target model, so a clash on the
            // group name never throws. Only clashes on partial node names do.
            flagGroup.Name = diagToCopyTo.UnusedGroupName(AppendFlagIfNecessary(newFlagGroupName));

            var flagNodesInGroup = flagGroup.Children.OfType<IEquationNode>().ToList();
            foreach (var node in flagNodesInGroup)
            {    
                nodeNameToChange = node.Name;
                // The template node called "FLAG" (matched case-insensitively) becomes the head
                // node. It takes the "<name> flag" name and flag units, and its name is what the
                // result lookup at the end relies on.
                if (nodeNameToChange.ToUpper() == "FLAG")
                {   // this is the node that everything will rely upon to be made into a factor
                    node.Units = new Unit("flag");
                    newFlagHeadNode = node;
                    newFlagNodeName = AppendFlagIfNecessary(newFlagGroupName);
                    newFlagHeadNode.Name = newFlagNodeName;
                }
                else
                {   // need to rename the partial nodes inside the new group (only flag things) to be unique
                    // Other template nodes are renamed to "<group name> <template node name>". A
                    // name already used in the target throws NameExistsException, and the partly
                    // renamed template is then discarded.
                    flagNodeName = newFlagGroupName + " " + nodeNameToChange; // naming convention for partials of flags
                    if (diagToCopyTo.FindNodesByName(flagNodeName, false).Any())
                    {
                        throw new NameExistsException("There is already a calculation called " + flagNodeName + " in the model.");
                    }
                    // change node name
                    node.Name = flagNodeName;
                    // change all uses in tempDiagram so that nodes refer to them correctly
                    foreach (var eqNode in flagNodesInGroup)
                    {
                        if (eqNode.EquationOBXInternal != null)
                        {
                            // References are rewritten in the internal variable format, so only
                            // whole variable references change and not arbitrary substrings of
                            // other names.
                            eqNode.EquationOBXInternal = eqNode.EquationOBXInternal
                                .Replace(VariableNode.varNameInternalFormat(nodeNameToChange),
                                VariableNode.varNameInternalFormat(flagNodeName));
                        }
                    }
                }
            } // end of rename loop

            // after renames, deal with standard nodes
            toPasteIn.Selection.DeselectAllItems(); // so that the next line works
            // Every link in the template is selected so that links are carried over by the paste.
            tempDiagram.SelectAllLinks(true); // to make sure we don't get any links between standard nodes in things we paste in.
            foreach (var group in tempDiagram.Nodes.OfType<IGroupNode>())
            {
                // Unallocated and inputs groups are excluded from the paste. Only the flag's own
                // group goes across.
                group.Selected = !group.IsUnallocatedGroup && !group.IsInputsGroup;
            }
            type.FactorNode = newFlagHeadNode;
            // before setting the parent diag's selection, remove the flag if it is there already, but doesn't have an equation
            // this might occur because the user had a bool named xxx flag in a model,
            // with no eqn, and we are now wanting to make one of equations called xxx,
            // but it is being prevented with its leaving both because the bool with no
            // eqn needed to stay, being part of something else.
            var defunctFlags = toPasteIn.EquationNodes()
                .Where(x => x.Name == newFlagNodeName && string.IsNullOrEmpty(x.EquationOBXInternal))
                .SingleOrDefault();
            if (defunctFlags != null)
            {
                toPasteIn.RemoveNode(defunctFlags, true, true);
            }

            // Template nodes whose names already exist in the model are dropped and the rest are
            // selected, so the model's existing nodes are never overwritten.
            deleteDuplicatesSelectOthers(diagToCopyTo, tempDiagram.EquationNodes());

            // Unique IDs are reset after all renames and before the copy, so the pasted nodes get
            // IDs that differ from any earlier paste of the same template.
            foreach (var tNode in tempDiagram.EquationNodes()) { tNode.ResetUniqueID();  }
            var toPaste = toPasteIn.PasteSelection(tempDiagram.CopySelection());
            // A null paste result is treated as an unexpected failure.
            if (toPaste == null) { throw new InvalidOperationException(); }

            // after paste from ancilliary model into new "home" model
            // force update of equation nodes, new model will have no calc order, or the HomeFlagGroup, or correct standard nodes.
            forceUpdateEqns(toPasteIn.EquationNodes().ToList(), toPasteIn.UnallocatedGroup);

            // set parameters on the group that is in the selection after a paste
            flagGroup = toPasteIn.Selection.OfType<IGroupNode>().First();
            flagGroup.Visible = true;
            flagGroup.Foldable = true;
            flagGroup.Folded = false;
            foreach (Node listItem in flagGroup.Children)
            {
                listItem.Visible = true;
            }
            flagGroup.IsFlag = true;

            // The head node is looked up by its new name. The result is null if the template had
            // no "FLAG" node, because newFlagNodeName then stays empty.
            var resultNode = flagGroup.Children.OfType<IEquationNode>().Where(x => x.Name == newFlagNodeName).FirstOrDefault();
            return resultNode;
        }

        private static void linkTempDiagEquationsToExistingInputs(IProject tempDiagram, IFlagDescription type)
        {
            // PauseUpdates is switched on for the duration of the edits and restored in the
            // finally block, including when a description type is unknown.
            var oldPause = UIGlobals.PauseUpdates;
            try
            {
                UIGlobals.PauseUpdates = true;
                switch (type.Type)
                {
                    case FlagType.AfterDate:
                    case FlagType.UntilDate:
                    case FlagType.OnDate:
                    case FlagType.Periodic:
                        // The first template equation whose name ends in "DATE" (case-insensitive)
                        // is taken as the single date input. The template must contain such a
                        // node, because its Name is read next.
                        var nodeToRemove = SingleDateInput(tempDiagram);
                        var nodeToRemoveName = nodeToRemove.Name;
                        var mainGroup = tempDiagram.Nodes.OfType<IGroupNode>().ToList().First();
                        // Periodic flags remove their date input but do not redirect references to
                        // it to FirstInputDate.
                        if (type.Type != FlagType.Periodic)
                        {
                            foreach (var eqn in mainGroup.Children.OfType<IEquationNode>().ToList())
                            {
                                if (!string.IsNullOrEmpty(eqn.EquationOBXInternal))
                                {
                                    eqn.EquationOBXInternal = eqn.EquationOBXInternal
                                        .Replace(VariableNode.varNameInternalFormat(nodeToRemoveName),
                                        VariableNode.varNameInternalFormat(type.FirstInputDate.Name));
                                }
                            }
                        }
                        if (nodeToRemove.Group != null)
                        {
                            nodeToRemove.Group.RemoveChild(nodeToRemove);
                        }   
                        // The input node is removed from both its group and the diagram's node
                        // list, so it is neither pasted nor left as an orphan.
                        tempDiagram.Nodes.Remove(nodeToRemove);                        
                        break;
                    case FlagType.BetweenDate:
                        // Between flags use the StartDate standard node as the start input, and
                        // the only node whose name ends in "END DATE" as the end input.
                        // EndDateInput returns null when there are zero or several such nodes.
                        var StartNodeToRemove = StartDateInput(tempDiagram);
                        var EndNodeToRemove = EndDateInput(tempDiagram);
                        foreach (var eqn in tempDiagram.Nodes.OfType<IGroupNode>().ToList().First().Children.OfType<IEquationNode>().ToList())
                        {
                            if (!string.IsNullOrEmpty(eqn.EquationOBXInternal))
                            {
                                eqn.EquationOBXInternal = eqn.EquationOBXInternal
                                    .Replace(VariableNode.varNameInternalFormat(StartNodeToRemove.Name),
                                    VariableNode.varNameInternalFormat(type.FirstInputDate.Name));
                                // The end-date replacement runs on the result of the start-date
                                // replacement, so both rewrites apply to the same equation.
                                eqn.EquationOBXInternal = eqn.EquationOBXInternal
                                    .Replace(VariableNode.varNameInternalFormat(EndNodeToRemove.Name),
                                    VariableNode.varNameInternalFormat(type.SecondInputDate.Name));
                            }
                        }
                        if (StartNodeToRemove.Group != null)
                        {
                            StartNodeToRemove.Group.RemoveChild(StartNodeToRemove);
                        }
                        tempDiagram.Nodes.Remove(StartNodeToRemove);
                        if (EndNodeToRemove.Group != null)
                        {
                            EndNodeToRemove.Group.RemoveChild(EndNodeToRemove);
                        }
                        tempDiagram.Nodes.Remove(EndNodeToRemove);
                        break;
                    default:
                        throw new InvalidOperationException("Could not process a description of type " + type.Type.ToString());
                }
            }
            finally
            {
                UIGlobals.PauseUpdates = oldPause;
            }
        }
        private static void forceUpdateEqns(List<IEquationNode> tNodes, IGroupNode unallocGroup)
        {
            foreach (var tNode in tNodes)
            {
                if (tNode.Group == null)
                {
                    tNode.Group = unallocGroup;
                }
                DiagramValidator.EquationConsistentWithDiagram(tNode);
            }
        }

        private static IEquationNode SingleDateInput(IProject diag)
        {
            var eqns = diag.EquationNodes();
            // The match is case-insensitive, so "Start date" and "END DATE" both qualify. Template
            // order decides which node is picked when several match.
            return eqns.Where(x => x.Name.ToUpperInvariant().EndsWith("DATE")).FirstOrDefault();
        }
        private static IEquationNode StartDateInput(IProject diag)
        {
            return diag.FindStandardNode(StandardNameEnum.StartDate, true, false);
        }

        internal static string AppendFlagIfNecessary(string nodeName)
        {
            // The suffix check is case-insensitive and needs a leading space. For example, "Capex
            // Flag" is kept, while "Capexflag" becomes "Capexflag flag".
            if (nodeName.ToUpperInvariant().EndsWith(" FLAG")) { return nodeName; }

            return nodeName + " flag";
        }

        private static IEquationNode EndDateInput(IProject diag)
        {
            var eqns = diag.EquationNodes();
            var matches =  eqns.Where(x => x.Name.ToUpperInvariant().EndsWith("END DATE"));

            if (matches.Count() == 1) { return matches.First(); }
            else return null;
        }

        /// <summary>
        /// A discount factor is a specific kind of flag
        /// </summary>
        /// <param name="type">Specifics on what we want to load</param>
        /// <param name="diagToCopyTo">the main model</param>
        /// <param name="flagsPath">location of flag templates</param>
        /// <returns>The head node of the factor in the main model</returns>
        private static IGroupNode loadDiscountOfType(IDiscountDescription type, IProject diagToCopyTo, string flagsPath)
        {
            string pathAndFile = null;
            SelectionCopy toPaste = null;
            string nodeNameToChange = null;
            var newFactorGroupName = type.Name;
            IGroupNode factorGroup;
            string newFactorNodeName;

            // get the most up to date discount template
            pathAndFile = flagsPath + discountFile;

            IProject tempDiagram = ModelMaker.Models.Project.Load(pathAndFile, false, false);
            if (tempDiagram == null) { throw new ArgumentException("The discount template at " + pathAndFile + " appears to be damaged. Please reinstall CalmeTo"); }

            // change the three potential inputs for the discount group
            var baseDateInput = nodeOfName(tempDiagram, "%1 Date to discount to");
            var discountRateInput = nodeOfName(tempDiagram, "%1 Discount rate per year");
            var basisInput = nodeOfName(tempDiagram, "Period basis %1");

            // change the output
            var newNode = nodeOfName(tempDiagram, "Discount factor %1");
            newNode.Units = new Unit("discount");

            // Dates are written as whole serial day numbers, as produced by excelDateNumber.
            if (baseDateInput != null) { baseDateInput.EquationOBXInternal = excelDateNumber(type.BaseDate); }
            // The percent format multiplies by 100 and keeps any fractional percent. For example, 0.07
            // gives "7%", and 0.075 gives "7.5%".
            if (discountRateInput != null) { discountRateInput.EquationOBXInternal = (type.DiscountRate.ToString("0.##########%", System.Globalization.CultureInfo.InvariantCulture)); }
            if (basisInput != null)
            {
                // Basis codes: Start and End give 0, Mid gives -1, EndExtra gives 1. Any other
                // value throws.
                switch (type.Basis)
                {
                    case PeriodBasis.BasisStart:
                        basisInput.EquationOBXInternal = "0";
                        break;
                    case PeriodBasis.BasisMid:
                        basisInput.EquationOBXInternal = "-1";
                        break;
                    case PeriodBasis.BasisEnd:
                        basisInput.EquationOBXInternal = "0";
                        break;
                    case PeriodBasis.BasisFlexible:
                        basisInput.EquationOBXInternal = "1";
                        break;
                    default:
                        throw new NotImplementedException("LoadDiscountOfType");
                }
            }
            // the group that is the factor
            factorGroup = tempDiagram.Nodes.OfType<IGroupNode>().First();
            var proposedNewName = newFactorGroupName + " discount";
            // Unlike flags, a clash on the "<name> discount" group name throws instead of picking
            // an unused name.
            if (diagToCopyTo.ContainsGroupNodeOfName(proposedNewName))
            {
                throw new NameExistsException("The model already contains " + proposedNewName);
            }
            factorGroup.Name = proposedNewName;

            var eqnsInDiscountGroup = factorGroup.Children.OfType<IEquationNode>();
            foreach (var node in eqnsInDiscountGroup.ToList())
            {
                nodeNameToChange = node.Name;
                if (nodeNameToChange.Contains("%1"))
                { // need to rename all the nodes inside the new group (only those that have the name keyword in them) to be unique
                    newFactorNodeName = node.Name.Replace("%1", newFactorGroupName);
                    if (diagToCopyTo.FindNodesByName(newFactorNodeName, false).Any())
                    {
                        throw new NameExistsException("The model already contains " + newFactorNodeName);
                    }
                    node.Name = newFactorNodeName;
                    // also change all uses further downstream in diagram
                    foreach (var eqNode in eqnsInDiscountGroup.ToList())
                    {
                        // This is a plain substring replace, so any equation text containing the
                        // old name changes, not just whole references. A null equation stays null.
                        eqNode.EquationOBXInternal = eqNode.EquationOBXInternal?.Replace(nodeNameToChange, newFactorNodeName);
                    }
                }
            } // For each node in group name changing loop

            // after renames, deal with standard nodes
            diagToCopyTo.Selection.DeselectAllItems(); // so that the next line works
            // This must run before the groups are selected and copied, so the template's StartDate
            // standard node takes the model's name and is left out of the paste.
            linkStandardNodesOnFlagToDiagram(diagToCopyTo, tempDiagram, StandardNameEnum.StartDate);

            foreach (var group in tempDiagram.Nodes.OfType<IGroupNode>())
            {
                group.Selected = !group.IsUnallocatedGroup && !group.IsInputsGroup;
            }
            deleteDuplicatesSelectOthers(diagToCopyTo, tempDiagram.EquationNodes());
            tempDiagram.SelectAllLinks(true);
            foreach (var tNode in tempDiagram.EquationNodes()) { tNode.ResetUniqueID(); }

            // Standard nodes and any node named like the StartDate standard node are detached from
            // their groups before copying. The pasted group then refers to the model's own start
            // date.
            moveStartDateOut(tempDiagram);

            toPaste = tempDiagram.CopySelection();
            // copy the flag in the model
            if (diagToCopyTo.PasteSelection(toPaste) == null)
            {
                throw new InvalidOperationException();
            }

            // set the factor node of the description to the head node in the model
            type.FactorNode = nodeOfName(diagToCopyTo, newNode.Name.ToUpper());

            // for calcedorder and standardpaths
            forceUpdateEqns(diagToCopyTo.EquationNodes().ToList(), diagToCopyTo.UnallocatedGroup);

            factorGroup = diagToCopyTo.Selection.OfType<IGroupNode>().First();
            factorGroup.Visible = true;
            factorGroup.Foldable = true;
            // Discount groups are pasted folded, while flag and escalation groups are pasted
            // unfolded.
            factorGroup.Folded = true;
            foreach (Node listItem in factorGroup.Children)
            {
                listItem.Visible = true;
            }
            factorGroup.IsFlag = true;
            return factorGroup;
        }
        private static void moveStartDateOut(IProject tempDiagram)
        {
            var nameBuilder = StandardNodeNames.StandardNameForNode(StandardNameEnum.StartDate);
            foreach (var decision in tempDiagram.Nodes.OfType<IGroupNode>())
            {
                if (decision.HasChildren)
                {
                    foreach (var child in decision.Children.OfType<IEquationNode>().ToList())
                    {
                        if (child.IsStandardNode || child.Name == nameBuilder)
                        {
                            decision.Children.Remove(child);
                        }
                    }
                }
            }
        }
        private static void linkStandardNodesOnFlagToDiagram(IProject diagToCopyTo,
            IProject flagDiagram, StandardNameEnum standardNodeToRemove)
        {
            var equationDiagStdNode = diagToCopyTo.FindStandardNode(standardNodeToRemove, true, false);
            // This runs only when the model already has the standard node. The template copy is
            // then renamed to the model's name and removed, because paste would not replace an
            // existing node.
            if (equationDiagStdNode != null)
            {   // if the diagram already has the standard node, we need to remove the one in the copy (paste) and rename
                // the new standard node with the name of the one in the diagram
                // if the diag has no equivalent of the standard node, this judo is not required
                var flagDiagHad = flagDiagram.FindStandardNode(standardNodeToRemove, true, false);
                if (flagDiagHad != null)
                {   // the flag diagram had the standard node
                    flagDiagHad.Name = equationDiagStdNode.Name;
                    // unless it is deleted in the diagram, paste won't replace it.
                    flagDiagram.Nodes.Remove(flagDiagHad);
                }
                // else no problem, because because the standard node already exists in the diagram
            }
        }
        private static IGroupNode loadEscalationOfType(IEscalationDescription type,
            IProject diagToCopyTo, string flagsPath)
        {
            if (type == null) { throw new ArgumentNullException(nameof(type)); }
            if (diagToCopyTo == null) { throw new ArgumentNullException(nameof(diagToCopyTo)); }

            var newEscalationName = type.Name;

            // The template is chosen by the period options: mid and start give one file, mid only
            // gives another, and no mid gives the start-period file whatever AllowStartPeriod
            // says.
            var escalationTemplateFile = getEscalationTemplateFileName(type, flagsPath);

            IProject tempDiagram = ModelMaker.Models.Project.Load(escalationTemplateFile, false, false); // template

            if (tempDiagram == null)
            {
                throw new ArgumentException("The indexation template at " + escalationTemplateFile + " appears to be damaged. Please reinstall CalmeTo");
            }

            // A missing indexation factor node is only reported to telemetry. It must exist,
            // though, because its Name is read after the paste.
            var newEscalationNode = setEscalationNodeValues(type, tempDiagram, escalationTemplateFile);
            var newEscalationGroup = tempDiagram.Nodes.OfType<IGroupNode>().First();
            var proposedNewEscalationName = newEscalationName + " index";

            if (diagToCopyTo.ContainsGroupNodeOfName(proposedNewEscalationName))
            {
                throw new NameExistsException(proposedNewEscalationName);
            }
            newEscalationGroup.Name = proposedNewEscalationName;

            // need to rename all the nodes to personalise the escalation (also rename all the internal references ahead of time)
            // we don't worry about collisions because we make sure that they can't collide, not allowing use of
            // names that already exist in the model
            replacePlaceholderTextInNamesWithDesiredValue(newEscalationGroup, newEscalationName);

            // for standard node removal
            if (diagToCopyTo.Selection != null)
            {
                // The selection is cleared so that the paste selects only the new escalation.
                diagToCopyTo.Selection.Clear(); // empty selection to start so only things selected by the following steps end up selected
            }

            copyAllVarsAndLinksToNewModel(diagToCopyTo, tempDiagram);
            // The copy and paste happen inside this call, after the ID reset.
            randomiseIDs(diagToCopyTo, tempDiagram);

            // set the factor node of the description to the head node in the model
            type.FactorNode = nodeOfName(diagToCopyTo, newEscalationNode.Name.ToUpper());

            forceUpdateEqns(diagToCopyTo.EquationNodes().ToList(), diagToCopyTo.UnallocatedGroup);

            return showEscalationNodeAndAllChildren(diagToCopyTo);
        }
        private static IEquationNode setEscalationNodeValues(IEscalationDescription type,
            IProject tempDiagram, string escalationTemplateFile)
        {
            var baseDateInput = nodeOfName(tempDiagram, "%1 Base Date".ToUpper());
            var escalationStartDateInput = nodeOfName(tempDiagram, "First %1 Escalation Date".ToUpper());
            var escalationRateInput = nodeOfName(tempDiagram, "Annual %1 Escalation Rate".ToUpper());
            var escalationFreqInput = nodeOfName(tempDiagram, "%1 Escalation Frequency".ToUpper());
            var newEscalationNode = nodeOfName(tempDiagram, "%1 Escalation indexation factor".ToUpper());
            if (newEscalationNode == null)
            {
                Telemetry.SubmitIssue("Could not find the factor node in this file: " + escalationTemplateFile);
            }
            else
            {
                newEscalationNode.Units = new Unit("index");
            }
            // either of these could be null as the flags vary with what kind of escalation is requested
            if (baseDateInput != null) { baseDateInput.EquationOBXInternal = excelDateNumber(type.BaseDate); }
            if (escalationStartDateInput != null) { escalationStartDateInput.EquationOBXInternal = excelDateNumber(type.FirstEscalationDate); }
            if (escalationRateInput != null) { escalationRateInput.EquationOBXInternal = (type.EscalationRate.ToString("0.##########%", System.Globalization.CultureInfo.InvariantCulture)); }
            if (escalationFreqInput != null)
            {
                if (type.EscalationFrequency == null)
                {
                    // A missing frequency is written as 1, the same as yearly. The frequency is the
                    // number of escalations a year: year 1, half-year 2, quarter 4, month 12. Any
                    // other value throws.
                    escalationFreqInput.EquationOBXInternal = "1";
                }
                else
                {
                    switch (type.EscalationFrequency)
                    {
                        case timeStep.Year:
                            escalationFreqInput.EquationOBXInternal = "1";
                            break;
                        case timeStep.Quarter:
                            escalationFreqInput.EquationOBXInternal = "4";
                            break;
                        case timeStep.SemiAnnual:
                            escalationFreqInput.EquationOBXInternal = "2";
                            break;
                        case timeStep.Month:
                            escalationFreqInput.EquationOBXInternal = "12";
                            break;
                        default:
                            throw new NotImplementedException("LoadEscalationOfType");
                    }
                }
            }
            return newEscalationNode;
        }
        private static IGroupNode showEscalationNodeAndAllChildren(IProject diagToCopyTo)
        {
            // With no selection, null is returned and reported to telemetry instead of a group.
            if (diagToCopyTo.Selection == null)
            {
                Telemetry.SubmitIssue("Nothing selected");
                return null;
            }
            var pasted = diagToCopyTo.Selection.OfType<IGroupNode>().First();
            pasted.Visible = true;
            pasted.Foldable = true;
            pasted.Folded = false;
            foreach (Node listItem in pasted.Children)
            {
                listItem.Visible = true;
            }
            pasted.IsFlag = true;

            return pasted;
        }
        private static void randomiseIDs(IProject diagToCopyTo, IProject tempDiagram)
        {
            // after all the renaming required for no collisions, we need to forcibly change the internal
            // id for each node copied. This must be done after all rename calls have been made.
            foreach (var tNode in tempDiagram.EquationNodes()) { tNode.ResetUniqueID(); }
            var toPaste = tempDiagram.CopySelection();
            // copy the flag in the model
            if (diagToCopyTo.PasteSelection(toPaste) == null)
            {
                throw new InvalidOperationException();
            }
        }
        private static void copyAllVarsAndLinksToNewModel(IProject diagToCopyTo, IProject tempDiagram)
        {
            // use the main diagram's version of standard nodes
            linkStandardNodesOnFlagToDiagram(diagToCopyTo, tempDiagram, StandardNameEnum.StartDate);

            foreach (var group in tempDiagram.Nodes.OfType<IGroupNode>())
            {
                group.Selected = !group.IsUnallocatedGroup && !group.IsInputsGroup;
            }
            deleteDuplicatesSelectOthers(diagToCopyTo, tempDiagram.EquationNodes());
            tempDiagram.SelectAllLinks(true);
        }
        private static void replacePlaceholderTextInNamesWithDesiredValue(IGroupNode newEscalationGroup, string escalationName)
        {
            var oldPause = UIGlobals.PauseUpdates;
            try
            {
                UIGlobals.PauseUpdates = true;
                var childrendTemplate = newEscalationGroup.Children;
                if (childrendTemplate == null)
                {
                    Telemetry.SubmitIssue("Nothing in the escalation group");
                    // Returning here still runs the finally block, so PauseUpdates is restored.
                    return;
                }
                var nodes = newEscalationGroup.Children.OfType<IEquationNode>().ToList();
                foreach (var node in nodes)
                {
                    var oldName = node.Name;
                    if (oldName.Contains("%1"))
                    { // need to rename all the nodes inside the new group (only those that have the name keyword in them) to be unique
                        var newName = node.Name.Replace("%1", escalationName);
                        node.Name = newName;
                        // also change all uses further downstream in diagram
                        foreach (var eqNode in nodes)
                        {
                            if (eqNode.EquationOBXInternal != null)
                            {
                                // A plain substring replace: any equation text containing oldName
                                // is changed.
                                eqNode.EquationOBXInternal = eqNode.EquationOBXInternal.Replace(oldName, newName);
                            }
                        }
                    }
                }
            }
            finally
            {
                UIGlobals.PauseUpdates = oldPause;
            }
            
        }
        private static string getEscalationTemplateFileName(IEscalationDescription type, string flagsPath)
        {
            if (type.AllowMidPeriod)
            {
                if (type.AllowStartPeriod)
                {
                    return flagsPath + escalationStartOrMidFile;
                }
                else
                {
                    return flagsPath + escalationMidFile;
                }
            }
            else
            {
                return flagsPath + escalationStartFile;
            }

        }
        private static void deleteDuplicatesSelectOthers(IProject diagToCopyTo, IEnumerable<IEquationNode> nodes)
        {
            // after copying from a smaller diag into a larger diag and selecting the new things, changes
            // can be lost pasting equations with the same name.
            var alreadyInModel = new List<IEquationNode>();
            foreach (var tNode in nodes)
            {
                // Null names are compared as empty, so a nameless template node counts as a
                // duplicate of any nameless model node.
                if (diagToCopyTo.Nodes.Where(x => (x.Name ?? "") == (tNode.Name ?? "")).Any())
                { // there is already a node with this name in the diagram, and we don't want to overwrite the original!
                    alreadyInModel.Add(tNode);
                }
                else
                {
                    tNode.Selected = true;
                }
            }
            // delete duplicates so they can't overwrite
            var temp = nodes.First().Parent;
            foreach (IEquationNode rmNode in alreadyInModel)
            {
                temp.Nodes.Remove(rmNode);
                // Each duplicate is removed from both the node list and its group, so neither copy
                // is pasted.
                rmNode.Group.RemoveChild(rmNode);
            }
            alreadyInModel = null;
        }

        private static string excelDateNumber(DateTime dateToConvert)
        {
            // The OLE Automation date is truncated to whole days, so the time of day is dropped.
            // For example, 1 January 2020 at 18:00 gives "43831".
            return Convert.ToString((int)dateToConvert.ToOADate());
        }
        private static IEquationNode nodeOfName(IProject diag, string name)
        {
            var eqns = diag.FindEqnNodeByName(name, false);
            return eqns;
        }
    }

}
