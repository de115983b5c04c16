/*
 * Holds shared constants and static helpers: dialog class names, message text, file dialog filter
 * strings, and ordered arrays of alignment, underline, comparison and dynamic date filter values.
 * The helpers convert between SpreadsheetGear file formats, filter indices and file name
 * extensions. They map comparison and date filter values to display text and back by scanning the
 * ordered arrays, and copy items into IList targets. They also push a flag down through a tree of
 * 䇆 nodes or rebuild it from the children, clamp integers, shorten text and launch files through
 * the shell.
 */
using SpreadsheetGear;

internal class 힠
{
    // Class members: 
    internal const bool IsTrialMode = false;
    internal const int DefaultDialogHeight = 75;

    // Dialog Class Names: 
    internal const string AboutDialogName = "AboutDialog";
    internal const string AutoFilterCustomDialogName = "AutoFilterCustomDialog";
    internal const string 蹃 = "AutoFilterTop10Dialog";
    internal const string 轊 = "AutoFilterDateDialog";
    internal const string 遑 = "AutoShapeDialog";
    internal const string 酘 = "ChartExplorer";
    internal const string 鉟 = "ColumnWidthDialog";
    internal const string 鍦 = "DataSeriesDialog";
    internal const string 鑭 = "DeleteCellsDialog";
    internal const string 镴 = "FindReplaceDialog";
    internal const string 陻 = "GoalSeekDialog";
    internal const string 鞂 = "GotoDialog";
    internal const string 颉 = "GroupDialog";
    internal const string 馐 = "InsertCellsDialog";
    internal const string 骗 = "MessageBoxDialog";
    internal const string 鮞 = "OptionsDialog";
    internal const string 鲥 = "PasswordDialog";
    internal const string 鶬 = "PasteSpecialDialog";
    internal const string 麳 = "RangeExplorer";
    internal const string 龺 = "RowHeightDialog";
    internal const string ShapeExplorerName = "ShapeExplorer";
    internal const string SheetProtectionDialogName = "SheetProtectionDialog";
    internal const string SortExplorerName = "SortExplorer";
    internal const string StandardWidthDialogName = "StandardWidthDialog";
    internal const string TrialDialogName = "TrialDialog";
    internal const string UngroupDialogName = "UngroupDialog";
    internal const string WorkbookExplorerName = "WorkbookExplorer";

    // Not Supported Dialog Messages: 
    internal const string DialogSheetNotSupportedMessage = "Dialog Sheet Not Supported";
    internal const string MacroSheetNotSupportedMessage = "Macro Sheet Not Supported";
    internal const string VbModuleSheetNotSupportedMessage = "Visual Basic Module Sheet Not Supported";

    // Invalid Reference Dialog Messages: 
    internal const string InvalidWorkbookReferenceMessage = "Invalid Workbook or Display Reference";

    // MessageBox Strings: 
    internal const string 갎 = "SpreadsheetGear";
    internal const string 괕 = "This series will be permanently deleted from the chart.";
    internal const string 긜 = "The selected shapes will be permanently deleted.";
    internal const string 꼣 = "This sheet will be permanently deleted from the workbook.";
    internal const string 뀪 = "Making the sheet very hidden will make it inaccessible from the user interface.";
    internal const string 넱 = "The sheet will be unhidden in order to display it in the Workbook Designer.";
    internal const string 눸 = "Merging cells will cause all data to be lost except for the upper-left most cell.";
    internal const string 댿 = "Precision as displayed will cause data to permanently lose accuracy.";
    internal const string 둆 = "This workbook will be permanently removed from the workbook set.";
    internal const string 땍 = "The selection contains more than one type of validation.\r\n\r\nAll validation will be replaced.";
    internal const string 뙔 = "The selection contains more than one type of conditional format.\r\n\r\nAll conditional formats will be replaced.";
    internal const string 띛 = "A workbook with the same filename is already opened.";
    internal const string 롢 = "Hyperlink must be linked to a valid workbook file.";
    internal const string 륩 = "Locked cells cannot be modified when protection is enabled.";
    internal const string 며 = "Locked shapes cannot be modified when protection is enabled.";
    internal const string 뭷 = "Unable to edit the current selection.";
    internal const string 뱾 = "SpreadsheetGear Evaluation Version";
    internal const string 붅 = "Please contact SpreadsheetGear LLC to license SpreadsheetGear for .NET.";

