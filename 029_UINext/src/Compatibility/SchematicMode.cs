using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace UINext.Compatibility
{
    public enum SchematicMode
    {
        /// <summary>
        /// Just a starting mode, nothing is shown
        /// </summary>
        DoNothing = 0,

        /// <summary>
        /// Shown KanBan mode, top level group selected, nothing is selected.
        /// </summary>
        KanBanMode = 1,

        /// <summary>
        /// Value 2 is not defined, so casts from stored integers can yield an unnamed value.
        /// </summary>
        FocusOneItem = 3, // Successor mode of MultipleColsOneItem, no longer as a button.
        EditEquationKanBan = 4, //Successor mode of EditEquation
        EditEquationFocus = 5, // Successor of MultipleColsOneItemEdit
        NodeEditKanBan = 6,
        NodeEditFocus = 7, // Successor of MultipleColsOneItemNameEdit
        /// <summary>
        /// Declared last with value 8, so ordering by value does not group it with the edit modes.
        /// </summary>
        NotSelected= 8
    }
}
