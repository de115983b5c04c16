// Stand-in for Syncfusion's shared WPF editors (Syncfusion.Windows.Shared): DateTimeEdit and IntegerTextBox,
// and Syncfusion.Licensing. Compile-only: Mono has no WPF.
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace Syncfusion.Windows.Shared
{
    public enum DateTimePattern
    {
        ShortDate,
        LongDate,
        LongTime,
        ShortTime,
        FullDateTime,
        MonthDay,
        YearMonth,
        CustomPattern
    }

    /// <summary>A text box holding a date; the text follows the pattern.</summary>
    public class DateTimeEdit : TextBox
    {
        private DateTime? _dateTime;

        public DateTime? DateTime
        {
            get => _dateTime;
            set
            {
                var old = _dateTime;
                _dateTime = value;
                Text = value.HasValue ? value.Value.ToString(FormatString, CultureInfo.CurrentCulture) : string.Empty;
                if (old != value)
                    DateTimeChanged?.Invoke(this, new DependencyPropertyChangedEventArgs(TextProperty, old, value));
            }
        }

        public DateTimePattern Pattern { get; set; } = DateTimePattern.ShortDate;

        public string CustomPattern { get; set; }

        public bool DisableDateSelection { get; set; }

        public event PropertyChangedCallback DateTimeChanged;

        private string FormatString => Pattern switch
        {
            DateTimePattern.CustomPattern when !string.IsNullOrEmpty(CustomPattern) => CustomPattern,
            DateTimePattern.LongDate => "D",
            DateTimePattern.LongTime => "T",
            DateTimePattern.ShortTime => "t",
            DateTimePattern.FullDateTime => "F",
            DateTimePattern.MonthDay => "M",
            DateTimePattern.YearMonth => "Y",
            _ => "d"
        };
    }

    /// <summary>A text box holding a whole number: Value is the number its text reads as, or null.</summary>
    public class IntegerTextBox : TextBox
    {
        public long? Value
        {
            get => long.TryParse(Text, NumberStyles.Integer, CultureInfo.CurrentCulture, out var v) ? v : (long?)null;
            set => Text = value?.ToString(CultureInfo.CurrentCulture) ?? string.Empty;
        }
    }
}

namespace Syncfusion.Licensing
{
    /// <summary>
    /// The library's licence registration. The stand-in keeps the key the program hands it and checks nothing:
    /// there is no Syncfusion licence here to pass or fail.
    /// </summary>
    public static class SyncfusionLicenseProvider
    {
        public static string RegisteredKey { get; private set; }

        public static void RegisterLicense(string licenseKey) => RegisteredKey = licenseKey;
    }
}