    // File Filter Strings: 
    internal const string 뺌 = ".xlsx";
    /// <summary>
    /// The extensions are lower case because both extension methods compare them against ToLower()
    /// of the file name.
    /// </summary>
    internal const string 뾓 = ".xlsm";
    internal const string 삚 = ".xls";
    internal const string 송 = ".txt";
    internal const string 슨 = ".csv";
    /// <summary>
    /// Each filter string alternates a description and its patterns, separated by '|', with several
    /// patterns joined by ';'. This is the Filter format that .NET file dialogs take.
    /// </summary>
    internal const string 쎯 = "All Files (*.*)|*.*|Microsoft Excel Workbooks (*.xlsx;*.xlsm;*.xls;*.xlt)|*.xlsx;*.xlsm;*.xls;*.xlt|Text Files (*.txt;*.csv)|*.txt;*.csv";
    /// <summary>
    /// The five save entries run xlsx, xlsm, xls, txt, csv, in the 1-based order that 訧(FileFormat)
    /// and 訧(int) convert to and from.
    /// </summary>
    internal const string 쒶 = "Microsoft Excel Workbook (*.xlsx)|*.xlsx|Microsoft Excel Macro-Enabled Workbook (*.xlsm)|*.xlsm|Microsoft Excel 97-2003 Workbook (*.xls)|*.xls|Unicode Text (*.txt)|*.txt|CSV (Comma delimited) (*.csv)|*.csv";
    internal const string 얽 = "All Files (*.*)|*.*|All Pictures (*.emf;*.wmf;*.jpg;*.jpeg;*.png;*.bmp;*.dib;*.rle;*.gif)|*.emf;*.wmf;*.jpg;*.jpeg;*.png;*.bmp;*.dib;*.rle;*.gif|Windows Metafile (*.emf;*.wmf)|*.emf;*.wmf|JPEG File Interchange Format (*.jpg;*.jpeg)|*.jpg;*.jpeg|Portable Network Graphics (*.png)|*.png|Windows Bitmap (*.bmp;*.dib;*.rle)|*.bmp;*.dib;*.rle|Graphics Interchange Format (*.gif)|*.gif";

