/*
 * Merges a component project, loaded from a file or passed in directly, into an existing project.
 * completeMergeDiagrams runs the fixed sequence. It rejects imports that have top-level
 * Unallocated or Inputs groups, fills %%...%% placeholders, substitutes the default unit, and
 * remaps shared dimensions. It then matches imported equation nodes against the original by name
 * or description, optionally through a merge dialog, and merges same-named nodes by rule. Finally
 * it copies what remains and pastes it into the original, restores merged originals to their
 * recorded groups, validates, and raises NodesMerged. _nodesMerged is reset per merge, while
 * _importedWithNoDependents keeps growing on the same instance.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Threading;
using System.Diagnostics;
using System.Collections.ObjectModel;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic.FileIO;
using FenbeRo;
using ModelMaker.Models;
using UINext;
using UINext.Helpers;
using UINext.ViewModels;
using UINext.Services;
using ModelMaker.Commands;
using ModelMaker.Undo;
using Newtonsoft.Json;

namespace ModelMaker
{
	/// <summary>
	/// Instance state is limited to the two result lists and the two events, so one Importer should
	/// not run merges concurrently.
	/// </summary>
	public class Importer : IImporter
	{
		/// <summary>
		/// Key under which a caller's replacement dictionary supplies the component's own name; its
		/// value seeds the generated driver node name when a replacement answer spans several
		/// lines.
		/// </summary>
		private const string namePercentTextToReplace = "%%name%%";

		/// <summary>
		/// Throws on a null project. A null group name compares as the empty string, so it never
		/// matches either reserved name.
		/// </summary>
		public static bool HasUnallocAndInputs(IProject diag)
		{
			if (diag == null)
			{
				throw new ArgumentNullException(nameof(diag));
			}
			// In C# `|` binds tighter than `&&`, so this reads IsTopLevelNode && (Unallocated |
			// Inputs): a nested group with either name does not count.
			return diag.Nodes!.OfType<IGroupNode>().Where((x) => (x.IsTopLevelNode && (x.Name ?? "") == "Unallocated" | (x.Name ?? "") == "Inputs")).Any();
		}

		/// <summary>
		/// Fills every %%token%% found in node names and units, taking each value from
		/// replacementText or, failing that, by prompting the user. Replacement touches group and
		/// equation names, every equation's units, and every equation's text. It returns false only
		/// when alerts are suppressed and no dictionary entries exist. In that case nothing is
		/// changed, and the caller ignores the result.
		/// </summary>
		private static bool replacePercentText(IProject diag, Dictionary<string, string>? replacementText)
		{
			// With alerts suppressed the user cannot be prompted, so an empty or missing
			// dictionary leaves nothing to replace.
			if (UIGlobals.SuppressAlerts)
			{
				if (replacementText == null || !replacementText.Any())
				{
					return false;
				}
			}
			// Tokens are deduplicated, so a placeholder that appears in several names is asked for
			// only once.
			IEnumerable<ReplacePairs> textToReplace = findStringsToReplace(diag);
			foreach (ReplacePairs x in textToReplace)
			{
				string valToReplace = x.TextToReplace;
				string howToReplace = "";
				if (replacementText!=null && replacementText.ContainsKey(valToReplace))
				{
					howToReplace = replacementText[valToReplace];
				}
				else if (!UIGlobals.SuppressAlerts)
				{
					howToReplace = Messaging.ShowInput("What text should be used for '" + x.FriendlyText + "' in this component?", "", null, null, "");
				}
				// An empty answer, whether cancelled or blank, leaves that token's text untouched
				// everywhere.
				if (!String.IsNullOrEmpty(howToReplace))
				{
						string[]? driverNameArr = null;
						// A multi-line answer becomes a driver. For example, answer "A\nB" with
						// %%name%% mapped to "Pump" gives driverNameArr ["A","B"], and the token
						// is replaced by "Pump driver", or "Pump driver 1" if that name is taken.
						if(howToReplace.Contains("\n") && replacementText!.ContainsKey(Importer.namePercentTextToReplace))
						{
							driverNameArr = howToReplace.Split(new string[]{"\n"},StringSplitOptions.RemoveEmptyEntries); // need to avoid reference to namePercentTextToReplace from within Selection Group
							howToReplace = getUniqueDriverName(diag,replacementText[Importer.namePercentTextToReplace]);
						}
					// Iterates over a snapshot because applyChangeText may remove an equation node
					// from diag.Nodes when its new name collides.
					foreach (INode nodeToModify in diag.Nodes!.ToList())
					{
						if (nodeToModify.Name.Contains(valToReplace))
						{
							IGroupNode? groupNode = nodeToModify as IGroupNode;
							if (groupNode == null)
							{
								IEquationNode? eqnNode = nodeToModify as IEquationNode;
								if (eqnNode != null)
								{
									applyChangeText(eqnNode, valToReplace, howToReplace);
								}
							}
							else
							{
								// Group names are shortened only when the layout puts groups on
								// separate sheets.
								applyChangeText(groupNode, valToReplace, howToReplace, ModelMakerOptions.Instance.CalcSheetLayout != LayoutOption.OneSheet);
							}
						}
						// This runs for every equation node, not just those whose name contained
						// the token. For nodes already renamed above it normally finds nothing
						// left to change.
						if (nodeToModify is IEquationNode eqnNodeForUnits)
						{
							if (eqnNodeForUnits.HasUnits)
							{
								string existing = eqnNodeForUnits.Units!.ExternalRepresentation;
								string units = existing.Replace(valToReplace, howToReplace);
								if (existing != units)
								{
									eqnNodeForUnits.Units = new Unit(units);
								}
							}
						}
					}
					// Equation text is rewritten after the names so that references like [%%x%%
					// cost] still point at the renamed nodes.
					List<IEquationNode> allEqnNodes = diag.EquationNodes().ToList();
					foreach (IEquationNode eqn in allEqnNodes)
						{
							string x1 = eqn.EquationOBXInternal!;
							if (!String.IsNullOrEmpty(x1))
							{
								if (x1.Contains(valToReplace))
								{
									eqn.EquationOBXInternal = x1.Replace(valToReplace, howToReplace);
								}
							}
						}
						// The driver's equation is set to the sum of the answer lines, giving "[A]
						// + [B]" in the example above. This happens only if a node with the
						// generated driver name exists.
						if(driverNameArr!=null)
						{
							IEquationNode? driverNode = diag.FindEqnNodeByName(howToReplace);
							if (driverNode!=null)
							{
								driverNode.EquationOBXInternal = "["+String.Join("] + [",driverNameArr)+"]";
							}
						}
				}
			}
			// This runs even when no tokens were found, so every equation in the imported project
			// is rechecked once.
			List<IEquationNode> updatedEqnNodes = diag.EquationNodes().ToList();
			foreach(IEquationNode updatedEqn in updatedEqnNodes)
			{
				DiagramValidator.EquationConsistentWithDiagram(updatedEqn); // reset redundant links if any
			}
			return true;
		}

		/// <summary>
		/// Tries "&lt;text&gt; driver", then "&lt;text&gt; driver 1", "&lt;text&gt; driver 2" and
		/// so on, until no equation node has that name.
		/// </summary>
		private static string getUniqueDriverName(IProject diag, string friendlyText)
		{
			int counter = 0;
			string proposedName = friendlyText+" driver";
			if(diag.FindEqnNodeByName(proposedName) == null)
			{
				return proposedName;
			}
			do
			{
				counter = counter + 1;
				proposedName = friendlyText+" driver "+counter;
			} while (diag.FindEqnNodeByName(proposedName) != null);
			return proposedName;
		}

		/// <summary>
		/// Names shorter than 31 characters pass through unchanged; longer ones are cut to 29. So a
		/// 30-character name stays as it is, while a 31-character name becomes 29 characters.
		/// </summary>
		private static string ensureShortEnoughForSheetName(string baseName)
		{
			const int desiredMaxLength = 31;
			if (baseName.Length < desiredMaxLength)
			{
				return baseName;
			}
			return baseName.Substring(0, desiredMaxLength-2);
		}

		/// <summary>
		/// Renames a group. If a sibling group (under the same parent group, or among the top-level
		/// groups) already has the resulting name, ignoring case, the project's UnusedGroupName
		/// supplies an alternative.
		/// </summary>
		private static void applyChangeText(IGroupNode asGroup, string textToReplace, string replaceTextThisString, bool forceGroupNamesToBeShortEnoughForTabs)
		{
			IProject diag = asGroup.Parent!;
			string newName = asGroup.Name.Replace(textToReplace, replaceTextThisString);
			if (forceGroupNamesToBeShortEnoughForTabs)
			{
				newName = ensureShortEnoughForSheetName(newName);
			}
			IEnumerable<IGroupNode> childGroups = asGroup.Group == null ? diag.TopLevelGroups!: asGroup.Group.Children.OfType<IGroupNode>();
			if (childGroups.Where((x) => x.Name.Equals(newName, StringComparison.OrdinalIgnoreCase)).Any())
			{
				newName = diag.UnusedGroupName(newName);
			}
			asGroup.Name = newName;
		}

		/// <summary>
		/// Renames an equation node. If another node already has the new name, this node is removed
		/// from the project instead, leaving the existing node as the single item. The units are
		/// still rewritten on the node either way.
		/// </summary>
		private static void applyChangeText(IEquationNode asEqn, string textToReplace, string replaceTextThisString)
		{
			IProject diag = asEqn.Parent!;
			string newName = asEqn.Name.Replace(textToReplace, replaceTextThisString);
			if (diag.FindEqnNodeByName(newName) == null)
			{
				asEqn.Name = newName;
			}
			else
			{
				diag.RemoveNode(asEqn, true, true);
			}
			if (asEqn.HasUnits)
			{
					string existing = asEqn.Units!.ExternalRepresentation;
					string units = existing.Replace(textToReplace, replaceTextThisString);
					if (existing != units)
					{
						asEqn.Units = new Unit(units);
					}
			}
		}

		/// <summary>
		/// Pairs a raw token such as "%%name%%" with its prompt text "name". Equality compares both
		/// fields, so Distinct in findStringsToReplace collapses repeated tokens.
		/// </summary>
		private class ReplacePairs
		{
			internal readonly string TextToReplace;
			internal readonly string FriendlyText;

			internal ReplacePairs(string TextToReplace, string FriendlyText)
			{
				this.TextToReplace = TextToReplace;
				this.FriendlyText = FriendlyText;
			}

			public override bool Equals(object obj)
			{
				ReplacePairs? otherItem = obj as ReplacePairs;
				if (obj == null)
				{
					return false;
				}

				return (this.TextToReplace == otherItem!.TextToReplace & this.FriendlyText == otherItem!.FriendlyText);
			}

			/// <summary>
			/// OR-combining the two hashes keeps equal pairs on equal hash codes, which is all
			/// Distinct needs.
			/// </summary>
			public override int GetHashCode()
			{
				return this.TextToReplace.GetHashCode() | this.FriendlyText.GetHashCode();
			}
		}

		/// <summary>
		/// Each match needs at least one non-% character between the double percents, so "%%%%" is
		/// not a token. For example, "Cost of %%name%% in %%region%%" yields ("%%name%%","name")
		/// and ("%%region%%","region"), left to right.
		/// </summary>
		private static List<ReplacePairs> findTextIn(string textToSearch)
		{
			Regex existingKeyRegex = new Regex(@"%%[^%]+%%");
			List<ReplacePairs> foundText = new List<ReplacePairs>();
			foreach (Match match in existingKeyRegex.Matches(textToSearch))
			{
				foundText.Add(new ReplacePairs(match.Value, trimPercents(match.Value)));
			}
			return foundText;
		}

		/// <summary>
		/// Scans every node name and, for equation nodes with units, the units text, then returns
		/// the distinct pairs in first-seen order.
		/// </summary>
		private static IEnumerable<ReplacePairs> findStringsToReplace(IProject diag)
		{
			List<ReplacePairs> matches = new List<ReplacePairs>();
			foreach (INode nodeToSearch in diag.Nodes!)
			{
				matches.AddRange(findTextIn(nodeToSearch.Name));
				// to look for %%TIMESTEP%%, we have to seperately look over units because TIMESTEP is already a reserved word
				// however if it's embedded in  string this may work
				IEquationNode? eqnNode = nodeToSearch as IEquationNode;
				if (eqnNode != null)
				{
					if (eqnNode.HasUnits)
					{
						matches.AddRange(findTextIn(((IEquationNode)nodeToSearch).Units!.ExternalRepresentation));
					}
				}
			}
			return matches.Distinct();
		}

		/// <summary>
		/// Removes every leading and trailing '%' character, not just two from each end.
		/// </summary>
		private static string trimPercents(string value)
		{
			return value.Trim(new char[] { '%' });
		}

		/// <summary>
		/// Returns null when the file does not exist or cannot be loaded. A null original project
		/// throws before the file is checked.
		/// </summary>
		public IGroupNode? MergeDiagrams(IProject originalDiagram, string importFileName, Dictionary<string, string>? replacementText)
		{
			if (originalDiagram == null)
			{
				throw new ArgumentNullException(nameof(originalDiagram));
			}
			if (FileSystem.FileExists(importFileName))
			{
				IProject? importedDiagram = Models.Project.Load(importFileName, false, false);
				if (importedDiagram == null)
				{
					return null;
				}
				return completeMergeDiagrams(originalDiagram, importedDiagram, importFileName, replacementText);
			}
			return null;
		}

		public IGroupNode? MergeDiagrams(IProject originalDiagram, string importFileName)
		{
			return this.MergeDiagrams(originalDiagram, importFileName, null);
		}

		/// <summary>
		/// Merges an already-loaded project. No replacement dictionary is used, so any placeholders
		/// are filled by prompting unless alerts are suppressed.
		/// </summary>
		public IGroupNode? MergeDiagrams(IProject originalDiagram, IProject newDiagram, string importFileName)
		{
			return completeMergeDiagrams(originalDiagram, newDiagram, importFileName,null);
		}


	/// <summary>
	/// Returns null when the import contains reserved top-level groups, when the user cancels or a
	/// name-based merge fails, or when a moved original node fails the equation consistency check.
	/// The order matters: placeholders, units and dimensions are normalised before matching,
	/// because matching is done by name and description.
	/// </summary>
	private IGroupNode? completeMergeDiagrams(IProject originalDiagram, IProject newdiag, string importFileName, Dictionary<string, string>? replacementValues)
			{
				_nodesMerged = new List<INodesMergedPair>();
				if (HasUnallocAndInputs(newdiag))
				{
					return null;
				}
				Importer.replacePercentText(newdiag, replacementValues);
				Importer.replaceSMUUnits(newdiag, originalDiagram.DefaultUnit);
				updateDuplicateDimensions(originalDiagram, newdiag);
				List<ItemLocator>? modifiedNodes;
				List<IEquationNode> itemsThatAreInputs = new List<IEquationNode>();
				// The file name without its extension is used as the component name shown in the
				// merge dialog.
				modifiedNodes = mergeAndModify(originalDiagram, newdiag, getFileNameOnly(importFileName), ref itemsThatAreInputs);
				if (modifiedNodes == null)
				{
					return null;
				}
				// Input items are passed by name because they are looked up again in the target
				// project after the paste.
				IGroupNode? mergedTopLevelGroup = doMergeDiagrams(originalDiagram, newdiag, Path.GetFileNameWithoutExtension(importFileName),
					(itemsThatAreInputs == null ? null : itemsThatAreInputs.Select((x) => x.Name).ToList()));
				// Each entry describes an original node that absorbed an imported one, together
				// with the group it should sit in. That group may belong to the imported project,
				// so it is found again in the original by fully qualified name now that the paste
				// has added it.
				foreach (ItemLocator tModified in modifiedNodes.Where((x) => !String.IsNullOrEmpty(x.GroupFullyQualifiedName)).ToList())
				{
					if (tModified.Node.Parent != null)
					{
						if (tModified.Node.UltimateParentGroup == null)
						{
							IEnumerable<IGroupNode> matches = originalDiagram.Nodes!.OfType<IGroupNode>().Where((x) => (x.FullyQualifiedName ?? "") == (tModified.GroupFullyQualifiedName ?? ""));
							if (matches.Any())
							{
								insertAtPlaceOrAtEnd(matches.First().Children, tModified.IndexInGroup, tModified.Node);
							}
						}
						else if ((tModified.GroupFullyQualifiedName ?? "") != (tModified.Node.Group!.FullyQualifiedName ?? ""))
						{
							tModified.Node.Group.RemoveChild(tModified.Node);
							IEnumerable<IGroupNode> matches = originalDiagram.Nodes!.OfType<IGroupNode>().Where((x) => (x.FullyQualifiedName ?? "") == (tModified.GroupFullyQualifiedName ?? ""));
							if (matches.Any())
							{
								insertAtPlaceOrAtEnd(matches.First().Children, tModified.IndexInGroup, tModified.Node);
							}
							else
							{
								originalDiagram.UnallocatedGroup.Children.Add(tModified.Node);
							}
						}

					}
				}
				foreach (IStockNode asStock in modifiedNodes.OfType<IStockNode>().ToList())
				{
					if (asStock.ReportLines != null)
					{
						IEquationNode newAssociatedNodeForReportLines = originalDiagram.FindNodesByName(asStock.Name).First()!;
						foreach (IReportLine eachReport in asStock.ReportLines!.ToList())
						{
							eachReport.AssociatedSchematicNode = newAssociatedNodeForReportLines;
						}
					}
				}
				// Any failure here makes the whole merge return null, even though the paste has
				// already been applied.
				foreach (ItemLocator tModified in modifiedNodes.Where((x) => !String.IsNullOrEmpty(x.GroupFullyQualifiedName) && x.Node.Parent != null).ToList())
				{
					if (!DiagramValidator.EquationConsistentWithDiagram(tModified.Node))
					{
						return null;
					}
				}
				// Units of every equation under the merged group are checked against the time
				// units of the original project's time node.
				DiagramValidator.CheckUnitsValid(mergedTopLevelGroup!.ChildrenEqnNodesIncludingSubGroups(), Unit.TimeUnits(originalDiagram.TimeNode()));
				// The merged pairs collected during this call are reported together with every
				// node recorded as having no dependents.
				this.NodesMerged?.Invoke(_nodesMerged, _importedWithNoDependents);
				mergedTopLevelGroup.IsImported = true;
				return mergedTopLevelGroup;
			}

		/// <summary>
		/// When both projects define a dimension with the same name, imported equations are
		/// repointed at the original's dimension object, so both sides share one definition. For
		/// example, "Region" in the import is replaced by the original's "Region". It does nothing
		/// if either side has no dimensions.
		/// </summary>
		void updateDuplicateDimensions(IProject originalDiagram, IProject newdiag)
		{
			MMDimensions? originalDimensions = originalDiagram.Dimensions;
			MMDimensions? newDiags = newdiag.Dimensions! as MMDimensions;
			if(originalDimensions==null || !originalDimensions.Any() || newDiags==null || !newDiags.Any())
			{
				return;
			}
			foreach (MMDimension duplicateName in originalDimensions!)
			{
				if (newDiags!.Contains(duplicateName.Name))
				{
					dealWithDuplicateDimension(newdiag, duplicateName);
				}
			}
			return;
		}

		/// <summary>
		/// Only equation nodes that list the dimension by that name are touched; the imported
		/// dimension is swapped for the original object.
		/// </summary>
		void dealWithDuplicateDimension(IProject newdiag, MMDimension dimension)
			{
				string originalDimName = dimension.Name;
				foreach (IEquationNode eqn in newdiag.EquationNodes())
				{
					if (eqn.Dimensions.Contains(originalDimName))
					{
						eqn.Dimensions.Remove(originalDimName);
						eqn.Dimensions.Add(dimension);
					}
				}
			}

			/// <summary>
			/// A negative index is clamped to 0 and reported. An index at or beyond Count appends.
			/// For example, with 3 children an index of 5 appends, while an index of 1 inserts
			/// before the current second child.
			/// </summary>
			void insertAtPlaceOrAtEnd(ObservableCollection<INode> children, int indexInGroup, IEquationNode node)
			{
				if (indexInGroup < 0) // This should never happen. Can occur if an object has been restored in a group, even though it didn't remember what group it was it.
				{
					indexInGroup = 0;
					Telemetry.SubmitIssue("Tried to insert a node called " + node.Name + " at a negative offset. Trace is:" + Environment.StackTrace);
				}
				if (children.Count <= indexInGroup) // Either it's currently in the unallocated group (because we're not sure where it should go) or we don't have an index.
				{
					children.Add(node);
				}
				else
				{
					children.Insert(indexInGroup, node);
				}
			}
		
		/// <summary>
		/// For example, "pump.ext" becomes "pump".
		/// </summary>
		static string getFileNameOnly(string importFileName)
		{
			return Path.GetFileNameWithoutExtension(importFileName);
		}
		/// <summary>
		/// Placeholders count as inputs alongside nodes flagged as inputs.
		/// </summary>
		private static List<IEquationNode> getInputs(IProject diag)
		{
			return diag.EquationNodes().Where((x) => x.IsInput || x.IsPlaceholder).ToList();
		}

		/// <summary>
		/// Starts from every equation node and removes each one that some equation references. What
		/// remains are nodes nothing in this project uses. For example, if A uses B, then B is
		/// dropped and A stays unless something uses A. A name that resolves to no node leaves the
		/// list unchanged.
		/// </summary>
		private static List<IEquationNode> getOutputs(IProject diag)
		{
			List<IEquationNode> potentialOutputs = diag.Nodes!.OfType<IEquationNode>().ToList();
			foreach (IEquationNode eqn in diag.Nodes!.OfType<IEquationNode>())
			{
				ListOfVariableNamesAndTypes? findInputs = eqn.VariablesUsedInEquation;
				if (findInputs != null && findInputs.Any())
				{
					foreach (VariableNameAndType item in findInputs)
					{
						IEquationNode? node = diag.FindEqnNodeByName(item.VariableName);
						if (potentialOutputs.Contains(node!))
						{
							potentialOutputs.Remove(node);
						}
					}
				}
			}
			return potentialOutputs;
		}

		/// <summary>
		/// Union of name and standard-description matches, with a node matching both listed once.
		/// </summary>
		private static List<IEquationNode> nodesWithMatchingDescriptionOrName(IEquationNode nodeToMatch, IProject diagramToMatchIn)
		{
			List<IEquationNode> nodesMatching = new List<IEquationNode>();
			nodesMatching.AddRange(nodesWithMatchingNames(nodeToMatch, diagramToMatchIn));
			nodesMatching.AddRange(nodesWithMatchingDescription(nodeToMatch, diagramToMatchIn));
			return nodesMatching.Distinct().ToList();
		}
		private static IEnumerable<IEquationNode> nodesWithMatchingNames(IEquationNode nodeToMatch, IProject diagramToMatchIn)
		{
			return diagramToMatchIn.FindNodesByName(nodeToMatch.Name);
		}
		private static IEnumerable<IEquationNode> nodesWithMatchingDescription(IEquationNode nodeToMatch, IProject diagramToMatchIn)
		{
			return diagramToMatchIn.EquationNodes().Where((x) => x.StandardDescriptionsMatch(nodeToMatch));
		}

		/// <summary>
		/// Classifies imported equations as inputs, outputs or others, each paired with candidate
		/// matches in the original. It collects sorted original names that the import lacks, runs
		/// the dialog unless alerts are suppressed, then merges same-named nodes with
		/// MergeIfOneIsConstant. With alerts suppressed, itemsThatAreInputs stays empty and no
		/// renaming happens. Returns null on cancel or on any failed node merge.
		/// </summary>
		List<ItemLocator>? mergeAndModify(IProject originalDiagram, IProject newdiag, string componentName, ref List<IEquationNode> itemsThatAreInputs)
		{
			Dictionary<IEquationNode, List<IEquationNode>> inputParams = new Dictionary<IEquationNode, List<IEquationNode>>();
			Dictionary<IEquationNode, List<IEquationNode>> outputParams = new Dictionary<IEquationNode, List<IEquationNode>>();
			Dictionary<IEquationNode, List<IEquationNode>> otherParams = new Dictionary<IEquationNode, List<IEquationNode>>();
			List<IEquationNode> inputs = getInputs(newdiag);
			List<IEquationNode> outputs = getOutputs(newdiag);
			foreach (IEquationNode item in inputs)
			{
				inputParams.Add(item, nodesWithMatchingDescriptionOrName(item, originalDiagram));
			}
			foreach (IEquationNode item in outputs)
			{
				outputParams.Add(item, nodesWithMatchingDescriptionOrName(item, originalDiagram));
			}
			// A node that is both an input and an output appears in both inputParams and
			// outputParams, but never in otherParams.
			foreach (IEquationNode otherEquation in newdiag.EquationNodes().Where((x) => (!(inputs.Contains(x)) && !(outputs.Contains(x)))))
			{
				otherParams.Add(otherEquation, nodesWithMatchingDescriptionOrName(otherEquation, originalDiagram));
			}
			List<string> originalDiagEqnNodeNames = new List<string>(); // ensures we don't waste time searching the same name twice
			foreach (IEquationNode item in originalDiagram.EquationNodes())
			{
				if (!originalDiagEqnNodeNames!.Contains(item.Name))
				{
					// Only names absent from the import are offered, since a name present in both
					// is merged automatically by variablesToBeUpdated.
					if (newdiag.FindEqnNodeByName(item.Name) == null)
					{
						originalDiagEqnNodeNames.Add(item.Name);
					}
				}
			}
			// string.Compare is culture-aware rather than ordinal, which gives the ordering
			// described here.
			originalDiagEqnNodeNames.Sort((x, y) => string.Compare(x, y)); // C will process "Delta" before "_Delta"
			itemsThatAreInputs = new List<IEquationNode>();
			if (!UIGlobals.SuppressAlerts)
			{
				if (!changeNamesToMatch(inputParams, outputParams, otherParams, componentName, originalDiagEqnNodeNames!, newdiag, originalDiagram, ref itemsThatAreInputs!))
				{
					return null;
				}
			}
			List<ItemLocator>? modifiedNodes = variablesToBeUpdated(originalDiagram, newdiag, MergeOption.MergeIfOneIsConstant);
			return modifiedNodes;
		}
		/// <summary>
		/// Shows the merge dialog modally. Unmatched imported items are renamed away from original
		/// names even if the method later returns false. A null merge list means the dialog was
		/// closed. Each remaining pair renames the imported node to the chosen original name, so
		/// the name-based merge that follows joins them. A clash inside the import aborts with an
		/// alert.
		/// </summary>
		private static bool changeNamesToMatch(Dictionary<IEquationNode, List<IEquationNode>> inputParams, Dictionary<IEquationNode, List<IEquationNode>> outputParams, Dictionary<IEquationNode, List<IEquationNode>> otherParams, string componentName, List<string> originalDiagEqnNodeNames, IProject newdiag, IProject originalDiagram, ref List<IEquationNode> itemsThatAreInputs)
		{
			UINext.Views.MergeImportWindow mergeWin = new UINext.Views.MergeImportWindow(originalDiagram, inputParams, outputParams, otherParams, componentName, originalDiagEqnNodeNames);
			mergeWin.ShowDialog();
			List<IEquationNode>? itemsToBeRenamed = mergeWin.UnmatchedItems();
			if (itemsToBeRenamed != null)
			{
				renameItems(newdiag, originalDiagram, itemsToBeRenamed);
			}
			List<UINext.Views.NameTuple>? namesMergingOntoExisting = mergeWin.ItemsWithDifferentNamesToBeMerged;
			if (namesMergingOntoExisting == null)
			{
				return false; // User closed window using the close 'x' button
			}
			if (namesMergingOntoExisting.Any())
			{
				// Precedent links are added before any renames, so links reflect the equations as
				// they stand when the dialog closes.
				updateLinksInImportedDiagram(newdiag);
			}
			itemsThatAreInputs = mergeWin.ItemsWhichAreInputs.Select((x) => x.EqnViewModel.Model).ToList();
			foreach (UINext.Views.NameTuple itemToBeMerged in namesMergingOntoExisting!)
			{
				string nameToBeChanged = itemToBeMerged.OriginalNewName;
				string newName = itemToBeMerged.OldName;
				if (nameToBeChanged != newName)
				{
					IEquationNode? nodeToBeRenamed = newdiag.FindEqnNodeByName(nameToBeChanged!, true);
					if (newdiag.FindEqnNodeByName(newName!, true) == null)
					{
						nodeToBeRenamed!.Name = newName;
					}
					else
					{
						Messaging.ShowAlert("There was a naming conflict - merging this component would create two items called " + newName);
						Telemetry.SubmitIssue("Merge would create two items called " + newName);
						return false;
					}
				}
			}
			return true;
		}
		static void updateLinksInImportedDiagram(IProject newdiag)
		{
			foreach (IEquationNode eqnNodeThatMayHaveRedundancies in newdiag.EquationNodes())
			{
				DiagramEquationConsistency eqnConsistency = new DiagramEquationConsistency(eqnNodeThatMayHaveRedundancies);
				eqnConsistency.AddMissingPrecedentLinks(newdiag);
			}
		}

		/// <summary>
		/// Unmatched imported nodes that share a name with an original node get a free name from
		/// the original project, so variablesToBeUpdated does not pair them by name.
		/// </summary>
		static void renameItems(IProject newdiag, IProject originalDiagram, List<IEquationNode> itemsToBeRenamed)
		{
			for (int i = 0; i < itemsToBeRenamed.Count; i++)
			{
				IEquationNode nodeToBeRenamed = itemsToBeRenamed[i];
				string possibleUnmatchedName = nodeToBeRenamed.Name;
				if (originalDiagram.FindEqnNodeByName(possibleUnmatchedName) != null)
				{
					nodeToBeRenamed.Name = originalDiagram.UnusedName(true, possibleUnmatchedName);
				}
			}
		}

		/// <summary>
		/// Rewrites each imported equation's units with the original project's default unit text.
		/// It does nothing when either argument is null.
		/// </summary>
		private static void replaceSMUUnits(IProject? newdiag, IUnit? defaultUnit)
		{
			if (newdiag == null)
			{
				return;
			}
			if (defaultUnit == null)
			{
				return;
			}
			string defaultUnitString = defaultUnit.ExternalRepresentation;
			foreach (IEquationNode eqn in newdiag.EquationNodes())
			{
				if (eqn.HasUnits)
				{
					eqn.Units!.ReplaceSMU(defaultUnitString);
				}
			}
		}

		/// <summary>
		/// Selects every imported node except reports and time nodes, then ensures a single root
		/// group. If the equation items do not already share one ultimate parent group, groups are
		/// wrapped in a new group named after the module. The selection is copied, pasted into the
		/// original, and the pasted root group is located by name. New equations are then checked,
		/// those without dependents recorded, and user-chosen inputs moved to Inputs. Returns null
		/// if nothing is selectable or the paste returns null, and throws if the root group cannot
		/// be found.
		/// </summary>
		private IGroupNode? doMergeDiagrams(IProject originalDiagram, IProject importedDiagram, string moduleName, List<string>? itemsUserSaysAreInputs)
		{
			if (originalDiagram == null)
			{
				throw new ArgumentNullException(nameof(originalDiagram));
			}
			if (importedDiagram == null)
			{
				throw new ArgumentNullException(nameof(importedDiagram));
			}
			List<INode> topLevelGroups = new List<INode>();
			// Clearing the selection first means the copy contains only what is selected below.
			importedDiagram.Selection.DeselectAllItems(false);
			foreach (INode nodeToAdd in importedDiagram.Nodes!.ToList().Where((i) => (!(i is IReport) && !(i is TimeNode))))
			{
				nodeToAdd.Selected = true;
				if (nodeToAdd is Node)
				{
					topLevelGroups.Add(nodeToAdd);
				}
			}
			// Select nodes to paste
			if (!topLevelGroups.Any())
			{
				return null;
			}

			INode? parentOfSelection = topLevelGroups.First().UltimateParentGroup;
			GroupNode? expectedUltimateParentGroup = null;
			// Any equation item whose ultimate parent group differs from the first item's cancels
			// the shared parent and forces a wrapper group.
			if (parentOfSelection is GroupNode)
			{
				expectedUltimateParentGroup = (GroupNode?)parentOfSelection;
				foreach (IEquationNode eqn in topLevelGroups.OfType<IEquationNode>())
				{
					if (!Equals(expectedUltimateParentGroup, eqn.UltimateParentGroup))
					{
						expectedUltimateParentGroup = null;
						break;
					}
				}
			}
			if (expectedUltimateParentGroup == null)
			{
				// Only group nodes move into the wrapper; loose nodes stay where they are in the
				// import.
				GroupNode newParentGroup = new GroupNode();
				newParentGroup.Name = moduleName;
				importedDiagram.Nodes!.Add(newParentGroup);
				foreach (IGroupNode asGroupNode in topLevelGroups.OfType<IGroupNode>())
				{
					newParentGroup.Children!.Add(asGroupNode);
				}
				newParentGroup.Selected = true;
				topLevelGroups.Add(newParentGroup);
				expectedUltimateParentGroup = newParentGroup;
			}

			checkForImportOnNonExistentAxis(originalDiagram, importedDiagram);
			// The axis check runs before copying so that the copied groups carry the corrected
			// axis.
			SelectionCopy copiedSelection = importedDiagram.CopySelection();
			// The root is read from the copy because the pasted groups are what end up in the
			// original project; it is null unless the copy has exactly one group with no parent.
			parentOfSelection = Importer.TryGetTopmostParentFromSelectionCopy(copiedSelection);
			expectedUltimateParentGroup = parentOfSelection as GroupNode;
			originalDiagram.Selection.DeselectAllItems(false);
			var newNodes = originalDiagram.PasteSelection(copiedSelection);
			if (newNodes != null)
			{
				// Iterates over a snapshot because the loop adds to the same selection, pulling in
				// every descendant of each pasted group.
				foreach (IGroupNode mergedTopLevelGroups in originalDiagram.Selection.OfType<IGroupNode>().ToList())
				{
					IList<INode> descendant = mergedTopLevelGroups.GetDescendants();
					originalDiagram.Selection.Add(mergedTopLevelGroups);
					originalDiagram.Selection.AddRange(descendant);
				}
				List<IEquationNode> newEquations = originalDiagram.Selection.OfType<IEquationNode>().ToList();
				// Looks the root group up by name in the original project and takes the first
				// match.
				IEnumerable<IGroupNode> mergedTopLevelGroups2 = originalDiagram.Nodes!.OfType<IGroupNode>().Where(x => (x.Name ?? "") == (expectedUltimateParentGroup!.Name ?? ""));
				IGroupNode mergedTopLevelGroup;
				if (mergedTopLevelGroups2.Any())
				{
					mergedTopLevelGroup = mergedTopLevelGroups2.First()!;
				}
				else
				{
					Telemetry.SubmitIssue("Could not find the expected ultimate parent group called " + expectedUltimateParentGroup!.Name);
					throw new InvalidOperationException("Could not find " + expectedUltimateParentGroup.Name + " in the model. The import failed.");
				}
				DiagramValidator diagramValidator = new DiagramValidator();
				foreach (IEquationNode item in newEquations)
				{
					DiagramValidator.EquationConsistentWithDiagram(item);
				}
				foreach (IEquationNode item in newEquations)
				{
					// Recorded nodes accumulate in an instance list that completeMergeDiagrams
					// does not reset.
					if (!(item.HasDependents))
					{
						_importedWithNoDependents.Add(item);
					}
				}
				moveToInputs(mergedTopLevelGroup.Parent!, itemsUserSaysAreInputs);
				return mergedTopLevelGroup;
			}
			return null;
		}

		/// <summary>
		/// Moves each named node into the project's Inputs group. Names with no match, or a null
		/// list, are skipped.
		/// </summary>
		private void moveToInputs(IProject proj, List<string>? itemsUserSaysAreInputs)
		{
			if (itemsUserSaysAreInputs == null)
			{
				return;
			}
			foreach (string name in itemsUserSaysAreInputs)
			{
				IEquationNode? match = proj.FindEqnNodeByName(name);
				if (match != null)
				{
					match.MoveToGroup(proj.InputsGroup);
				}
			}
		}

		/// <summary>
		/// Exposes the live list, not a copy.
		/// </summary>
		public List<IEquationNode> ImportedWithNoDependents
		{
			get
			{
				return _importedWithNoDependents;
			}
		}

		/// <summary>
		/// Top-level imported groups whose time axis has no time node in the target project trigger
		/// one alert, and are then all moved to the primary axis.
		/// </summary>
		private static void checkForImportOnNonExistentAxis(IProject project, IProject importedDiagram)
		{
			List<IGroupNode> badGroups = new List<IGroupNode>();
			List<TimeAxis> axes = axesInModel(project);
			foreach (IGroupNode group in importedDiagram.Nodes!.OfType<IGroupNode>().Where((x) => x.IsTopLevelNode))
			{
				if (!(axes.Contains(group.TimeAxis)))
				{
					badGroups.Add(group);
				}
			}
			if (badGroups.Any())
			{
				Messaging.ShowAlert("Some of the items being imported are on a time axis that does not exist in the model. For example, they may be on a secondary time axis. They have been moved to the primary time axis");
				foreach (IGroupNode groupToModify in badGroups)
				{
					groupToModify.TimeAxis = TimeAxis.Primary;
				}
			}
		}

		/// <summary>
		/// Distinct axes of the project's time nodes, in first-seen order.
		/// </summary>
		private static List<TimeAxis> axesInModel(IProject pProj)
		{
			List<TimeAxis> axes = new List<TimeAxis>();
			foreach (ITimeNode timeNode in pProj.Nodes!.OfType<ITimeNode>())
			{
				if (!axes.Contains(timeNode.Axis))
				{
					axes.Add(timeNode.Axis);
				}
			}
			return axes;
		}

		/// <summary>
		/// Returns the copy's single root group, or null when there are none or more than one.
		/// </summary>
		static IGroupNode? TryGetTopmostParentFromSelectionCopy(SelectionCopy copy)
		{
			IEnumerable<IGroupNode> groups = copy.Items!.OfType<IGroupNode>().Where((x) => x.Group == null);
			if (groups.Count() == 1)
			{
				return groups.First();
			}
			return null;
		}
		/// <summary>
		/// Runs the per-node merge over a snapshot of the imported equations, because merging
		/// removes imported nodes as it goes. Updates are paused during the loop, and the finally
		/// block restores the earlier setting even on early return or exception. Any failed node
		/// aborts with null. Built-in time nodes queued for deletion are removed afterwards.
		/// </summary>
		private List<ItemLocator>? variablesToBeUpdated(IProject orig, IProject newDiag, MergeOption howToMerge)
			{
				List<IEquationNode> nodesToDelete = new List<IEquationNode>();
				List<IEquationNode> newDiagQueue = newDiag.EquationNodes()!.ToList();
				List<ItemLocator> modifiedNodes = new List<ItemLocator>();
				bool existingPauseUpdateValue = UIGlobals.PauseUpdates;
				UIGlobals.PauseUpdates = true;
				try
				{
					foreach (IEquationNode nodeOnNewDiagram in newDiagQueue)
					{
						if (!updateNodeAsPartOfMerge(nodeOnNewDiagram, nodesToDelete, orig, howToMerge, modifiedNodes))
						{
							return null;
						}
					}
				}
				finally
				{
					UIGlobals.PauseUpdates = existingPauseUpdateValue;
				}
				foreach (IEquationNode itemToDelete in nodesToDelete)
				{
					if (newDiag.Nodes!.Contains(itemToDelete))
					{
						newDiag.Nodes.Remove(itemToDelete);
					}
				}
				return modifiedNodes;
			}

		/// <summary>
		/// A built-in time node is dropped. An imported node with no same-named original is kept as
		/// new (true). Two or more original matches fail the merge. Exactly one match is merged,
		/// and any exception from merging counts as failure. On success the original node and its
		/// target group are recorded for completeMergeDiagrams.
		/// </summary>
		bool updateNodeAsPartOfMerge(IEquationNode nodeOnNewDiagram, List<IEquationNode> nodesToDelete, IProject orig, MergeOption howToMerge, List<ItemLocator> modifiedNodes)
		{
			if (nodeOnNewDiagram.IsBuiltInTimeNode)
			{
				nodesToDelete.Add(nodeOnNewDiagram);
				return true;
			}
			IEnumerable<IEquationNode>? nodesWithName = containsNodeWithName(orig, nodeOnNewDiagram.Name);
			if (nodesWithName != null)
			{
				if (nodesWithName.Count() > 1)
				{
					return false;
				}
				IEquationNode? nodeOnOldDiagram = nodesWithName.First();
				IGroupNode destGroup = destGroupRule(nodeOnOldDiagram!, nodeOnNewDiagram);
				// IndexOf gives -1 when the imported node is not a direct child of destGroup,
				// which insertAtPlaceOrAtEnd later clamps and reports.
				int indexInGroup = destGroup.Children!.IndexOf(nodeOnNewDiagram);
				bool keepNewItem = false;
				try
				{
					keepNewItem = mergeIfDesired(nodeOnOldDiagram!, nodeOnNewDiagram, howToMerge);
				}
				catch (System.Exception)
				{
					return false;
				}
				if (keepNewItem)
				{
					ItemLocator storageForMovedItem = new ItemLocator(nodeOnOldDiagram!, destGroup, indexInGroup);
					modifiedNodes.Add(storageForMovedItem);
					return true;
				}
				else
				{
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// An original node that is a placeholder, ungrouped, or under the Unallocated group takes
		/// the imported node's group. An original input keeps its own group only when the imported
		/// node is a placeholder. Any other original keeps its group. For example, an original
		/// input "Rate" meeting an imported non-placeholder "Rate" moves to the imported group. A
		/// null result falls back to the original project's Unallocated group.
		/// </summary>
		private static IGroupNode destGroupRule(IEquationNode nodeOnOldDiagram, IEquationNode nodeOnNewDiagram)
		{
			IGroupNode? destGroup;
			if (nodeOnOldDiagram.IsPlaceholder || nodeOnOldDiagram.Group == null || nodeOnOldDiagram.UltimateParentGroup!.IsUnallocatedGroup)
			{
				destGroup = nodeOnNewDiagram.Group;
			}
			else if (nodeOnOldDiagram.IsInput)
			{
				if (nodeOnNewDiagram.IsPlaceholder)
				{
					destGroup = nodeOnOldDiagram.Group;

				}
				else
				{
					destGroup = nodeOnNewDiagram.Group;
				}
			}

			else
			{
				destGroup = nodeOnOldDiagram.Group;
			}
			if (destGroup == null)
			{
				return nodeOnOldDiagram.Parent!.UnallocatedGroup!;
			}
			return destGroup;
		}

		/// <summary>
		/// True when the equation references at least one variable. The merge rules treat anything
		/// else as a constant.
		/// </summary>
		static bool usesOtherVariables(IEquationNode tNode)
		{
			ListOfVariableNamesAndTypes? found = tNode.VariablesUsedInEquation;
			return found != null && found.Count > 0;
		}

		/// <summary>
		/// Identical equation text (null treated as empty) keeps the original and deletes the
		/// imported node. Otherwise the option decides. In every path the imported node is removed
		/// or detached, and the original optionally gains the imported standard description when it
		/// has none. A false return makes the whole merge fail, and an unknown option throws.
		/// </summary>
		bool mergeIfDesired(IEquationNode nodeOriginalDiag, IEquationNode nodeNewDiag, MergeOption howToMerge)
		{
			if ((nodeOriginalDiag.EquationOBXInternal ?? "") == (nodeNewDiag.EquationOBXInternal ?? ""))
			{
				if (nodeNewDiag.StandardDescription != null && nodeOriginalDiag.StandardDescription == null)
				{
					nodeOriginalDiag.StandardDescription = nodeNewDiag.StandardDescription;
				}
				deleteOldNodeWireReportLinesToNewNode(nodeNewDiag, true, null);
				_nodesMerged!.Add(new NodesMergedPair(nodeOriginalDiag, nodeNewDiag));
				return true;
			}

			switch (howToMerge)
			{
				case MergeOption.MergeIfOneIsConstant:
					return processMergeIfOneConstant(nodeNewDiag, nodeOriginalDiag);
				case MergeOption.ExistingOverwriteImports:
					if (nodeNewDiag.StandardDescription != null && nodeOriginalDiag.StandardDescription == null)
					{
						nodeOriginalDiag.StandardDescription = nodeNewDiag.StandardDescription;
					}
					deleteOldNodeWireReportLinesToNewNode(nodeNewDiag, true, null);
					_nodesMerged!.Add(new NodesMergedPair(nodeOriginalDiag, nodeNewDiag));
					return true;
				case MergeOption.ImportsOverwriteExisting:
					nodeOriginalDiag.EquationOBXInternal = nodeNewDiag.EquationOBXInternal;
					nodeOriginalDiag.Units = nodeNewDiag.Units;
					if (nodeNewDiag.StandardDescription != null && nodeOriginalDiag.StandardDescription == null)
					{
						nodeOriginalDiag.StandardDescription = nodeNewDiag.StandardDescription;
					}
					deleteOldNodeWireReportLinesToNewNode(nodeNewDiag, true, null);
					_nodesMerged!.Add(new NodesMergedPair(nodeOriginalDiag, nodeNewDiag));
					return true;
				case MergeOption.DoNotMerge:
					return false;
			}
			throw new ArgumentOutOfRangeException("howToMerge cannot be " + howToMerge);
		}

		/// <summary>
		/// Stocks take a separate path because their opening balance variables must be merged too.
		/// </summary>
		bool processMergeIfOneConstant(IEquationNode nodeNewDiag, IEquationNode nodeOriginalDiag)
		{
			if (nodeNewDiag is IStockNode asStock)
			{
				return processMergeIfOneConstantStock(asStock, nodeOriginalDiag);
			}
			return processMergeIfOneConstantVariable(nodeNewDiag, nodeOriginalDiag);
		}

		/// <summary>
		/// A placeholder original is turned into a stock if needed, then fetched again by name so
		/// the stock form is used. It takes the imported equation and units. A stock original with
		/// a default equation is treated the same way, anything else goes to the user, and a
		/// non-stock original throws. Opening balances are merged only if the stock merge
		/// succeeded.
		/// </summary>
		bool processMergeIfOneConstantStock(IStockNode nodeNewDiag, IEquationNode nodeOriginalDiag)
		{
			bool result;
			IEquationNode? newOpeningBalance = nodeNewDiag.InitialOpeningVariable;
			IEquationNode? oldOpeningBalance;
			if (nodeOriginalDiag.IsPlaceholder)
			{
				IProject parent = nodeOriginalDiag.Parent!;
				string originalName = nodeOriginalDiag.Name;
				if (!(nodeOriginalDiag is IStockNode))
				{
					new ChangeToBalanceCommand().Execute(nodeOriginalDiag);
				}
				IStockNode modNode = (parent.FindEqnNodeByName(originalName, true) as IStockNode)!;
				oldOpeningBalance = ((IStockNode)modNode).InitialOpeningVariable!;
				((IEquationNode)modNode).EquationOBXInternal = ((IEquationNode)nodeNewDiag).EquationOBXInternal;
				((IEquationNode)modNode).Units = ((IEquationNode)nodeNewDiag).Units;
				if (((IEquationNode)nodeNewDiag).StandardDescription != null && nodeOriginalDiag.StandardDescription == null)
				{
					nodeOriginalDiag.StandardDescription = ((IEquationNode)nodeNewDiag).StandardDescription;
				}
				deleteOldNodeWireReportLinesToNewNode(nodeNewDiag, true, null);
				_nodesMerged!.Add(new NodesMergedPair(nodeNewDiag, modNode));
				result = true;
			}
			else
			{
				IStockNode? firstStock = nodeOriginalDiag as IStockNode;
				if (firstStock == null)
				{
					throw new NotImplementedException("Need to change " + nodeOriginalDiag.Name + " to a stock");
				}
				oldOpeningBalance = firstStock.InitialOpeningVariable!;
				if (firstStock != null && firstStock.HasDefaultEquation)
				{
					((IEquationNode)firstStock).EquationOBXInternal = ((IEquationNode)nodeNewDiag).EquationOBXInternal;
					((IEquationNode)firstStock).Units = ((IEquationNode)nodeNewDiag).Units;
					if (((IEquationNode)nodeNewDiag).StandardDescription != null && nodeOriginalDiag.StandardDescription == null)
					{
						nodeOriginalDiag.StandardDescription = ((IEquationNode)nodeNewDiag).StandardDescription;
					}
					deleteOldNodeWireReportLinesToNewNode(nodeNewDiag, true, null);
					_nodesMerged!.Add(new NodesMergedPair(nodeNewDiag, nodeOriginalDiag));
					result = true;
				}
				else
				{
					result = askUserAboutMergeConflict(nodeOriginalDiag, nodeNewDiag);
				}
			}
			return result && tryMergeOpening(oldOpeningBalance, newOpeningBalance);
		}

		/// <summary>
		/// If either side lacks an opening variable there is nothing to merge; otherwise the
		/// opening variables follow the constant rule.
		/// </summary>
		private bool tryMergeOpening(IEquationNode? oldOpeningBalance, IEquationNode? newOpeningBalance)
		{
			if (oldOpeningBalance == null || newOpeningBalance == null)
			{
				return true;
			}
			// recursion on nodes
			return processMergeIfOneConstantVariable(newOpeningBalance, oldOpeningBalance);
		}

		/// <summary>
		/// An imported constant yields to the original. If only the original is constant, it takes
		/// the imported equation and units. For example, original "10" against imported
		/// "[Cost]*1.2" leaves the original holding "[Cost]*1.2". When both use other variables,
		/// the user decides.
		/// </summary>
		bool processMergeIfOneConstantVariable(IEquationNode nodeNewDiag, IEquationNode nodeOriginalDiag)
		{
			if (!usesOtherVariables(nodeNewDiag))
			{
				if (nodeNewDiag.StandardDescription != null && nodeOriginalDiag.StandardDescription == null)
				{
					nodeOriginalDiag.StandardDescription = nodeNewDiag.StandardDescription;
				}
				deleteOldNodeWireReportLinesToNewNode(nodeNewDiag, true, null);
				_nodesMerged!.Add(new NodesMergedPair(nodeOriginalDiag, nodeNewDiag));
				return true;
			}
			if (!usesOtherVariables(nodeOriginalDiag))
			{
				nodeOriginalDiag.EquationOBXInternal = nodeNewDiag.EquationOBXInternal;
				nodeOriginalDiag.Units = nodeNewDiag.Units;
				if (nodeNewDiag.StandardDescription != null && nodeOriginalDiag.StandardDescription == null)
				{
					nodeOriginalDiag.StandardDescription = nodeNewDiag.StandardDescription;
				}
				deleteOldNodeWireReportLinesToNewNode(nodeNewDiag, true, null);
				_nodesMerged!.Add(new NodesMergedPair(nodeOriginalDiag, nodeNewDiag));
				return true;
			}
			return askUserAboutMergeConflict(nodeOriginalDiag, nodeNewDiag);
		}

		/// <summary>
		/// Removes the node from its project. When report lines are kept, they are repointed at the
		/// replacement, which joins the removed node's project and group; every call in this file
		/// passes true and null, so only the removal happens. Group and report lines are read
		/// before the removal.
		/// </summary>
		static void deleteOldNodeWireReportLinesToNewNode(IEquationNode pNodeToDelete, bool deleteAssociatedReportLines, IEquationNode? pNewAssociatedNodeForReportLines)
		{
			Project proj = (Project)pNodeToDelete.Parent!;
			IGroupNode? grp = pNodeToDelete.Group;
			IList<IReportLine>? ReportLines = pNodeToDelete.ReportLines;
			proj.RemoveNode(pNodeToDelete, true, deleteAssociatedReportLines);
			if (!deleteAssociatedReportLines && ReportLines != null)
			{
				for (int rLi = 0; rLi < ReportLines.Count; rLi++)
				{
					ReportLines[rLi].AssociatedSchematicNode = pNewAssociatedNodeForReportLines;
				}
				if (pNewAssociatedNodeForReportLines != null)
				{
					pNewAssociatedNodeForReportLines.Parent = proj;
					pNewAssociatedNodeForReportLines.MoveToGroup(grp);
				}
			}
		}

		/// <summary>
		/// With alerts suppressed, a fixed argument set is used instead of asking. Otherwise
		/// FormulaChoiceRequired handlers may replace or null the arguments, and null cancels. A
		/// duplicate choice keeps both, with the imported node renamed using the suffix and placed
		/// beside the original. An empty new name fails. Otherwise the original is renamed, takes
		/// the chosen equation and constant flag, and the imported node is detached.
		/// </summary>
		bool askUserAboutMergeConflict(IEquationNode originalDiagNode, IEquationNode newDiagNode)
		{
			MergeEventArgs e = new MergeEventArgs();
			if (UIGlobals.SuppressAlerts == true)
			{
				e = new MergeEventArgs(false, newDiagNode.Name, newDiagNode);
			}
			else
			{
				FormulaChoiceRequired?.Invoke(originalDiagNode, newDiagNode, ref e);
				if (e == null)
				{
					return false;
				}
			}
			if (e.CreateDuplicate)
			{
				newDiagNode.Name = originalDiagNode.Name + e.SuffixForSecondItem;
				newDiagNode.Parent = originalDiagNode.Parent;
				if (!newDiagNode.Parent!.Nodes!.Contains(newDiagNode))
				{
					newDiagNode.Parent.Nodes.Add(newDiagNode);
				}
				newDiagNode.MoveToGroup(originalDiagNode.Group);
				return true;
			}

			if (String.IsNullOrEmpty(e.NewName))
			{
				return false;
			}
			originalDiagNode.Name = e.NewName!;
			originalDiagNode.EquationOBXInternal = e.VarThatTakesPrecedenceForEquation!.EquationOBXInternal;
			originalDiagNode.IsConstant = e.VarThatTakesPrecedenceForEquation!.IsConstant;
			if (newDiagNode.Group != null)
			{
				newDiagNode.Group.RemoveChild(newDiagNode);
			}
			if (newDiagNode.Parent != null)
			{
				newDiagNode.Parent.Nodes!.Remove(newDiagNode);
			}
			_nodesMerged!.Add(new NodesMergedPair(originalDiagNode, newDiagNode));
			return true;
		}
		/// <summary>
		/// Case-insensitive via ToUpper, so "Sales" matches "SALES". Returns null when nothing
		/// matches, otherwise a materialized list.
		/// </summary>
		static IEnumerable<IEquationNode>? containsNodeWithName(IProject diagramToSearch, string nameToFind)
		{
			string upperName = nameToFind.ToUpper();
			IEnumerable<IEquationNode> matches = diagramToSearch.EquationNodes().Where((x) => (x.Name.ToUpper() ?? "") == (upperName ?? ""));
			if (matches == null || !matches.Any())
			{
				return null;
			}
			return matches.ToList();
		}

		/// <summary>
		/// Reset at the start of each completeMergeDiagrams call and filled by every successful
		/// node merge.
		/// </summary>
		private List<INodesMergedPair> _nodesMerged = new List<INodesMergedPair>();
		private List<IEquationNode> _importedWithNoDependents = new List<IEquationNode>();

		public delegate void NodesMergedEventHandler(List<INodesMergedPair> ItemsMerged, List<IEquationNode> ItemsNotUsed);


		/// <summary>
		/// Raised once at the end of a merge that reaches its final step.
		/// </summary>
		public event IImporter.NodesMergedEventHandler? NodesMerged;

		/// <summary>
		/// Raised when both equations depend on other variables and alerts are on; a handler can
		/// null the arguments to cancel.
		/// </summary>
		public event IImporter.FormulaChoiceRequiredEventHandler? FormulaChoiceRequired;
		/// <summary>
		/// Records the target group by fully qualified name and an index rather than by reference,
		/// so the group can be found in the original project after the paste. A null group gives an
		/// empty name, which completeMergeDiagrams skips, and a null node throws.
		/// </summary>
		private class ItemLocator
		{
			public readonly IEquationNode Node;
			public readonly string? GroupFullyQualifiedName;
			public readonly int IndexInGroup;
			public ItemLocator(IEquationNode nodeToMerge, IGroupNode? oldGroup, int posnInGroup)
			{
				if (nodeToMerge == null)
				{
					throw new ArgumentNullException(nameof(nodeToMerge));
				}
				Node = nodeToMerge;
				if (oldGroup == null)
				{
					GroupFullyQualifiedName = "";
				}
				else
				{
					GroupFullyQualifiedName = oldGroup.FullyQualifiedName;
				}
				IndexInGroup = posnInGroup;
			}
		}
	}
}
