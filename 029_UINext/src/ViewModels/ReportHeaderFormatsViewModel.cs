/*
 * Builds a menu of spreadsheet styles for formatting report lines. Each StyleWrapper is a menu
 * item that also passes the IStyle members through to a wrapped SpreadsheetGear style. Clicking a
 * wrapper writes the style's name and its brush color onto every selected line in every report of
 * the project. ReportHeaderFormatViewModel puts a reset item first, whose click clears both values
 * on the selected lines. It then adds one wrapper per style, with colors taken in turn from a
 * fixed palette.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Security.Policy;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using FenbeRo;
using Syncfusion.UI.Xaml.TreeView.Engine;
using SpreadsheetGear;

namespace UINext.ViewModels
{
    public class StyleWrapper : MenuItemViewModel, IStyle
    {
        /// IStyle implementation
        private IStyle myBase;
        /// <summary>
        /// This is the reset item: no style or brush is stored, and its click runs ResetOnClicked
        /// instead of OnClicked.
        /// </summary>
        public StyleWrapper(FenbeRo.IProject model) : base("New Menu")
        {
            project = model ?? throw new ArgumentNullException("model");
            OnClickCommand = new RelayCommand(ResetOnClicked);
        }

        /// <summary>
        /// This is the style item: the header shows the style's name, and the brush supplies the
        /// color written on click.
        /// </summary>
        public StyleWrapper(SpreadsheetGear.IStyle style, SolidColorBrush brush, IProject model): base("New Menu")
        {
            myBase = style ?? throw new ArgumentNullException("style");
            Header = style.Name;
            Brush = brush;
            OnClickCommand = new RelayCommand(OnClicked);
            project = model ?? throw new ArgumentNullException("model");
        }

        /// <summary>
        /// The members from here to Delete forward to the wrapped style, so setting them changes
        /// that style itself.
        /// </summary>
        public bool AddIndent
        {
            get { return myBase.AddIndent; }
            set { myBase.AddIndent = value; }
        }

        public IBorders Borders
        {
            get { return myBase.Borders; }
        }

        public bool BuiltIn
        {
            get { return myBase.BuiltIn; }
        }

        public IFont Font
        {
            get { return myBase.Font; }
        }

        public bool FormulaHidden
        {
            get { return myBase.FormulaHidden; }
            set { myBase.FormulaHidden = value; }
        }

        public HAlign HorizontalAlignment
        {
            get { return myBase.HorizontalAlignment; }
            set { myBase.HorizontalAlignment = value; }
        }

        public bool IncludeAlignment
        {
            get { return myBase.IncludeAlignment; }
            set { myBase.IncludeAlignment = value; }
        }

        public bool IncludeBorder
        {
            get { return myBase.IncludeBorder; }
            set { myBase.IncludeBorder = value; }
        }

        public bool IncludeFont
        {
            get { return myBase.IncludeFont; }
            set { myBase.IncludeFont = value; }
        }

        public bool IncludeNumber
        {
            get { return myBase.IncludeNumber; }
            set { myBase.IncludeNumber = value; }
        }

        public bool IncludePatterns
        {
            get { return myBase.IncludePatterns; }
            set { myBase.IncludePatterns = value; }
        }

        public bool IncludeProtection
        {
            get { return myBase.IncludeProtection; }
            set { myBase.IncludeProtection = value; }
        }

        public int IndentLevel
        {
            get { return myBase.IndentLevel; }
            set { myBase.IndentLevel = value; }
        }

        public IInterior Interior
        {
            get { return myBase.Interior; }
        }

        public bool Locked
        {
            get { return myBase.Locked; }
            set { myBase.Locked = value; }
        }

        public string Name
        {
            get
            {
                // With no wrapped style this is the reset item, which is named "<Reset>".
                if (myBase == null)
                {
                    return "<Reset>";
                }

                return myBase.Name;
            }
        }

        public string NumberFormat
        {
            get { return myBase.NumberFormat; }
            set { myBase.NumberFormat = value; }
        }

        public int Orientation
        {
            get { return myBase.Orientation; }
            set { myBase.Orientation = value; }
        }

        public bool ShrinkToFit
        {
            get { return myBase.ShrinkToFit; }
            set { myBase.ShrinkToFit = value; }
        }

        public VAlign VerticalAlignment
        {
            get { return myBase.VerticalAlignment; }
            set { myBase.VerticalAlignment = value; }
        }

        public bool WrapText
        {
            get { return myBase.WrapText; }
            set { myBase.WrapText = value; }
        }

        public void Delete()
        {
            // Deletes the wrapped style, not this menu item.
            myBase.Delete();
        }

        public SolidColorBrush Brush { get; }

        ///// End of IStyle implementation

        public RelayCommand OnClickCommand { get; private set; }

        private void OnClicked()
        {
            // Lines are matched only by their Selected flag, across all reports of the project.
            // The color text comes from WPF's Color.ToString, which gives the #AARRGGBB form, such
            // as #FFF08080 for LightCoral.
            foreach (var report in project.Reports)
            {
                foreach (var l in report.ReportLines)
                {
                    if (l.Selected)
                    {  
                        l.ReportFormatName = this.Name;
                        l.ReportFormatColor = this.Brush.Color.ToString(); 
                    }
                }
            }
        }

        /// <summary>
        /// Set by both constructors, which reject null.
        /// </summary>
        IProject project;
        private void ResetOnClicked()
        {
            foreach (var report in project.Reports)
            {
                foreach (var l in report.ReportLines)
                {
                    if (l.Selected)
                    {
                        // Both values become empty strings rather than null.
                        l.ReportFormatName = "";
                        l.ReportFormatColor = "";     
                    }
                }
            }
        }
    }

    public class ReportHeaderFormatViewModel : AdderMenuItemViewModel, IDisposable
    {
        public ObservableCollection<StyleWrapper> Formats { get; private set; }

        /// <summary>
        /// headingFormats must not be null. An empty list leaves only the reset item.
        /// </summary>
        public ReportHeaderFormatViewModel(IProject model, List<IStyle> headingFormats)
        {
            // The palette is reused in order. With seven styles the brush indexes run 0, 1, 2, 3,
            // 4, 0, 1.
            var brushes = new List<SolidColorBrush>()
            {
                Brushes.LightCoral, Brushes.LightGreen, Brushes.LightSeaGreen, Brushes.LightSkyBlue,
                Brushes.LightSlateGray
            };

            Formats = new ObservableCollection<StyleWrapper>();
            // The reset item comes first, before any style.
            Formats.Add(new StyleWrapper(model));
            var brush = 0;
            foreach (var style in headingFormats)
            {
                Formats.Add(new StyleWrapper(style, brushes[brush], model));
                // After the last brush the index wraps back to the first.
                if (brush < brushes.Count - 1) brush++;
                else brush = 0;
            }
        }


        public void Dispose()
        {
            // The null-conditional covers an unset Formats. Only the menu list is emptied; the
            // wrapped styles are not deleted.
            Formats?.Clear();
        }
    }
}