    // Other Constants: 
    internal static readonly HAlign[] 웄 = new HAlign[]{
        HAlign.General, HAlign.Left, HAlign.Center, HAlign.Right, HAlign.Fill, HAlign.Justify, HAlign.Distributed,
        HAlign.CenterAcrossSelection
    };
    internal static readonly HAlign[] 쟋 = new HAlign[]{
        HAlign.Left, HAlign.Center, HAlign.Right, HAlign.Justify, HAlign.Distributed
    };
    internal static readonly UnderlineStyle[] 죒 = new UnderlineStyle[]{
        UnderlineStyle.None, UnderlineStyle.Single, UnderlineStyle.Double, UnderlineStyle.SingleAccounting,
        UnderlineStyle.DoubleAccounting
    };
    internal static readonly UnderlineStyle[] 짙 = new UnderlineStyle[]{
        UnderlineStyle.None, UnderlineStyle.Single, UnderlineStyle.Double
    };
    internal static readonly VAlign[] 쫠 = new VAlign[]{
        VAlign.Top, VAlign.Center, VAlign.Bottom, VAlign.Justify, VAlign.Distributed
    };
    /// <summary>
    /// Order matters here: 谵(string) returns the first entry whose text matches. 鉟 comes first, so
    /// the text " " resolves to 鉟.
    /// </summary>
    internal static readonly ꝗ[] 쯧 = new ꝗ[]{
        ꝗ.鉟, ꝗ.贼, ꝗ.陻, ꝗ.蹃, ꝗ.轊, ꝗ.遑, ꝗ.酘, ꝗ.訧, ꝗ.鍦, ꝗ.谵, ꝗ.镴, ꝗ.謮, ꝗ.鑭
    };
    /// <summary>
    /// Only these 32 criteria can be returned by 謮(string), and they are searched in this order.
    /// </summary>
    internal static readonly DynamicFilterCriteria[] 쳮 = new DynamicFilterCriteria[]{
        DynamicFilterCriteria.Tomorrow,
        DynamicFilterCriteria.Today,
        DynamicFilterCriteria.Yesterday,
        DynamicFilterCriteria.NextWeek,
        DynamicFilterCriteria.ThisWeek,
        DynamicFilterCriteria.LastWeek,
        DynamicFilterCriteria.NextMonth,
        DynamicFilterCriteria.ThisMonth,
        DynamicFilterCriteria.LastMonth,
        DynamicFilterCriteria.NextQuarter,
        DynamicFilterCriteria.ThisQuarter,
        DynamicFilterCriteria.LastQuarter,
        DynamicFilterCriteria.NextYear,
        DynamicFilterCriteria.ThisYear,
        DynamicFilterCriteria.LastYear,
        DynamicFilterCriteria.YearToDate,
        DynamicFilterCriteria.AllDatesInPeriodJanuary,
        DynamicFilterCriteria.AllDatesInPeriodFebruary,
        DynamicFilterCriteria.AllDatesInPeriodMarch,
        DynamicFilterCriteria.AllDatesInPeriodApril,
        DynamicFilterCriteria.AllDatesInPeriodMay,
        DynamicFilterCriteria.AllDatesInPeriodJune,
        DynamicFilterCriteria.AllDatesInPeriodJuly,
        DynamicFilterCriteria.AllDatesInPeriodAugust,
        DynamicFilterCriteria.AllDatesInPeriodSeptember,
        DynamicFilterCriteria.AllDatesInPeriodOctober,
        DynamicFilterCriteria.AllDatesInPeriodNovember,
        DynamicFilterCriteria.AllDatesInPeriodDecember,
        DynamicFilterCriteria.AllDatesInPeriodQuarter1,
        DynamicFilterCriteria.AllDatesInPeriodQuarter2,
        DynamicFilterCriteria.AllDatesInPeriodQuarter3,
        DynamicFilterCriteria.AllDatesInPeriodQuarter4
    };

    // Methods: 
    internal static 鼟 訧(쏷 bounds, 鼟 range)
    {
        // Takes the first row and column from range and asks bounds for the matching end row and
        // end column. range.訧 then decides whether those four coordinates need a new instance.
        // When it returns false, a new 鼟 is built that copies range's other values with the new
        // coordinates; otherwise the same range object is returned.
        int firstRow = range.謮(), firstColumn = range.訧();
        int endRow = bounds.贼(firstRow), endColumn = bounds.谵(firstColumn);

        if (!range.訧(firstRow, firstColumn, endRow, endColumn))
            return new 鼟(range.鉟(), range.馐(), range.轊(), range.酘(), firstRow, firstColumn, endRow, endColumn,
                range.遑(), range.颉(), range.镴(), range.鑭(), range.鍦());

        return range;
    }

    /// <summary>
    /// Converts a format to a 1-based index into the save filter 쒶. Formats get provisional slots
    /// 1, 2, 4, 5 and 6, and every slot from 3 up moves down by one. So Excel8 becomes 3,
    /// UnicodeText 4 and CSV 5, and any other format falls back to Excel8's 3.
    /// </summary>
    internal static int 訧(SpreadsheetGear.FileFormat format)
    {
        int index;
        switch (format)
        {
            case SpreadsheetGear.FileFormat.OpenXMLWorkbook:
                index = 1;
                break;
            case SpreadsheetGear.FileFormat.OpenXMLWorkbookMacroEnabled:
                index = 2;
                break;
            case SpreadsheetGear.FileFormat.Excel8:
                index = 4;
                break;
            case SpreadsheetGear.FileFormat.UnicodeText:
                index = 5;
                break;
            case SpreadsheetGear.FileFormat.CSV:
                index = 6;
                break;
            default:
                index = 4;
                break;
        }
        if (index >= 3)
            index--;

        return index;
    }

