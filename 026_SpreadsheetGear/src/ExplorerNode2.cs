/*
 * Builds a Windows Forms tree that mirrors a SpreadsheetGear workbook set and keeps it in step
 * with the model. The root holds one node per workbook. Each workbook holds its sheets that are
 * not very hidden, then a Defined Names node and a Document Properties node. Worksheets add
 * Defined Names, Outline and Page Setup branches. Every node class builds its children in a Set
 * method and answers paired Show/Can queries for the actions it supports. It carries out edits by
 * executing SpreadsheetGear commands, and Update methods then reconcile the children against the
 * model in place. Before a command that may add a node, Tag holds a marker; it is cleared if the
 * command fails and otherwise replaced by the newly created node during reconciliation.
 */
using System.Diagnostics;
using System.Windows.Forms;

using SpreadsheetGear;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Shapes.ShapeImpl;
using RENNOTIA.Windows.Forms;

/// <summary>
/// Base for every node in this tree. All command-state properties default to false and all command
/// methods do nothing, so each subclass overrides only the actions it supports. Show* and Can* come
/// in pairs for the same action. Subclasses usually return true for Show* and work out Can* from
/// the explorer's AllowEdit flag or the workbook's protection.
/// </summary>
internal abstract class ExplorerNode2 : ExplorerNode
{
    #region Constructors
    internal ExplorerNode2(ExplorerBase explorer)
        : base(explorer)
    {
    }
    #endregion

    #region Command State
    internal virtual bool ShowAddNewWorkbook { get { return false; } }
    internal virtual bool CanRename { get { return false; } }
    internal virtual bool CanAddChild { get { return false; } }
    internal virtual bool CanRemove { get { return false; } }
    internal virtual bool CanCreateSheet { get { return false; } }
    internal virtual bool CanDeleteWorkbook { get { return false; } }
    internal virtual bool ShowInsertWorksheet { get { return false; } }
    internal virtual bool CanInsertWorksheet { get { return false; } }
    internal virtual bool ShowCopySheet { get { return false; } }
    internal virtual bool CanCopySheet { get { return false; } }
    internal virtual bool ShowHideSheet { get { return false; } }
    internal virtual bool CanHideSheet { get { return false; } }
    internal virtual bool ShowAddDefinedName { get { return false; } }
    internal virtual bool CanAddDefinedName { get { return false; } }
    internal virtual bool ShowAddCustomProperty { get { return false; } }
    internal virtual bool CanAddCustomProperty { get { return false; } }
    internal virtual bool ShowCopy { get { return false; } }
    internal virtual bool CanCopy { get { return false; } }
    #endregion

    #region Commands
    /// <summary>
    /// Empty defaults, so any command can be invoked on any node without a type check. Only the
    /// subclasses that support an action override it.
    /// </summary>
    internal virtual void AddNewWorkbook()
    {
    }
    internal virtual void RunPending()
    {
    }
    internal virtual void AddWorksheet()
    {
    }
    internal virtual void InsertWorksheet()
    {
    }
    internal virtual void CopySheet()
    {
    }
    internal virtual void HideSheet()
    {
    }
    internal virtual void AddDefinedName()
    {
    }
    internal virtual void AddCustomProperty()
    {
    }
    #endregion

    #region Methods
    /// <summary>
    /// True only when the explorer's AllowEdit flag is false and the workbook's structure is not
    /// protected. For example, AllowEdit false with ProtectStructure true gives false. That
    /// disables workbook delete and the delete, copy, insert, hide and rename actions on that
    /// workbook's sheets.
    /// </summary>
    protected bool CanModifyWorkbook(IWorkbook workbook)
    {
        return !((ExplorerControl)Explorer).AllowEdit && !workbook.ProtectStructure;
    }
    #endregion

    #region WorkbookSetNode
    /// <summary>
    /// Root node for one workbook set. Its children are exclusively WorkbookNodes, in the set's
    /// index order, which is why every loop below casts children to WorkbookNode without checking.
    /// </summary>
    internal class WorkbookSetNode : ExplorerNode2
    {
        /// <summary>
        /// The set whose Workbooks collection this node mirrors; it is replaced each time
        /// SetWorkbookSet runs.
        /// </summary>
        private IWorkbookSet workbookSet;

        #region Constructors
        internal WorkbookSetNode(ExplorerBase explorer,
            IWorkbookSet workbookSet)
            : base(explorer)
        {
            // SetWorkbookSet also adds this node to the owner's TreeView root collection, so
            // constructing a WorkbookSetNode attaches it to the tree.
            SetWorkbookSet(workbookSet);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "WorkbookSet"; } }

        internal override bool ShowAddNewWorkbook { get { return true; } }
        /// <summary>
        /// Rename and remove, like add-child, need no workbook; they depend only on AllowEdit being
        /// false.
        /// </summary>
        internal override bool CanRename { get { return !((ExplorerControl)Explorer).AllowEdit; } }
        /// <summary>
        /// Passes a null file name to AddWorkbook, unlike RunPending, which passes a name chosen
        /// through WorkbookFileDialog.
        /// </summary>
        internal override void AddNewWorkbook()
        {
            AddWorkbook(null);
        }

        /// <summary>
        /// Marks this node with the "AddWorkbook" Tag before Explorer.Add runs. UpdateWorkbookSet
        /// stores any WorkbookNode it creates while Tag is non-null back into Tag. Explorer.Add
        /// reports through keepTag whether the marker should stay; when it says no, the Tag is
        /// cleared at once. The command Explorer.Add produced is returned and may be null.
        /// </summary>
        private Command AddWorkbook(string fileName)
        {
            Tag = "AddWorkbook";
            bool keepTag;
            Command command = Explorer.Add(fileName, out keepTag);
            if (!keepTag)
                Tag = null;
            return command;
        }
        internal override bool CanAddChild { get { return true; } }
        internal override bool CanRemove { get { return !((ExplorerControl)Explorer).AllowEdit; } }
        /// <summary>
        /// Prompts for a file repeatedly. The loop stops when the dialog returns null, when
        /// Explorer.Add returns no command, or when the command finished without HasException. For
        /// example, if adding the chosen file raises an exception, the dialog is shown again, and
        /// cancelling it then ends the loop.
        /// </summary>
        internal override void RunPending()
        {
            Command command;
            do
            {
                string fileName = WorkbookFileDialog.GetFileName();
                if (fileName == null)
                    break;
                command = AddWorkbook(fileName);
            }
            while (command != null && command.HasException);
        }

        /// <summary>
        /// Returns the model object this node stands for. The other node classes follow the same
        /// rule: document-property, outline and page-setup nodes return a sub-object of their
        /// workbook or worksheet.
        /// </summary>
        internal override object GetTarget()
        {
            return workbookSet;
        }

