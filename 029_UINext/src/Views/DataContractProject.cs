using System.Windows.Forms;

namespace UINext.Views
{
    /// <summary>
    /// Position, rendered size and scale of a drawn element; width and height are after rendering.
    /// </summary>
    internal interface IBoundingObject
    {
        double X
        {
            get;
            set;
        }

        double Y
        {
            get;
            set;
        }

        double RenderedWidth
        {
            get;
            set;
        }

        double RenderedHeight
        {
            get;
            set;
        }

        /// <summary>
        /// Scale factors apply on top of the rendered size; 1 means unscaled.
        /// </summary>
        double ScaleX
        {
            get;
            set;
        }

        double ScaleY
        {
            get;
            set;
        }
    }

    /// <summary>
    /// This enumerable changes the function of the autocomplete textbox,
    /// depending on user behaviour.
    /// </summary>
    public enum EAutoCompleteMode
    {
        /// <summary>
        /// Default mode in which no autocomplete behaviour applies.
        /// </summary>
        none,

        function,

        /// <summary>
        /// Suggests variable names.
        /// </summary>
        variable,

        /// <summary>
        /// Suggests dimension names for subscripts.
        /// </summary>
        subscript,

        /// <summary>
        /// Requires the autocomplete list not to appear
        /// </summary>
        arrayInput,

        /// <summary>
        /// Determines whether the function textblock has been set.
        /// </summary>
        functionClicked,

        /// <summary>
        /// Typed text might be a function name but is not yet confirmed.
        /// </summary>
        possibleFunction
    }

    /// <summary>
    /// Template chosen when creating a project; noTemplate is the default.
    /// </summary>
    public enum TemplateSelected
    {
        noTemplate = 0,
        ProjectFinance = 1,
        Other = 2
    }

    /// <summary>
    /// Response to the prompt about an unused variable; Unknown means no answer was given.
    /// </summary>
    public enum UnusedButtonPressed
    {
        Unknown = 0,
        Ignore = 1,
        IgnoreAllForNow = 2,
        IgnoreAllInModel = 3,
        Delete = 4,
        AddToReport = 5
    }

    /// <summary>
    /// Where the user clicked on the group when a species variable
    /// was dragged into it.
    /// </summary>
    public enum MouseXPositionRelativeToGroup
    {
        Unknown = 0,

        Left = 1,

        Right = 2,

        Center = 3,
    }


    /// <summary>
    /// Unknown is -1 so that the default value 0 means Embedded.
    /// </summary>
    public enum SpreadsheetHostKind
    {
        Unknown = -1,
        Embedded = 0,
        Window = 1
    }


    public interface ISpreadsheetPreviewHost
    {
        SpreadsheetHostKind HostKind { get; }
        /// <summary>
        /// The host owns these controls; the preview uses whichever host kind is active.
        /// </summary>
        SpreadsheetGear.Windows.Controls.WorkbookView WorkbookView { get; }
        SpreadsheetGear.Windows.Controls.FormulaBar FormulaBar { get; }
    }

}