    /// <summary>
    /// Reverses the mapping above by shifting 3 and higher back up. 3 gives Excel8, 4 gives
    /// UnicodeText, 5 gives CSV, and 1 and 2 give the Open XML formats. 0, negatives and values
    /// above 5 fall through to Excel8.
    /// </summary>
    internal static SpreadsheetGear.FileFormat 訧(int index)
    {
        if (index >= 3)
            index++;

        switch (index)
        {
            case 1:
                return SpreadsheetGear.FileFormat.OpenXMLWorkbook;
            case 2:
                return SpreadsheetGear.FileFormat.OpenXMLWorkbookMacroEnabled;
            case 5:
                return SpreadsheetGear.FileFormat.UnicodeText;
            case 6:
                return SpreadsheetGear.FileFormat.CSV;
            default:
                return SpreadsheetGear.FileFormat.Excel8;
        }
    }

    /// <summary>
    /// Picks the format from the extension, compared after ToLower, so "Book.XLSM" matches.
    /// resultFileName is fileName unchanged unless no known extension matches. In that case the
    /// format is OpenXMLWorkbook and ".xlsx" is appended, so "Book" becomes "Book.xlsx" and
    /// "Book.ods" becomes "Book.ods.xlsx".
    /// </summary>
    internal static SpreadsheetGear.FileFormat 訧(string fileName, out string resultFileName)
    {
        resultFileName = fileName;
        SpreadsheetGear.FileFormat result;

        if (fileName.ToLower().EndsWith(힠.뺌))
            result = SpreadsheetGear.FileFormat.OpenXMLWorkbook;
        else if (fileName.ToLower().EndsWith(힠.뾓))
            result = SpreadsheetGear.FileFormat.OpenXMLWorkbookMacroEnabled;
        else if (fileName.ToLower().EndsWith(힠.삚))
            result = SpreadsheetGear.FileFormat.Excel8;
        else if (fileName.ToLower().EndsWith(힠.송))
            result = SpreadsheetGear.FileFormat.UnicodeText;
        else if (fileName.ToLower().EndsWith(힠.슨))
            result = SpreadsheetGear.FileFormat.CSV;
        else
        {
            result = SpreadsheetGear.FileFormat.OpenXMLWorkbook;
            resultFileName = fileName + 힠.뺌;
        }

        return result;
    }

    /// <summary>
    /// Strips at most one known extension. The test uses the lowered name but Remove works on the
    /// original, so "Data.XLS" becomes "Data" with its case kept. "Data.xlsx" does not end with
    /// ".xls", so testing ".xls" first cannot cut it short. Unknown extensions are left in place.
    /// </summary>
    internal static string 贼(string fileName)
    {
        if (fileName.ToLower().EndsWith(힠.삚))
            fileName = fileName.Remove(fileName.Length - 힠.삚.Length);
        else if (fileName.ToLower().EndsWith(힠.뺌))
            fileName = fileName.Remove(fileName.Length - 힠.뺌.Length);
        else if (fileName.ToLower().EndsWith(힠.뾓))
            fileName = fileName.Remove(fileName.Length - 힠.뾓.Length);
        else if (fileName.ToLower().EndsWith(힠.송))
            fileName = fileName.Remove(fileName.Length - 힠.송.Length);
        else if (fileName.ToLower().EndsWith(힠.슨))
            fileName = fileName.Remove(fileName.Length - 힠.슨.Length);

        return fileName;
    }

