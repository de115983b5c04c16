/*
 * Lets the user edit the pattern behind each named number format and write back only the patterns
 * that changed. The view model reads the current pattern of each enum value except Custom and
 * General from the project. It keeps one editable NumberAndFormat row per value, plus a dictionary
 * holding the starting pattern. Each row checks its own pattern with
 * StyleApplier.IsValidNumberFormat for the IDataErrorInfo error and the tooltip.
 * TransferNumberFormatsToStyleApplier compares each row with its starting pattern and writes any
 * that differ to both StyleApplier and the project.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using FenbeRo;
using System;

namespace UINext.ViewModels
{
    /// <summary>
    /// One editable row: the enum value it names is fixed at construction, and only Format can
    /// change afterwards.
    /// </summary>
    public class NumberAndFormat : IDataErrorInfo
    {
        

        public NamedNumberFormat formatName { get;  }
        public string Name
        {
            get
            {
                return formatName.ToString();
            }
        }
        public string Format { get; set; }

        internal NumberAndFormat(NamedNumberFormat pName, string pFormat)
        {
            formatName = pName;
            Format = pFormat;
        }

        #region IDataErrorInfo Members

        public string Error
        {
            get
            {
                // The check runs again on every read, so Error always reflects the current Format
                // with no cached result.
                if (!StyleApplier.IsValidNumberFormat(Format))
                    return @"That is not a valid number format";

                return string.Empty;
            }
        }

        public string TooltipHint
        {
            get
            {
                // A valid pattern is shown as its own tooltip, so an invalid one is the only case
                // where the warning text appears instead.
                if(!StyleApplier.IsValidNumberFormat(Format))
                {
                    return "This is not a valid number format";
                }
                else
                {
                    return Format;
                }
            }
        }

        public string this[string columnName]
        {
            get
            {
                // Only the Format column is validated; any other column name, including Name,
                // returns an empty string, which means no error.
                if (!columnName.Equals(@"Format"))
                    return string.Empty;

                if (!StyleApplier.IsValidNumberFormat(Format))
                    return @"That is not a valid number format";

                return string.Empty;
            }
        }

        #endregion        
    }

    public class EditNumberFormatsViewModel
    {
        private ObservableCollection<NumberAndFormat> _builtInNumberFormats;
        /// <summary>
        /// The pattern of each row as first read from the project, keyed by the same enum value as
        /// the row, so edited rows can be told apart from unchanged ones.
        /// </summary>
        private System.Collections.Generic.Dictionary<NamedNumberFormat, string> OriginalNumberFormats;
        private IProject _project;

        /// <summary>
        /// Transfer any changes to StyleApplier
        /// </summary>
        internal void TransferNumberFormatsToStyleApplier()
        {
            foreach (NumberAndFormat pair in _builtInNumberFormats)
            {
                // Every row's key was added to the dictionary in the constructor, so this lookup
                // finds an entry for each row; rows whose pattern still matches are skipped, and
                // neither StyleApplier nor the project is touched for them.
                if (OriginalNumberFormats[pair.formatName] != pair.Format)
                {
                    StyleApplier.ModifyStandardNumberFormat(pair.formatName, pair.Format);
                    _project.SetExcelFormatForNumber(pair.formatName, pair.Format);
                }
            }

        }

        public EditNumberFormatsViewModel(IProject project)
        {
            if(project == null)
            {
                throw new ArgumentNullException(nameof(project));
            }
            _project = project;
            _builtInNumberFormats = new ObservableCollection<NumberAndFormat>();
            OriginalNumberFormats = new Dictionary<NamedNumberFormat, string>();
            // Custom and General are left out, so only named formats with an editable pattern
            // appear.
            foreach (NamedNumberFormat key in Enum.GetValues(typeof(NamedNumberFormat)))
            {
                if (key != NamedNumberFormat.Custom && key != NamedNumberFormat.General)
                {
                    // The same value seeds both the row and the dictionary, so a freshly built
                    // view model reports no changes.
                    string format = project.ExcelFormatForNumber(key);
                    _builtInNumberFormats.Add(new NumberAndFormat(key, format));
                    OriginalNumberFormats.Add(key, format);
                }
            }
        }

        public ObservableCollection<NumberAndFormat> BuiltInNumberFormats
        {
            get { return _builtInNumberFormats; }
        }
    }

}