        /// <summary>
        /// One WorkbookSetPropertyTreeNode is shared through the cache. It is created and added
        /// only when the cache has none of that type, then rebound by Set to this node's workbook
        /// set, so the binding follows whichever node asked last.
        /// </summary>
        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(WorkbookSetPropertyTreeNode));
            if (node == null)
            {
                node = new WorkbookSetPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        /// <summary>
        /// Casts without checking, so it must receive only the property node type that Get creates.
        /// </summary>
        internal override void Set(PropertyTreeNode node)
        {
            ((WorkbookSetPropertyTreeNode)node).Set(workbookSet);
        }
        #endregion

        #region Methods
        /// <summary>
        /// Rebuilds everything from scratch. It clears the children, adds one WorkbookNode per
        /// workbook in index order, and finally appends this node to the owner's TreeView.
        /// UpdateWorkbookSet is the path that keeps existing node objects instead.
        /// </summary>
        internal void SetWorkbookSet(IWorkbookSet workbookSet)
        {
            this.workbookSet = workbookSet;

            Text = "WorkbookSet";
            Nodes.Clear();

            // Workbooks reads through the workbookSet field, so that field must be assigned before
            // this count is taken.
            int count = Workbooks.Count;
            for (int i = 0; i < count; i++)
            {
                IWorkbook workbook = Workbooks[i];
                this.Nodes.Add(new WorkbookNode(Owner, workbook));
            }

            Owner.TreeView.Nodes.Add(this);
        }

        /// <summary>
        /// Reconciles the children with the set in two passes without rebuilding. The first pass
        /// walks backwards, so a removal never shifts an index not yet visited, and drops every
        /// node whose workbook is no longer in the set.
        /// </summary>
        internal void UpdateWorkbookSet()
        {
            int i = Nodes.Count;
            while (i-- > 0)
            {
                WorkbookNode node = (WorkbookNode)Nodes[i];
                if (!Workbooks.Contains(node.Workbook))
                    Nodes.Remove(node);
            }

            // j is the slot the next workbook's node must occupy. Trace: nodes [A,B,C] and
            // workbooks [C,A,D]. Pass one leaves [A,C]. At k=0, slot 0 holds A, not C, so the
            // existing C node is removed and reinserted at 0, giving [C,A]. At k=1, slot 1 is A,
            // so only its text is refreshed. At k=2, slot 2 is past the end and D has no node, so
            // a new node is inserted, giving [C,A,D].
            int j = 0;
            int count = Workbooks.Count;
            for (int k = 0; k < count; k++)
            {
                IWorkbook workbook = Workbooks[k];

                // Past the end of the children there is no candidate node, which sends the
                // workbook down the find-or-create branch.
                WorkbookNode node = j < Nodes.Count ? (WorkbookNode)Nodes[j] : null;
                if (node == null || node.Workbook != workbook)
                {
                    // FindNode is asked for an existing node for this workbook elsewhere among the
                    // children; a hit is moved into slot j rather than recreated.
                    node = (WorkbookNode)FindNode(workbook);
                    if (node == null)
                    {
                        node = new WorkbookNode(Owner, workbook);
                        // A non-null Tag means a command run from this node expected a new
                        // workbook, so the marker is replaced by the new node. If several
                        // workbooks appear in one update, Tag ends up holding the last one
                        // created.
                        if (Tag != null)
                            Tag = node;
                    }
                    else
                    {
                        Nodes.Remove(node);
                    }
                    Nodes.Insert(j, node);
                }
                else
                    node.Text = workbook.Name;

                ++j;
            }

            // Unlike UpdateDefinedNames and UpdateCustomDocumentProperties, this always passes
            // false as the second argument, even when a new node was stored in Tag.
            UpdateCompleted(false, false);
        }

        /// <summary>
        /// Forwards the refresh to every WorkbookNode child in order; each one reconciles its own
        /// sheet nodes.
        /// </summary>
        internal void UpdateWorkbooks()
        {
            int count = Nodes.Count;
            for (int i = 0; i < count; i++)
                ((WorkbookNode)Nodes[i]).UpdateWorkbook();
        }

        /// <summary>
        /// Each WorkbookNode then refreshes its workbook-level defined names and the defined names
        /// of each worksheet under it.
        /// </summary>
        internal void WorkbookPropertiesCollected()
        {
            int count = Nodes.Count;
            for (int i = 0; i < count; i++)
                ((WorkbookNode)Nodes[i]).WorkbookPropertiesCollected();
        }

        /// <summary>
        /// Each WorkbookNode passes this on to its sheet nodes, which rebuild their header and
        /// footer picture nodes.
        /// </summary>
        internal void WorkbookCalculated()
        {
            int count = Nodes.Count;
            for (int i = 0; i < count; i++)
                ((WorkbookNode)Nodes[i]).WorkbookCalculated();
        }

        /// <summary>
        /// Each WorkbookNode refreshes the Custom Properties branch under its Document Properties
        /// node.
        /// </summary>
        internal void CustomPropertiesChanged()
        {
            int count = Nodes.Count;
            for (int i = 0; i < count; i++)
                ((WorkbookNode)Nodes[i]).CustomPropertiesChanged();
        }

        /// <summary>
        /// Compiled only in DEBUG builds; calls to it are removed elsewhere. It walks the children
        /// in order, casting each to WorkbookNode and reading the workbook at the same index. A
        /// child of another type, or more children than workbooks, throws.
        /// </summary>
        [Conditional("DEBUG")]
        internal void ValidateWorkbookSet()
        {
            int j = 0;
            foreach (TreeNode field in Nodes)
            {
                WorkbookNode node = (WorkbookNode)field;
                IWorkbook workbook = workbookSet.Workbooks[j++];
            }
        }
        #endregion

        #region Properties
        /// <summary>
        /// Read on every access, so it always reflects the current workbookSet field.
        /// </summary>
        IWorkbooks Workbooks { get { return workbookSet.Workbooks; } }
        #endregion
    }
    #endregion

    #region WorkbookNode
    /// <summary>
    /// Node for one workbook. Its sheet nodes come first, in workbook order with very hidden sheets
    /// left out, followed by a Defined Names node and a Document Properties node. A sheet dropped
    /// on this node is aimed at its last sheet node.
    /// </summary>
    private class WorkbookNode : ExplorerNode2
    {
        private IWorkbook workbook;

        #region Constructors
        internal WorkbookNode(ExplorerBase explorer,
            IWorkbook workbook)
            : base(explorer)
        {
            SetWorkbook(workbook);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "Workbook"; } }

        internal override bool CanCreateSheet { get { return true; } }
        /// <summary>
        /// Workbook deletion is enabled by the same AllowEdit and ProtectStructure test that gates
        /// the sheet actions.
        /// </summary>
        internal override bool CanDeleteWorkbook { get { return CanModifyWorkbook(Workbook); } }

        /// <summary>
        /// Tags this node so that UpdateWorkbook can record the new SheetNode, and clears the Tag
        /// if ExecuteCommand reports failure. The second argument is null here, whereas
        /// InsertWorksheet passes the sheet it was invoked on.
        /// </summary>
        internal override void AddWorksheet()
        {
            Tag = "AddWorksheet";
            ExplorerCommands.AddWorksheetCommand command = new ExplorerCommands.AddWorksheetCommand(Workbook, null);
            if (!ExecuteCommand(command))
                Tag = null;
        }

        internal override bool ShowCalculate { get { return true; } }
        /// <summary>
        /// Calculate and Recalculate are enabled only when AllowEdit is false. Both delegate to
        /// Explorer.Calculate; Recalculate uses the overload that takes only the workbook.
        /// </summary>
        internal override bool CanCalculate { get { return !((ExplorerControl)Explorer).AllowEdit; } }

        internal override void Calculate(bool full, bool rebuild)
        {
            Explorer.Calculate(Workbook, full, rebuild);
        }
        internal override bool ShowRecalculate { get { return true; } }
        internal override bool CanRecalculate { get { return !((ExplorerControl)Explorer).AllowEdit; } }

        internal override void Recalculate()
        {
            Explorer.Calculate(Workbook);
        }

        internal override bool ShowCopy { get { return true; } }
        internal override bool CanCopy { get { return !((ExplorerControl)Explorer).AllowEdit; } }

        /// <summary>
        /// Only a SheetNode source is considered; for any other node kind the answer is false
        /// whatever the effect. A copy is accepted even from a sheet in another workbook.
        /// </summary>
        internal override bool CanDrop(ExplorerNode source, DragDropEffects effect)
        {
            if (source is SheetNode)
            {
                if (effect == DragDropEffects.Copy)
                    return true;
                //
                // Don't allow a no-op, or moving a worksheet from one workbook
                // to another.  Only allow that if copying.
                //
                SheetNode sheetNode = (SheetNode)source;
                // LastSheetNode is recomputed on each call. The comparison is therefore against
                // the sheet currently last among this node's children, which skips very hidden
                // sheets, rather than against the workbook's last sheet.
                return sheetNode != LastSheetNode &&
                    sheetNode.Sheet.Workbook == workbook;
            }

            return false;
        }

        /// <summary>
        /// Both branches use the last sheet node's sheet as the destination and pass false as the
        /// third argument, whereas SheetNode.Drop passes its own sheet and true. A move tags this
        /// node with the dragged node; a copy tags it with "CopySheet" so UpdateWorkbook can store
        /// the copy's new node. Either Tag is cleared if the command fails, and effects other than
        /// Move or Copy do nothing.
        /// </summary>
        internal override void Drop(ExplorerNode source, DragDropEffects effect)
        {
            if (source is SheetNode)
            {
                SheetNode sheetNode = (SheetNode)source;
                ISheet sourceSheet = sheetNode.Sheet;
                ISheet destinationSheet = LastSheetNode.Sheet;
                if (effect == DragDropEffects.Move)
                {
                    Tag = sheetNode;
                    SheetCommands.MoveSheetCommand command = new SheetCommands.MoveSheetCommand(sourceSheet, destinationSheet, false);
                    if (!ExecuteCommand(command))
                        Tag = null;
                }
                else if (effect == DragDropEffects.Copy)
                {
                    Tag = "CopySheet";
                    SheetCommands.CopySheetCommand command = new SheetCommands.CopySheetCommand(sourceSheet, destinationSheet, false);
                    if (!ExecuteCommand(command))
                        Tag = null;
                }
            }
        }

        internal override object GetTarget()
        {
            return workbook;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(WorkbookPropertyTreeNode));
            if (node == null)
            {
                node = new WorkbookPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((WorkbookPropertyTreeNode)node).Set(workbook);
        }
        #endregion

        #region Accessors
        /// <summary>
        /// Read through Workbook on each access, so it follows the current workbook field.
        /// </summary>
        internal ISheets Sheets { get { return Workbook.Sheets; } }
        internal IWorkbook Workbook { get { return workbook; } }
        #endregion

        #region Methods
        /// <summary>
        /// Rebuilds the children: a SheetNode for every sheet that is not very hidden, in workbook
        /// order, then the fixed Defined Names and Document Properties nodes. This order matters,
        /// because UpdateWorkbook places sheet nodes by position ahead of the fixed nodes.
        /// </summary>
        internal void SetWorkbook(IWorkbook workbook)
        {
            this.workbook = workbook;

            Text = workbook.Name;
            Nodes.Clear();

            int count = Sheets.Count;
            for (int i = 0; i < count; i++)
            {
                ISheet sheet = Sheets[i];
                // Hidden sheets still get nodes; only VeryHidden ones, which HideSheet produces,
                // are left out.
                if (sheet.Visible != SheetVisibility.VeryHidden)
                    Nodes.Add(new SheetNode(Owner, sheet));
            }

            Nodes.Add(new DefinedNamesNode(Owner, workbook));
            Nodes.Add(new DocumentPropertiesNode(Owner, workbook));
        }

        /// <summary>
        /// Scans all the children and keeps the last SheetNode it sees; it returns null when no
        /// child is a SheetNode.
        /// </summary>
        SheetNode LastSheetNode
        {
            get
            {
                SheetNode lastSheetNode = null;
                for (int i = 0; i < Nodes.Count; i++)
                {
                    TreeNode node = Nodes[i];
                    if (node is SheetNode)
                        lastSheetNode = (SheetNode)node;
                }
                return lastSheetNode;
            }
        }

        /// <summary>
        /// Looks up the child by the string "DefinedNames", the same string DefinedNamesNode
        /// returns as its Key.
        /// </summary>
        DefinedNamesNode DefinedNames { get { return (DefinedNamesNode)Nodes["DefinedNames"]; } }

        /// <summary>
        /// Depends on DocumentPropertiesNode.SetWorkbook adding DocumentStatisticsNode first and
        /// CustomPropertiesNode second, so index 1 is the custom properties branch. Changing the
        /// order of those adds breaks this cast.
        /// </summary>
        CustomPropertiesNode CustomProperties { get { return (CustomPropertiesNode)((DocumentPropertiesNode)Nodes["DocumentProperties"]).Nodes[1]; } }

        /// <summary>
        /// Runs the same two-pass reconciliation as UpdateWorkbookSet but touches only SheetNode
        /// children. The backward pass removes sheet nodes whose sheet is gone or is now very
        /// hidden. The fixed Defined Names and Document Properties nodes are skipped because the as
        /// cast yields null for them.
        /// </summary>
        internal void UpdateWorkbook()
        {
            int i = Nodes.Count;
            while (i-- > 0)
            {
                SheetNode node = Nodes[i] as SheetNode;
                if (node != null)
                {
                    ISheet sheet = node.Sheet;
                    if (!Sheets.Contains(sheet) || sheet.Visible == SheetVisibility.VeryHidden)
                        Nodes.Remove(node);
                }
            }

            int j = 0;
            int count = Sheets.Count;
            for (int k = 0; k < count; k++)
            {
                ISheet sheet = Sheets[k];
                if (sheet.Visible != SheetVisibility.VeryHidden)
                {
                    // j counts only the sheet nodes placed so far, so inserting at j keeps every
                    // sheet node ahead of the two fixed nodes. When slot j holds the Defined Names
                    // node, the as cast gives null and the sheet goes through FindNode or
                    // creation. Example: children [S1, Names, Props] with sheets [S1, S2] gives a
                    // new node at slot 1, so [S1, S2, Names, Props].
                    SheetNode node = (j < Nodes.Count ? Nodes[j] : null) as SheetNode;
                    if (node == null || node.Sheet != sheet)
                    {
                        node = (SheetNode)FindNode(sheet);
                        if (node == null)
                        {
                            node = new SheetNode(Owner, sheet);
                            // If AddWorksheet, InsertWorksheet, CopySheet or a drop left a marker
                            // on this node, the newly created sheet node replaces it in Tag.
                            if (Tag != null)
                                Tag = node;
                        }
                        else
                        {
                            Nodes.Remove(node);
                        }
                        Nodes.Insert(j, node);
                    }
                    else
                        node.Text = sheet.Name;

                    ++j;
                }
            }

            UpdateCompleted(false, false);
        }

        /// <summary>
        /// The workbook-level names are refreshed first, then each worksheet's names through its
        /// SheetNode. The fixed nodes are passed over by the as cast.
        /// </summary>
        internal void WorkbookPropertiesCollected()
        {
            DefinedNames.UpdateDefinedNames();

            int count = Nodes.Count;
            for (int i = 0; i < count; i++)
            {
                SheetNode sheetNode = Nodes[i] as SheetNode;
                if (sheetNode != null)
                    sheetNode.WorksheetPropertiesCollected();
            }
        }

        /// <summary>
        /// Only sheet nodes react to calculation; the Defined Names and Document Properties
        /// children are not notified.
        /// </summary>
        internal void WorkbookCalculated()
        {
            int count = Nodes.Count;
            for (int i = 0; i < count; i++)
            {
                SheetNode sheetNode = Nodes[i] as SheetNode;
                if (sheetNode != null)
                    sheetNode.WorksheetCalculated();
            }
        }

        /// <summary>
        /// Reaches the custom properties node through the Document Properties child at its fixed
        /// index.
        /// </summary>
        internal void CustomPropertiesChanged()
        {
            CustomProperties.UpdateCustomDocumentProperties();
        }

        /// <summary>
        /// DEBUG-only walk that, for each sheet node, advances j past very hidden sheets, mirroring
        /// the rule SetWorkbook uses to skip them. It indexes Sheets directly, so more sheet nodes
        /// than eligible sheets throws.
        /// </summary>
        [Conditional("DEBUG")]
        internal void ValidateWorkbook()
        {
            int j = 0;
            foreach (TreeNode treeNode in Nodes)
            {
                SheetNode sheetNode = treeNode as SheetNode;
                if (sheetNode != null)
                {
                    ISheet sheet = Sheets[j++];
                    while (sheet.Visible == SheetVisibility.VeryHidden)
                        sheet = Sheets[j++];
                }
            }
        }
        #endregion

    }
    #endregion

    #region SheetNode
    /// <summary>
    /// Node for one sheet, which is either a worksheet or a chart sheet. Worksheets get Defined
    /// Names, Outline and Page Setup children, while chart sheets get none, which is why the
    /// worksheet-only methods check Worksheet first. Most edit actions are gated by
    /// CanModifyWorkbook on the sheet's workbook.
    /// </summary>
    private class SheetNode : ExplorerNode2
    {
        private ISheet sheet;

        #region Constructors
        internal SheetNode(ExplorerBase explorer,
            ISheet sheet)
            : base(explorer)
        {
            SetSheet(sheet);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "Sheet"; } }

        internal override bool ShowDelete { get { return true; } }
        internal override bool CanDelete { get { return CanModifyWorkbook(Workbook); } }

        /// <summary>
        /// No Tag is set, because a deletion creates no node that needs to be recorded.
        /// </summary>
        internal override void Delete()
        {
            ExecuteCommand(new SheetCommands.DeleteSheetCommand(sheet));
        }

        internal override bool ShowCopySheet { get { return true; } }
        internal override bool CanCopySheet { get { return CanModifyWorkbook(Workbook); } }

        /// <summary>
        /// The marker goes on the parent WorkbookNode, because the copy appears among its children
        /// and its UpdateWorkbook is where a new SheetNode replaces the marker. This sheet is both
        /// the source and the destination of the copy.
        /// </summary>
        internal override void CopySheet()
        {
            Parent.Tag = "CopySheet";
            SheetCommands.CopySheetCommand command = new SheetCommands.CopySheetCommand(sheet, sheet, false);
            if (!ExecuteCommand(command))
                Parent.Tag = null;
        }

        internal override bool ShowInsertWorksheet { get { return true; } }
        internal override bool CanInsertWorksheet { get { return CanModifyWorkbook(Workbook); } }

        /// <summary>
        /// As in CopySheet, the parent is marked, because the new worksheet's node is created by
        /// the parent's reconciliation. This sheet is passed as the position argument.
        /// </summary>
        internal override void InsertWorksheet()
        {
            Parent.Tag = "InsertWorksheet";
            ExplorerCommands.AddWorksheetCommand command = new ExplorerCommands.AddWorksheetCommand(Workbook, Sheet);
            if (!ExecuteCommand(command))
                Parent.Tag = null;
        }

        internal override bool ShowHideSheet { get { return true; } }
        internal override bool CanHideSheet { get { return CanModifyWorkbook(Workbook); } }

        /// <summary>
        /// Sets VeryHidden rather than Hidden, so the sheet drops out of the tree: UpdateWorkbook
        /// removes nodes for very hidden sheets, and SetWorkbook never creates them.
        /// </summary>
        internal override void HideSheet()
        {
            ExecuteCommand(new SheetCommands.SheetVisibilityCommand(sheet, SheetVisibility.VeryHidden));
        }

        internal override bool ShowLabelEdit { get { return true; } }
        internal override bool CanLabelEdit { get { return CanModifyWorkbook(Workbook); } }
        /// <summary>
        /// Null or empty text is rejected without running a command. Otherwise the result is
        /// whatever ExecuteCommand reports, so a rename the command refuses also returns false.
        /// </summary>
        internal override bool ApplyLabelEdit(string name)
        {
            if (name == null || name.Length == 0)
                return false;
            return ExecuteCommand(new SheetCommands.RenameSheetCommand(sheet, name));
        }

        internal override bool ShowCopy { get { return true; } }
        internal override bool CanCopy { get { return !((ExplorerControl)Explorer).AllowEdit; } }

        /// <summary>
        /// Copy drags are always allowed, and move drags need at least two visible sheets. Example:
        /// one visible sheet plus one hidden sheet counts as 1, so that sheet can be copied but not
        /// moved.
        /// </summary>
        internal override bool CanDrag(DragDropEffects effect)
        {
            return effect == DragDropEffects.Copy || CanDragMove;
        }

        /// <summary>
        /// Rejects sources that are not sheet nodes, and rejects dropping a sheet on itself for
        /// either effect.
        /// </summary>
        internal override bool CanDrop(ExplorerNode source, DragDropEffects effect)
        {
            if (source is SheetNode)
            {
                SheetNode sourceNode = (SheetNode)source;
                if (sourceNode != this)
                {
                    if (effect == DragDropEffects.Copy)
                        return true;
                    //
                    // Don't allow a no-op, or moving a worksheet from one
                    // workbook to another.  Only allow that if copying.
                    //
                    return sourceNode.Workbook == this.Workbook;
                }
            }

            return false;
        }

        /// <summary>
        /// The marker goes on the parent WorkbookNode, as in CopySheet; for a move it is the
        /// dragged node itself. The destination is this sheet with true as the third argument,
        /// unlike WorkbookNode.Drop.
        /// </summary>
        internal override void Drop(ExplorerNode source, DragDropEffects effect)
        {
            if (source is SheetNode)
            {
                SheetNode sheetNode = (SheetNode)source;
                ISheet sourceSheet = sheetNode.Sheet;
                //
                // Copy or move...
                //
                if (effect == DragDropEffects.Move)
                {
                    Parent.Tag = sheetNode;
                    SheetCommands.MoveSheetCommand command = new SheetCommands.MoveSheetCommand(sourceSheet, sheet, true);
                    if (!ExecuteCommand(command))
                        Parent.Tag = null;
                }
                else if (effect == DragDropEffects.Copy)
                {
                    Parent.Tag = "CopySheet";
                    SheetCommands.CopySheetCommand command = new SheetCommands.CopySheetCommand(sourceSheet, sheet, true);
                    if (!ExecuteCommand(command))
                        Parent.Tag = null;
                }
            }
        }

        internal override object GetTarget()
        {
            return sheet;
        }

        /// <summary>
        /// Picks the property node kind from the sheet type. A worksheet uses the cached
        /// WorksheetPropertyTreeNode; anything else is treated as a chart sheet and uses
        /// ChartPropertyTreeNode.
        /// </summary>
        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node;
            if (Worksheet != null)
            {
                node = cache.Find(typeof(WorksheetPropertyTreeNode));
                if (node == null)
                {
                    node = new WorksheetPropertyTreeNode(Explorer);
                    cache.Add(node);
                }
            }
            else
            {
                node = cache.Find(typeof(ChartPropertyTreeNode));
                if (node == null)
                {
                    node = new ChartPropertyTreeNode(Explorer);
                    cache.Add(node);
                }
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            // Dispatches on the property node's type; any node that is not a
            // WorksheetPropertyTreeNode is cast to ChartPropertyTreeNode and given ChartSheet.
            if (node is WorksheetPropertyTreeNode)
                ((WorksheetPropertyTreeNode)node).Set(Worksheet);
            else
                ((ChartPropertyTreeNode)node).Set(ChartSheet);
        }
        #endregion

        #region Accessors
        internal ISheet Sheet { get { return sheet; } }
        /// <summary>
        /// These as casts return null for the other kind of sheet, and Get and SetSheet use that
        /// null to choose a branch.
        /// </summary>
        internal IChartSheet ChartSheet { get { return sheet as IChartSheet; } }
        internal IWorksheet Worksheet { get { return sheet as IWorksheet; } }
        #endregion

        #region Methods
        /// <summary>
        /// Chart sheets end up with no children, since the three worksheet branches are added only
        /// when the as cast succeeds.
        /// </summary>
        internal void SetSheet(ISheet sheet)
        {
            this.sheet = sheet;

            Text = sheet.Name;

            Nodes.Clear();

            IWorksheet worksheet = Worksheet;
            if (worksheet != null)
            {
                Nodes.Add(new DefinedNamesNode(Owner, worksheet));
                Nodes.Add(new OutlineNode(Owner, worksheet));
                Nodes.Add(new PageSetupNode(Owner, worksheet));
            }
        }

        /// <summary>
        /// A chart sheet has no Defined Names child, so the lookup would yield null; the Worksheet
        /// check avoids calling through it.
        /// </summary>
        internal void WorksheetPropertiesCollected()
        {
            if (Worksheet != null)
                DefinedNames.UpdateDefinedNames();
        }

        /// <summary>
        /// Only worksheets own a PageSetup child, looked up by the string its node returns as Key.
        /// </summary>
        internal void WorksheetCalculated()
        {
            if (Worksheet != null)
                ((PageSetupNode)Nodes["PageSetup"]).WorksheetCalculated();
        }

        IWorkbook Workbook { get { return sheet.Workbook; } }

        bool CanDragMove { get { return VisibleSheetCount > 1; } }

        DefinedNamesNode DefinedNames { get { return (DefinedNamesNode)Nodes["DefinedNames"]; } }

        DocumentPropertiesNode DocumentProperties { get { return (DocumentPropertiesNode)Nodes["DocumentProperties"]; } }

        /// <summary>
        /// Counts only sheets whose Visible is exactly SheetVisibility.Visible, so hidden and very
        /// hidden sheets are excluded. It walks the workbook's sheets on every access.
        /// </summary>
        int VisibleSheetCount
        {
            get
            {
                int count = 0;
                ISheets sheets = Workbook.Sheets;
                for (int i = 0; i < sheets.Count; i++)
                    if (sheets[i].Visible == SheetVisibility.Visible)
                        count++;
                return count;
            }
        }
        #endregion
    }
    #endregion

    #region DefinedNamesNode
    /// <summary>
    /// Lists the visible names from either a workbook's or a worksheet's INames. Which constructor
    /// ran sets the scope, and it is recorded by which of the workbook and worksheet fields is
    /// non-null.
    /// </summary>
    private class DefinedNamesNode : ExplorerNode2
    {
        /// <summary>
        /// names is the collection shown. Each constructor sets only one of workbook and worksheet,
        /// and IsWorksheet tests the worksheet field.
        /// </summary>
        private INames names;
        private IWorkbook workbook;
        private IWorksheet worksheet;

        #region Constructors
        internal DefinedNamesNode(ExplorerBase explorer,
            IWorkbook workbook)
            : base(explorer)
        {
            this.workbook = workbook;
            SetDefinedNames(workbook.Names);
        }
        internal DefinedNamesNode(ExplorerBase explorer,
            IWorksheet worksheet)
            : base(explorer)
        {
            this.worksheet = worksheet;
            SetDefinedNames(worksheet.Names);
        }
        #endregion

        #region Overrides
        /// <summary>
        /// This string matches the index used by the Nodes["DefinedNames"] lookups in WorkbookNode
        /// and SheetNode.
        /// </summary>
        internal override string Key { get { return "DefinedNames"; } }

        internal override bool ShowAddDefinedName { get { return true; } }
        internal override bool CanAddDefinedName { get { return AddDefinedNameEnabled; } }

        /// <summary>
        /// Builds an AddNameCommand with a starting range. That is the editor's selected cell if
        /// there is one; otherwise it is the cell at row 0, column 0 of this node's worksheet, or,
        /// for workbook scope, of the workbook's first worksheet. The range stays null if that
        /// worksheet lookup returns null. The finally block makes EndUpdate run even if the command
        /// throws.
        /// </summary>
        internal override void AddDefinedName()
        {
            base.BeginUpdate();
            try
            {
                IRange range = Editor.SelectedCell;
                if (range == null)
                {
                    if (IsWorksheet)
                        range = Worksheet.Cells[0, 0];
                    else
                    {
                        IWorksheet sheet = Workbook.Worksheets[0];
                        if (sheet != null)
                            range = sheet.Cells[0, 0];
                    }
                }
                // The marker lets UpdateDefinedNames put the newly created name node into Tag and
                // report the addition.
                Tag = "AddDefinedName";
                ExplorerCommands.AddNameCommand command = new ExplorerCommands.AddNameCommand(Workbook, names, range);
                if (!ExecuteCommand(command))
                    Tag = null;
            }
            finally
            {
                base.EndUpdate();
            }
        }

        internal override object GetTarget()
        {
            return names;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(DefinedNamesPropertyTreeNode));
            if (node == null)
            {
                node = new DefinedNamesPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((DefinedNamesPropertyTreeNode)node).Set(names);
        }
        #endregion

        #region Accessors
        /// <summary>
        /// Always false when AllowEdit is true. Otherwise the relevant worksheet is this node's own
        /// for sheet scope, or the workbook's active worksheet for workbook scope. Names can be
        /// added only if that worksheet exists and its contents are not protected. Child
        /// DefinedNameNodes reuse this for delete and rename.
        /// </summary>
        internal bool AddDefinedNameEnabled
        {
            get
            {
                if (((ExplorerControl)Explorer).AllowEdit)
                    return false;
                IWorksheet w = IsWorksheet ? worksheet : workbook.ActiveWorksheet;
                return w != null && !w.ProtectContents;
            }
        }
        internal bool IsWorksheet { get { return Worksheet != null; } }
        /// <summary>
        /// For sheet scope the workbook comes from the worksheet, since the workbook field is left
        /// unset by that constructor.
        /// </summary>
        internal IWorkbook Workbook { get { return IsWorksheet ? Worksheet.Workbook : workbook; } }
        internal IWorksheet Worksheet { get { return worksheet; } }
        #endregion

        #region Methods
        /// <summary>
        /// Rebuilds from scratch, skipping names whose Visible is false, so hidden names never
        /// appear as children.
        /// </summary>
        internal void SetDefinedNames(INames names)
        {
            this.names = names;

            Text = "Defined Names";
            Nodes.Clear();
            int count = names.Count;
            for (int i = 0; i < count; i++)
            {
                IName name = names[i];
                if (name.Visible)
                    Nodes.Add(new DefinedNameNode(Owner, name));
            }
        }

        /// <summary>
        /// Reconciles the same way UpdateWorkbookSet does, but filters by Visible, and it calls
        /// SetDefinedName on every node that is kept or moved so its text follows renames. The
        /// backward pass casts each child to DefinedNameNode, which holds because only
        /// DefinedNameNodes are added here.
        /// </summary>
        internal void UpdateDefinedNames()
        {
            int i = Nodes.Count;
            while (i-- > 0)
            {
                DefinedNameNode node = (DefinedNameNode)Nodes[i];
                IName name = node.DefinedName;
                if (!names.Contains(name) || !name.Visible)
                    Nodes.Remove(node);
            }

            int j = 0;
            // Becomes true only when a new node was created while a marker was set, and is passed
            // on to UpdateCompleted.
            bool add = false;
            int count = names.Count;
            for (int k = 0; k < count; k++)
            {
                IName name = names[k];
                if (name.Visible)
                {
                    DefinedNameNode node = j < Nodes.Count ? (DefinedNameNode)Nodes[j] : null;
                    if (node == null || node.DefinedName != name)
                    {
                        node = (DefinedNameNode)FindNode(name);
                        if (node == null)
                        {
                            node = new DefinedNameNode(Owner, name);
                            if (Tag != null)
                            {
                                Tag = node;
                                add = true;
                            }
                        }
                        else
                        {
                            // SetDefinedName refreshes the text and clears any children before the
                            // node is moved into slot j.
                            node.SetDefinedName(name);
                            Nodes.Remove(node);
                        }
                        Nodes.Insert(j, node);
                    }
                    else
                        node.SetDefinedName(name);
    
                    ++j;
                }
            }

            UpdateCompleted(false, add);
        }

        /// <summary>
        /// DEBUG-only walk that skips invisible names the same way SetDefinedNames does. It casts
        /// every child to DefinedNameNode and throws if there are more children than visible names.
        /// </summary>
        [Conditional("DEBUG")]
        internal void ValidateDefinedNames()
        {
            int j = 0;
            foreach (TreeNode field in Nodes)
            {
                DefinedNameNode node = (DefinedNameNode)field;
                IName name = names[j++];
                while (!name.Visible)
                    name = names[j++];
            }
        }
        #endregion
    }
    #endregion

    #region DefinedNameNode
    /// <summary>
    /// Leaf for a single IName. Its parent must be a DefinedNamesNode, because Workbook and the
    /// Can* checks cast Parent to that type.
    /// </summary>
    private class DefinedNameNode : ExplorerNode2
    {
        private IName definedName;

        #region Constructors
        internal DefinedNameNode(ExplorerBase explorer, IName name)
            : base(explorer)
        {
            SetDefinedName(name);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "DefinedName"; } }

        internal override bool ShowDelete { get { return true; } }
        /// <summary>
        /// Delete and rename follow the parent's AddDefinedNameEnabled, so they share its AllowEdit
        /// and ProtectContents rules.
        /// </summary>
        internal override bool CanDelete { get { return DefinedNames.AddDefinedNameEnabled; } }

        internal override void Delete()
        {
            ExecuteCommand(new ExplorerCommands.DeleteNameCommand(Workbook, definedName));
        }

        internal override bool ShowLabelEdit { get { return true; } }
        internal override bool CanLabelEdit { get { return DefinedNames.AddDefinedNameEnabled; } }
        /// <summary>
        /// Rejects empty text, then marks the parent with this node before renaming, so the
        /// parent's reconciliation starts with a non-null Tag. The marker is cleared if the command
        /// fails, and the command's result is returned.
        /// </summary>
        internal override bool ApplyLabelEdit(string name)
        {
            if (name == null || name.Length == 0)
                return false;
            Parent.Tag = this;
            ExplorerCommands.RenameNameCommand command = new ExplorerCommands.RenameNameCommand(Workbook, definedName, name);
            bool retval = ExecuteCommand(command);
            if (!retval)
                Parent.Tag = null;
            return retval;
        }

        internal override object GetTarget()
        {
            return definedName;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(DefinedNamePropertyTreeNode));
            if (node == null)
            {
                node = new DefinedNamePropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((DefinedNamePropertyTreeNode)node).Set(definedName);
        }
        #endregion

        #region Methods
        /// <summary>
        /// Sets the node text to the name's current Name; this is called again during
        /// reconciliation to pick up renames.
        /// </summary>
        internal void SetDefinedName(IName name)
        {
            this.definedName = name;
            Text = name.Name;
            Nodes.Clear();
        }
        #endregion

        #region Accessors
        internal IName DefinedName { get { return definedName; } }
        internal IWorkbook Workbook { get { return DefinedNames.Workbook; } }
        #endregion

        #region Methods
        DefinedNamesNode DefinedNames { get { return (DefinedNamesNode)Parent; } }
        #endregion
    }
    #endregion

    #region DocumentPropertiesNode
    /// <summary>
    /// Groups two fixed children, statistics and custom properties, in that order. Its own target
    /// and the statistics node's target are both the workbook's built-in document properties.
    /// </summary>
    private class DocumentPropertiesNode : ExplorerNode2
    {
        private IWorkbook workbook;

        #region Constructors
        internal DocumentPropertiesNode(ExplorerBase explorer,
            IWorkbook workbook)
            : base(explorer)
        {
            SetWorkbook(workbook);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "DocumentProperties"; } }

        internal override object GetTarget()
        {
            return workbook.BuiltinDocumentProperties;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(DocumentPropertiesPropertyTreeNode));
            if (node == null)
            {
                node = new DocumentPropertiesPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((DocumentPropertiesPropertyTreeNode)node).Set(workbook);
        }
        #endregion

        #region Methods
        internal void SetWorkbook(IWorkbook workbook)
        {
            this.workbook = workbook;

            Text = "Document Properties";
            Nodes.Clear();

            Nodes.Add(new DocumentStatisticsNode(Owner, workbook));
            Nodes.Add(new CustomPropertiesNode(Owner, workbook));
        }

        /// <summary>
        /// DEBUG-only hook with an empty body; calls to it are removed outside DEBUG builds.
        /// </summary>
        [Conditional("DEBUG")]
        internal void ValidateDocumentProperties()
        {
        }
        #endregion
    }
    #endregion

    #region DocumentStatisticsNode
    /// <summary>
    /// Leaf whose target, like its parent's, is the built-in document properties, while its
    /// property node is bound to the workbook itself.
    /// </summary>
    private class DocumentStatisticsNode : ExplorerNode2
    {
        private IWorkbook workbook;

        #region Constructors
        internal DocumentStatisticsNode(ExplorerBase explorer,
            IWorkbook workbook)
            : base(explorer)
        {
            this.workbook = workbook;
            Set();
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "DocumentStatistics"; } }

        internal override object GetTarget()
        {
            return workbook.BuiltinDocumentProperties;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(DocumentStatisticsPropertyTreeNode));
            if (node == null)
            {
                node = new DocumentStatisticsPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((DocumentStatisticsPropertyTreeNode)node).Set(workbook);
        }
        #endregion

        #region Methods
        /// <summary>
        /// Only sets the label and clears the children; nothing ever adds children to this node.
        /// </summary>
        internal void Set()
        {
            Text = "Document Statistics";
            Nodes.Clear();
        }

        [Conditional("DEBUG")]
        internal void ValidateDocumentStatistics()
        {
        }
        #endregion
    }
    #endregion

    #region CustomPropertiesNode
    /// <summary>
    /// Lists one CustomPropertyNode per custom document property. The workbook is held as
    /// WorkbookImpl because the collection is read through GetCustomProperties, which every
    /// accessor here calls afresh.
    /// </summary>
    private class CustomPropertiesNode : ExplorerNode2
    {
        private WorkbookImpl workbook;

        #region Constructors
        internal CustomPropertiesNode(ExplorerBase explorer,
            IWorkbook workbook)
            : base(explorer)
        {
            // A workbook that is not a WorkbookImpl makes this cast throw InvalidCastException
            // during construction.
            this.workbook = (WorkbookImpl)workbook;
            Set();
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "CustomDocumentProperties"; } }

        internal override bool ShowAddCustomProperty { get { return true; } }
        /// <summary>
        /// Always true, unlike the children's delete and rename, which follow AddEnabled.
        /// </summary>
        internal override bool CanAddCustomProperty { get { return true; } }

        /// <summary>
        /// Marks this node before the command, so UpdateCustomDocumentProperties can store the new
        /// property's node in Tag. The finally block guarantees EndUpdate even if the command
        /// throws.
        /// </summary>
        internal override void AddCustomProperty()
        {
            BeginUpdate();
            try
            {
                Tag = "AddCustomDocumentProperty";
                ExplorerCommands.AddCustomPropertyCommand command = new ExplorerCommands.AddCustomPropertyCommand(workbook, null, string.Empty);
                if (!ExecuteCommand(command))
                    Tag = null;
            }
            finally
            {
                EndUpdate();
            }
        }

        internal override object GetTarget()
        {
            return workbook.GetCustomProperties();
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(CustomDocumentPropertiesPropertyTreeNode));
            if (node == null)
            {
                node = new CustomDocumentPropertiesPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        /// <summary>
        /// Reads the collection afresh rather than from a stored copy, so the property node sees
        /// the workbook's current collection.
        /// </summary>
        internal override void Set(PropertyTreeNode node)
        {
            ((CustomDocumentPropertiesPropertyTreeNode)node).Set(workbook.GetCustomProperties());
        }
        #endregion

        #region Methods
        /// <summary>
        /// Unlike defined names, no filter is applied: every custom property gets a node, in
        /// collection order.
        /// </summary>
        internal void Set()
        {
            Text = "Custom Properties";
            Nodes.Clear();

            DocumentPropertiesImpl customDocumentProperties = CustomDocumentProperties;
            for (int i = 0; i < customDocumentProperties.Count; i++)
                Nodes.Add(new CustomPropertyNode(Owner, customDocumentProperties.GetItem(i)));
        }

        internal WorkbookImpl Workbook { get { return workbook; } }
        internal DocumentPropertiesImpl CustomDocumentProperties { get { return workbook.GetCustomProperties(); } }
        /// <summary>
        /// Gates the delete and rename actions of the child nodes; it depends only on AllowEdit
        /// being false.
        /// </summary>
        internal bool AddEnabled { get { return !((ExplorerControl)Explorer).AllowEdit; } }

        /// <summary>
        /// Runs the same two-pass reconciliation as the other Update methods, comparing property
        /// objects by reference. There is no visibility filter, so every property keeps a slot. add
        /// is set only when a newly created node replaced a marker.
        /// </summary>
        internal void UpdateCustomDocumentProperties()
        {
            DocumentPropertiesImpl customDocumentProperties = CustomDocumentProperties;

            int i = Nodes.Count;
            while (i-- > 0)
            {
                CustomPropertyNode node = (CustomPropertyNode)Nodes[i];
                DocumentPropertyImpl customDocumentProperty = node.CustomDocumentProperty;
                if (!customDocumentProperties.Contains(customDocumentProperty))
                    Nodes.Remove(node);
            }

            int j = 0;
            bool add = false;
            for (int k = 0; k < CustomDocumentProperties.Count; k++)
            {
                DocumentPropertyImpl customDocumentProperty = CustomDocumentProperties.GetItem(k);
                // When slot j is past the end or holds another property, the property goes through
                // FindNode or creation, as in the other Update methods.
                CustomPropertyNode node = j < Nodes.Count ? (CustomPropertyNode)Nodes[j] : null;
                if (node == null || node.CustomDocumentProperty != customDocumentProperty)
                {
                    node = (CustomPropertyNode)FindNode(customDocumentProperty);
                    if (node == null)
                    {
                        node = new CustomPropertyNode(Owner, customDocumentProperty);
                        if (Tag != null)
                        {
                            Tag = node;
                            add = true;
                        }
                    }
                    else
                    {
                        // The text is refreshed before the node is moved into slot j, so a renamed
                        // property shows its new name.
                        node.SetCustomDocumentProperty(customDocumentProperty);
                        Nodes.Remove(node);
                    }
                    Nodes.Insert(j, node);
                }
                else
                    node.SetCustomDocumentProperty(customDocumentProperty);

                ++j;
            }

            UpdateCompleted(false, add);
        }

        [Conditional("DEBUG")]
        internal void ValidateCustomDocumentProperties()
        {
        }
        #endregion
    }
    #endregion

    #region CustomPropertyNode
    /// <summary>
    /// Leaf for one custom property. Parent must be a CustomPropertiesNode, which supplies the
    /// workbook and the AddEnabled gate for delete and rename.
    /// </summary>
    private class CustomPropertyNode : ExplorerNode2
    {
        private DocumentPropertyImpl customDocumentProperty;

        #region Constructors
        internal CustomPropertyNode(ExplorerBase explorer,
            DocumentPropertyImpl customDocumentProperty)
            : base(explorer)
        {
            SetCustomDocumentProperty(customDocumentProperty);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "CustomDocumentProperty"; } }

        internal override bool ShowDelete { get { return true; } }
        internal override bool CanDelete { get { return CustomDocumentProperties.AddEnabled; } }

        internal override void Delete()
        {
            ExecuteCommand(new ExplorerCommands.DeleteCustomPropertyCommand(Workbook, customDocumentProperty));
        }

        internal override bool ShowLabelEdit { get { return true; } }
        internal override bool CanLabelEdit { get { return CustomDocumentProperties.AddEnabled; } }
        /// <summary>
        /// Checks run in this order: empty text fails; an unchanged name succeeds without running a
        /// command; a name already present in the property's Properties collection fails; only then
        /// is a rename command run, with the parent marked. Example: renaming "Status" to "Status"
        /// returns true at once, while renaming it to an existing "Stage" returns false.
        /// </summary>
        internal override bool ApplyLabelEdit(string name)
        {
            if (name == null || name.Length == 0)
                return false;
            if (customDocumentProperty.Name == name)
                return true;
            if (customDocumentProperty.Properties.ContainsName(name))
                return false;
            Parent.Tag = this;
            ExplorerCommands.RenameCustomPropertyCommand command = new ExplorerCommands.RenameCustomPropertyCommand(Workbook, customDocumentProperty, name);
            bool retval = ExecuteCommand(command);
            if (!retval)
                Parent.Tag = null;
            return retval;
        }

        internal override object GetTarget()
        {
            return customDocumentProperty;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(CustomDocumentPropertyPropertyTreeNode));
            if (node == null)
            {
                node = new CustomDocumentPropertyPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((CustomDocumentPropertyPropertyTreeNode)node).Set(customDocumentProperty);
        }
        #endregion

        #region Methods
        /// <summary>
        /// Called both at construction and during reconciliation, so the text always follows the
        /// property's current Name.
        /// </summary>
        internal void SetCustomDocumentProperty(DocumentPropertyImpl customDocumentProperty)
        {
            this.customDocumentProperty = customDocumentProperty;
            Text = customDocumentProperty.Name;
            Nodes.Clear();
        }
        #endregion

        #region Accessors
        internal DocumentPropertyImpl CustomDocumentProperty { get { return customDocumentProperty; } }
        internal IWorkbook Workbook { get { return CustomDocumentProperties.Workbook; } }
        #endregion

        #region Methods
        CustomPropertiesNode CustomDocumentProperties { get { return (CustomPropertiesNode)Parent; } }
        #endregion
    }
    #endregion

    #region OutlineNode
    /// <summary>
    /// Leaf whose target is the worksheet's Outline, while its property node is bound to the
    /// worksheet itself.
    /// </summary>
    private class OutlineNode : ExplorerNode2
    {
        private IWorksheet worksheet;

        #region Constructors
        internal OutlineNode(ExplorerBase explorer,
            IWorksheet worksheet)
            : base(explorer)
        {
            Set(worksheet);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "Outline"; } }

        internal override object GetTarget()
        {
            return worksheet.Outline;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(OutlinePropertyTreeNode));
            if (node == null)
            {
                node = new OutlinePropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((OutlinePropertyTreeNode)node).Set(worksheet);
        }
        #endregion

        #region Methods
        internal void Set(IWorksheet worksheet)
        {
            this.worksheet = worksheet;
            Text = "Outline";
            Nodes.Clear();
        }
        #endregion
    }
    #endregion

    #region PageSetupNode
    /// <summary>
    /// Builds four fixed children in order: margins, header, footer and sheet. WorksheetCalculated
    /// looks up the header and footer children by the same strings their Key properties return.
    /// </summary>
    private class PageSetupNode : ExplorerNode2
    {
        private IWorksheet worksheet;

        #region Constructors
        internal PageSetupNode(ExplorerBase explorer,
            IWorksheet worksheet)
            : base(explorer)
        {
            Set(worksheet);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "PageSetup"; } }

        internal override object GetTarget()
        {
            return worksheet.PageSetup;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(PageSetupPropertyTreeNode));
            if (node == null)
            {
                node = new PageSetupPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((PageSetupPropertyTreeNode)node).Set(worksheet);
        }
        #endregion

        #region Methods
        internal void Set(IWorksheet worksheet)
        {
            this.worksheet = worksheet;

            Text = "Page Setup";
            Nodes.Clear();

            Nodes.Add(new PageSetupMarginsNode(Owner, worksheet));
            Nodes.Add(new PageSetupHeaderNode(Owner, worksheet));
            Nodes.Add(new PageSetupFooterNode(Owner, worksheet));
            Nodes.Add(new PageSetupSheetNode(Owner, worksheet));
        }

        /// <summary>
        /// Only the header and footer are refreshed, because they are the only page-setup children
        /// whose own children are built from page-setup text.
        /// </summary>
        internal void WorksheetCalculated()
        {
            ((PageSetupHeaderNode)Nodes["PageSetupHeader"]).WorksheetCalculated();
            ((PageSetupFooterNode)Nodes["PageSetupFooter"]).WorksheetCalculated();
        }
        #endregion
    }
    #endregion

    #region PageSetupMarginsNode
    /// <summary>
    /// Leaf with no children; its target is the worksheet's PageSetup.
    /// </summary>
    private class PageSetupMarginsNode : ExplorerNode2
    {
        private IWorksheet worksheet;

        #region Constructors
        internal PageSetupMarginsNode(ExplorerBase explorer,
            IWorksheet worksheet)
            : base(explorer)
        {
            Set(worksheet);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "PageSetupMargins"; } }

        internal override object GetTarget()
        {
            return worksheet.PageSetup;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(PageSetupMarginsPropertyTreeNode));
            if (node == null)
            {
                node = new PageSetupMarginsPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((PageSetupMarginsPropertyTreeNode)node).Set(worksheet);
        }
        #endregion

        #region Methods
        internal void Set(IWorksheet worksheet)
        {
            this.worksheet = worksheet;

            Text = "Margins";
            Nodes.Clear();
        }
        #endregion
    }
    #endregion

    #region PageSetupHeaderNode
    /// <summary>
    /// Shows one image child for each header section (left, center, right) whose text contains the
    /// &amp;G code, which this node pairs with that section's picture object.
    /// </summary>
    private class PageSetupHeaderNode : ExplorerNode2
    {
        private IWorksheet worksheet;

        #region Constructors
        internal PageSetupHeaderNode(ExplorerBase explorer,
            IWorksheet worksheet)
            : base(explorer)
        {
            Set(worksheet);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "PageSetupHeader"; } }

        internal override object GetTarget()
        {
            return worksheet.PageSetup;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(PageSetupHeaderPropertyTreeNode));
            if (node == null)
            {
                node = new PageSetupHeaderPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((PageSetupHeaderPropertyTreeNode)node).Set(worksheet);
        }
        #endregion

        #region Methods
        internal void Set(IWorksheet worksheet)
        {
            this.worksheet = worksheet;

            Text = "Header";
            Nodes.Clear();

            // string.Contains is an ordinal, case-sensitive test, so only "&G" matches. Example:
            // if only LeftHeader and RightHeader contain it, the children are "Left Picture" then
            // "Right Picture", and the order always follows left, center, right.
            IPageSetup pageSetup = worksheet.PageSetup;
            if (pageSetup.LeftHeader.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.LeftHeaderPicture, "Left Picture"));
            if (pageSetup.CenterHeader.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.CenterHeaderPicture, "Center Picture"));
            if (pageSetup.RightHeader.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.RightHeaderPicture, "Right Picture"));
        }

        /// <summary>
        /// Discards all picture children and recreates them from the current page setup on each
        /// calculation notification; the old image nodes are not reused.
        /// </summary>
        internal void WorksheetCalculated()
        {
            Nodes.Clear();

            IPageSetup pageSetup = worksheet.PageSetup;
            if (pageSetup.LeftHeader.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.LeftHeaderPicture, "Left Picture"));
            if (pageSetup.CenterHeader.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.CenterHeaderPicture, "Center Picture"));
            if (pageSetup.RightHeader.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.RightHeaderPicture, "Right Picture"));
        }
        #endregion
    }
    #endregion

    #region PageSetupFooterNode
    /// <summary>
    /// Mirrors PageSetupHeaderNode for the footer: one image child for each footer section whose
    /// text contains "&amp;G", in left, center, right order.
    /// </summary>
    private class PageSetupFooterNode : ExplorerNode2
    {
        private IWorksheet worksheet;

        #region Constructors
        internal PageSetupFooterNode(ExplorerBase explorer,
            IWorksheet worksheet)
            : base(explorer)
        {
            Set(worksheet);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "PageSetupFooter"; } }

        internal override object GetTarget()
        {
            return worksheet.PageSetup;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(PageSetupFooterPropertyTreeNode));
            if (node == null)
            {
                node = new PageSetupFooterPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((PageSetupFooterPropertyTreeNode)node).Set(worksheet);
        }
        #endregion

        #region Methods
        internal void Set(IWorksheet worksheet)
        {
            this.worksheet = worksheet;
            Text = "Footer";
            Nodes.Clear();

            IPageSetup pageSetup = worksheet.PageSetup;
            if (pageSetup.LeftFooter.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.LeftFooterPicture, "Left Picture"));
            if (pageSetup.CenterFooter.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.CenterFooterPicture, "Center Picture"));
            if (pageSetup.RightFooter.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.RightFooterPicture, "Right Picture"));
        }

        /// <summary>
        /// Rebuilds the picture children exactly as Set does, without reusing the previous nodes.
        /// </summary>
        internal void WorksheetCalculated()
        {
            Nodes.Clear();

            IPageSetup pageSetup = worksheet.PageSetup;
            if (pageSetup.LeftFooter.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.LeftFooterPicture, "Left Picture"));
            if (pageSetup.CenterFooter.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.CenterFooterPicture, "Center Picture"));
            if (pageSetup.RightFooter.Contains("&G"))
                Nodes.Add(new PageSetupImageNode(Owner, worksheet, pageSetup.RightFooterPicture, "Right Picture"));
        }
        #endregion
    }
    #endregion

    #region PageSetupImageNode
    /// <summary>
    /// Leaf for one header or footer picture. Its text is the label chosen by the header or footer
    /// node, and its property node is bound to both the worksheet and the graphic.
    /// </summary>
    private class PageSetupImageNode : ExplorerNode2
    {
        private IWorksheet worksheet;
        private SpreadsheetGear.Printing.IGraphic graphic;

        #region Constructors
        internal PageSetupImageNode(ExplorerBase explorer,
            IWorksheet worksheet, 
            SpreadsheetGear.Printing.IGraphic graphic, string text)
            : base(explorer)
        {
            Set(worksheet, graphic, text);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "PageSetupImage"; } }

        internal override object GetTarget()
        {
            return graphic;
        }

        internal void Set(IWorksheet worksheet, SpreadsheetGear.Printing.IGraphic graphic, string text)
        {
            this.worksheet = worksheet;
            this.graphic = graphic;
            Text = text;
            Nodes.Clear();
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(PageSetupImagePropertyTreeNode));
            if (node == null)
            {
                node = new PageSetupImagePropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((PageSetupImagePropertyTreeNode)node).Set(worksheet, graphic);
        }

        internal override bool ShowDelete { get { return true; } }
        /// <summary>
        /// Always true; unlike the other delete actions, it is not gated by AllowEdit or by
        /// protection.
        /// </summary>
        internal override bool CanDelete { get { return true; } }
        /// <summary>
        /// Casts the graphic to Shape and calls StopTextToolComplete before deleting it, all inside
        /// BeginUpdate and EndUpdate, with the finally block guaranteeing EndUpdate. The node
        /// removes itself from the tree only afterwards, so if the cast or the delete throws, the
        /// node stays in place. The cast throws InvalidCastException for a graphic that is not a
        /// Shape.
        /// </summary>
        internal override void Delete()
        {
            BeginUpdate();
            try
            {
                ((Shape)graphic).StopTextToolComplete();
                graphic.Delete();
            }
            finally
            {
                EndUpdate();
            }
            Remove();
        }
        #endregion
    }
    #endregion

    #region PageSetupSheetNode
    /// <summary>
    /// Leaf with no children; its target is the worksheet's PageSetup, and its property node is
    /// bound to the worksheet.
    /// </summary>
    private class PageSetupSheetNode : ExplorerNode2
    {
        private IWorksheet worksheet;

        #region Constructors
        internal PageSetupSheetNode(ExplorerBase explorer,
            IWorksheet worksheet)
            : base(explorer)
        {
            Set(worksheet);
        }
        #endregion

        #region Overrides
        internal override string Key { get { return "PageSetupSheet"; } }

        internal override object GetTarget()
        {
            return worksheet.PageSetup;
        }

        internal override PropertyTreeNode Get(PropertyTreeNodeCache cache)
        {
            PropertyTreeNode node = cache.Find(typeof(PageSetupSheetPropertyTreeNode));
            if (node == null)
            {
                node = new PageSetupSheetPropertyTreeNode(Explorer);
                cache.Add(node);
            }
            Set(node);
            return node;
        }

        internal override void Set(PropertyTreeNode node)
        {
            ((PageSetupSheetPropertyTreeNode)node).Set(worksheet);
        }
        #endregion

        #region Methods
        internal void Set(IWorksheet worksheet)
        {
            this.worksheet = worksheet;
            Text = "Sheet";
            Nodes.Clear();
        }
        #endregion
    }
    #endregion
}