    /// <summary>
    /// Gives the display text for a comparison value. 鉟 and any value without a case both yield a
    /// single space, so those texts are not unique.
    /// </summary>
    internal static string 訧(ꝗ comparison)
    {
        switch (comparison)
        {
            case ꝗ.訧:
                return "Begins with";
            case ꝗ.谵:
                return "Ends with";
            case ꝗ.贼:
                return "Equals";
            case ꝗ.蹃:
                return "Greater than";
            case ꝗ.轊:
                return "Greater than or equal to";
            case ꝗ.遑:
                return "Less than";
            case ꝗ.酘:
                return "Less than or equal to";
            case ꝗ.鉟:
                return " ";
            case ꝗ.鍦:
                return "Does not begin with";
            case ꝗ.鑭:
                return "Does not contain";
            case ꝗ.镴:
                return "Does not end with";
            case ꝗ.陻:
                return "Does not equal";
            case ꝗ.謮:
                return "Contains";
            default:
                return " ";
        }
    }

    /// <summary>
    /// Adds one entry per input in input order, so list positions match the array's.
    /// </summary>
    internal static System.Collections.Generic.List<string> 訧(ꝗ[] comparisons)
    {
        System.Collections.Generic.List<string> list = new System.Collections.Generic.List<string>();
        for (int i = 0; i < comparisons.Length; i++)
            list.Add(訧(comparisons[i]));

        return list;
    }

    /// <summary>
    /// Reverse lookup: scans 쯧 and compares each value's text ordinally. Text that matches no
    /// entry, including a differently cased one, returns 贼, whose text is "Equals".
    /// </summary>
    internal static ꝗ 谵(string text)
    {
        for (int i = 0; i < 쯧.Length; i++)
        {
            ꝗ j = 쯧[i];
            if (string.Equals(訧(j), text))
                return j;
        }
        return ꝗ.贼;
    }

    /// <summary>
    /// Builds display text from the enum name. Insert(4, " ") splits after the four-letter This,
    /// Last or Next, so "ThisWeek" becomes "This Week". YearToDate gets a second space at 7 and
    /// reads "Year To Date". Remove(0, 16) drops the 16-character AllDatesInPeriod prefix, so
    /// "AllDatesInPeriodMarch" becomes "March". Quarters then get a space at 7, so "Quarter2"
    /// becomes "Quarter 2".
    /// </summary>
    internal static string 謮(SpreadsheetGear.DynamicFilterCriteria criteria)
    {
        switch (criteria)
        {
            case SpreadsheetGear.DynamicFilterCriteria.Today:
            case SpreadsheetGear.DynamicFilterCriteria.Yesterday:
            case SpreadsheetGear.DynamicFilterCriteria.Tomorrow:
                return criteria.ToString();

            case SpreadsheetGear.DynamicFilterCriteria.ThisWeek:
            case SpreadsheetGear.DynamicFilterCriteria.LastWeek:
            case SpreadsheetGear.DynamicFilterCriteria.NextWeek:
            case SpreadsheetGear.DynamicFilterCriteria.ThisMonth:
            case SpreadsheetGear.DynamicFilterCriteria.LastMonth:
            case SpreadsheetGear.DynamicFilterCriteria.NextMonth:
            case SpreadsheetGear.DynamicFilterCriteria.ThisQuarter:
            case SpreadsheetGear.DynamicFilterCriteria.LastQuarter:
            case SpreadsheetGear.DynamicFilterCriteria.NextQuarter:
            case SpreadsheetGear.DynamicFilterCriteria.ThisYear:
            case SpreadsheetGear.DynamicFilterCriteria.LastYear:
            case SpreadsheetGear.DynamicFilterCriteria.NextYear:
                return criteria.ToString().Insert(4, " ");

            case SpreadsheetGear.DynamicFilterCriteria.YearToDate:
                return criteria.ToString().Insert(4, " ").Insert(7, " ");

            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodJanuary:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodFebruary:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodMarch:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodApril:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodMay:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodJune:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodJuly:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodAugust:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodSeptember:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodOctober:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodNovember:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodDecember:
                return criteria.ToString().Remove(0, 16);

            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodQuarter1:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodQuarter2:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodQuarter3:
            case SpreadsheetGear.DynamicFilterCriteria.AllDatesInPeriodQuarter4:
                return criteria.ToString().Remove(0, 16).Insert(7, " ");

            default:
                return criteria.ToString();
        }
    }

    internal static System.Collections.Generic.List<string> 訧(
        SpreadsheetGear.DynamicFilterCriteria[] criteria)
    {
        System.Collections.Generic.List<string> list = new System.Collections.Generic.List<string>();
        for (int i = 0; i < criteria.Length; i++)
            list.Add(謮(criteria[i]));

        return list;
    }

    /// <summary>
    /// Reverse lookup over 쳮, in order, using the text built by 謮(criteria). Text that matches
    /// nothing returns Today.
    /// </summary>
    internal static SpreadsheetGear.DynamicFilterCriteria 謮(string text)
    {
        for (int i = 0; i < 쳮.Length; i++)
        {
            SpreadsheetGear.DynamicFilterCriteria j = 쳮[i];
            if (string.Equals(謮(j), text))
                return j;
        }
        return SpreadsheetGear.DynamicFilterCriteria.Today;
    }

    /// <summary>
    /// Returns false only for criteria whose integer value is 33 or 34. Every other value returns
    /// true, including values outside the named members.
    /// </summary>
    internal static bool 訧(SpreadsheetGear.DynamicFilterCriteria criteria)
    {
        int value = (int)criteria;
        if (value >= 33 && value <= 34)
            return false;

        return true;
    }

    /// <summary>
    /// Appends in order without clearing target first.
    /// </summary>
    internal static void 訧(System.Collections.IList target, 㲣[] items)
    {
        for (int i = 0; i < items.Length; i++)
            target.Add(items[i]);
    }

    internal static void 訧(System.Collections.IList target,
        System.Collections.Generic.List<string> items)
    {
        for (int i = 0; i < items.Count; i++)
            target.Add(items[i]);
    }

    /// <summary>
    /// Removes only the first existing element, not the whole list, before the items are appended.
    /// An empty target skips the removal.
    /// </summary>
    internal static void 訧(System.Collections.IList target, 䇆[] items)
    {
        if (target.Count > 0)
            target.RemoveAt(0);

        for (int i = 0; i < items.Length; i++)
            target.Add(items[i]);
    }

    /// <summary>
    /// Reads the node's 酘() flag, writes it to each child through 酘(bool), then recurses. Every
    /// descendant ends with the starting node's value. The child count from 鍦() is read once before
    /// the loop.
    /// </summary>
    internal static void 贼(䇆 node)
    {
        bool flag = node.酘();
        int count = node.鍦();

        for (int i = 0; i < count; i++)
        {
            䇆 nodeTreeViewItem = node.酘(i);
            nodeTreeViewItem.酘(flag);
            贼(nodeTreeViewItem);
        }
    }

    /// <summary>
    /// Recomputes nodes bottom-up. It first recurses into each child that has children of its own.
    /// Then, if any such child exists, it sets each of those children's flag with 謮 from their own
    /// children. Leaves are never changed, and node itself is not recomputed here.
    /// </summary>
    internal static void 谵(䇆 node)
    {
        bool flag = false;
        int count = node.鍦();

        for (int i = 0; i < count; i++)
        {
            䇆 nodeTreeViewItem = node.酘(i);
            if (nodeTreeViewItem.鍦() > 0)
            {
                flag = true;
                谵(nodeTreeViewItem);
            }
        }
        if (flag)
        {
            for (int j = 0; j < count; j++)
            {
                䇆 nodeTreeViewItem2 = node.酘(j);
                if (nodeTreeViewItem2.鍦() > 0)
                    謮(nodeTreeViewItem2);
            }
        }
    }

    /// <summary>
    /// Sets the node's flag to true only when every child's 酘() is true, stopping at the first
    /// false. A node with no children gets true.
    /// </summary>
    internal static void 謮(䇆 node)
    {
        bool flag = true;
        for (int i = node.鍦(), j = 0; j < i; j++)
        {
            if (!node.酘(j).酘())
            {
                flag = false;
                break;
            }
        }
        node.酘(flag);
    }

    /// <summary>
    /// Follows successive 鑭() results until one is null and recomputes each with 謮. The starting
    /// node itself is not recomputed.
    /// </summary>
    internal static void 訧(䇆 node)
    {
        䇆 nodeTreeViewItem = node.鑭();
        if (nodeTreeViewItem != null)
        {
            謮(nodeTreeViewItem);
            訧(nodeTreeViewItem);
        }
    }

    internal static void 謮()
    {
        TraceWriter.贼();
    }

    /// <summary>
    /// Clamps value into the range: (0, 12, 10) gives 10 and (0, -3, 10) gives 0. The minimum test
    /// comes first, so if minimum exceeds maximum, a value below minimum returns minimum and any
    /// other value returns maximum.
    /// </summary>
    internal static int 訧(int minimum, int value, int maximum)
    {
        if (value < minimum)
            return minimum;

        if (value > maximum)
            return maximum;

        return value;
    }

    /// <summary>
    /// With emptyToNull set, "" becomes null. Null, whitespace and any other text pass through
    /// unchanged, and with emptyToNull false the text is always returned as given.
    /// </summary>
    internal static string 訧(string text, bool emptyToNull = true)
    {
        if (emptyToNull && text != null && text.Length == 0)
            text = null;

        return text;
    }

    /// <summary>
    /// Returns true only when both have the same count and each item, cast to string, equals the
    /// value at the same position by ordinal comparison. Two empty collections compare equal.
    /// </summary>
    internal static bool 訧(string[] values, System.Collections.IList items)
    {
        if (values.Length != items.Count)
            return false;

        for (int i = 0; i < values.Length; i++)
        {
            string a = values[i];
            string b = (string)items[i];
            if (!string.Equals(a, b))
                return false;
        }
        return true;
    }

    /// <summary>
    /// Returns true as soon as one non-null item reports 馐(). Null entries are skipped, and an
    /// empty array gives false.
    /// </summary>
    internal static bool 訧(㲣[] items)
    {
        for (int i = 0; i < items.Length; i++)
        {
            㲣 oActiveTreeViewItem = items[i];
            if (oActiveTreeViewItem != null && oActiveTreeViewItem.馐())
                return true;
        }

        return false;
    }

    /// <summary>
    /// UseShellExecute lets the shell open fileName with its associated handler, so fileName may be
    /// a document or a web address rather than an executable. Disposing the Process object after
    /// Start releases its handle without ending the launched program.
    /// </summary>
    internal static void 訧(string fileName)
    {
        using (System.Diagnostics.Process process = new System.Diagnostics.Process())
        {
            process.StartInfo.Arguments = "";
            process.StartInfo.CreateNoWindow = false;
            process.StartInfo.FileName = fileName;
            process.StartInfo.RedirectStandardOutput = false;
            process.StartInfo.UseShellExecute = true;

            process.Start();
        }
    }

    internal static void 訧()
    {
        // Opens a fixed web address through the shell launcher above.
        訧("https://www.vendor.example/purchase");
    }

    /// <summary>
    /// Shortens text longer than maxLength to exactly maxLength, keeping maxLength - 3 characters
    /// and padding with dots. "Quarterly Report" with 10 becomes "Quarter...". Text at or under the
    /// limit is returned unchanged.
    /// </summary>
    internal static string 訧(string text, int maxLength)
    {
        if (text.Length > maxLength)
        {
            text = text.Substring(0, maxLength - 3);
            text = text.PadRight(maxLength, '.');
        }

        return text;
    }
}
