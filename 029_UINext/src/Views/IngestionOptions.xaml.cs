/*
 * A dialog lets the user choose the worksheet columns for labels, units, constants, the first time
 * period and row totals. The constructor shows the given column numbers as spreadsheet letters.
 * The boxes accept either numbers or letters. On OK, inputsValid checks the text through
 * checkColumns and then setResultProperties converts each box back to a number. Those numbers are
 * stored in fields that the properties expose. The fields are only filled at that point, so
 * callers should read the properties after a true DialogResult. The units column may be left blank
 * once the user confirms it, and UnitsColumn then reports -1.
 */
using System;

#region

using System.Windows;
using Microsoft.VisualBasic;

#endregion

namespace UINext.Views;

/// <summary>
///     Interaction logic for IngestionOptions.xaml
/// </summary>
public partial class IngestionOptions : Window
  {
    /// <summary>
    /// Letters are converted by subtracting this code, so A becomes 0 before the +1 offset is
    /// applied.
    /// </summary>
    private const int ascCapitalA = 65;
    private int _constCol;
    private int _firstTimeCol;
    private int _unitsCol;
    private int _nameCol;
    private int _totalsCol;
    /// <summary>
    /// Set by inputsValid before the results are stored; it controls both the units checks and what
    /// UnitsColumn returns.
    /// </summary>
    private bool _checkUnits;

    public IngestionOptions(int firstTimeCol, int nameCol, int unitsCol, int constCol, int totalsCol)
    {
      InitializeComponent();
      // A 0 argument shows an empty box; a negative one throws ArgumentOutOfRangeException.
      firstTimeColumn.Text = convertToColumnLetter(firstTimeCol);
      constantsColumn.Text = convertToColumnLetter(constCol);
      labelColummn.Text = convertToColumnLetter(nameCol);
      unitsColumn.Text = convertToColumnLetter(unitsCol);
      totalsColumn.Text = convertToColumnLetter(totalsCol);
    }

    public int TotalsColumn
      => _totalsCol;

    public int ConstantsColumn
      => _constCol;

    public int FirstTimeColumn
      => _firstTimeCol;

    /// <summary>
    /// Returns -1 instead of the stored value when the user accepted having no units column.
    /// </summary>
    public int UnitsColumn
    {
      get
      {
        if (_checkUnits)
          return _unitsCol;

        return -1;
      }
    }

    public int NameColumn
      => _nameCol;

    private void Button_Click(object sender, RoutedEventArgs e)
    {
      // Validation must run first because it may prompt about units and it sets _checkUnits, which
      // setResultProperties' consumers depend on.
      string errMessage = inputsValid();
      if (string.IsNullOrEmpty(errMessage))
      {
        setResultProperties();
        DialogResult = true;
        Hide();
      }
      else
      {
        // A failed check only shows the message, so the dialog stays open for correction.
        MessageBox.Show(errMessage, "Openbox");
      }
    }

    /// <summary>
    /// The totals column is read back here as well, so TotalsColumn reflects the user's choice; an
    /// empty totals box gives 0, as the constructor shows 0 as an empty box.
    /// </summary>
    private void setResultProperties()
    {
      _totalsCol = string.IsNullOrEmpty(totalsColumn.Text) ? 0 : columnNumber(totalsColumn.Text);
      _constCol = columnNumber(constantsColumn.Text);
      _firstTimeCol = columnNumber(firstTimeColumn.Text);
      // With an empty units box this stores int.MinValue, which UnitsColumn masks as -1.
      _unitsCol = columnNumber(unitsColumn.Text);
      _nameCol = columnNumber(labelColummn.Text);
    }

    private void Button_Click_1(object sender, RoutedEventArgs e)
    {
      DialogResult = false;
      Hide();
    }

    private string inputsValid()
    {
      // Answering Yes continues without units; No returns a message, so Button_Click reports it
      // and keeps the dialog open.
      if (string.IsNullOrEmpty(unitsColumn.Text))
      {
        if (MessageBox.Show("You have not specified a column for the units. Is this deliberate - for example, because the model has no units column?", "Openbox", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
        {
          _checkUnits = false;
        }
        else
        {
          return "No units column specified";
        }
      }
      else
        _checkUnits = true;

      // The totals and subscript checks are switched off for this call by the two false flags.
      var checkResult = checkColumns(constantsColumn.Text, firstTimeColumn.Text, false, false, totalsColumn.Text,
        _checkUnits, unitsColumn.Text, labelColummn.Text);
      return checkResult;
    }

    private static bool validInteger(string testText, int maxValue)
      => validInteger(testText, maxValue, 1);

    /// <summary>
    /// Accepts only integer text within the inclusive range minValue to maxValue; empty text fails.
    /// </summary>
    private static bool validInteger(string testText, int maxValue, int minValue)
    {
      if (string.IsNullOrEmpty(testText))
        return false;
      if (!int.TryParse(testText, out var res))
        return false;

      return !(res < minValue) && !(res > maxValue);
    }

    /// <summary>
    /// Empty text gives int.MinValue, which fails every bounds check. "12" gives 12, and "ab" is
    /// upper-cased and read as AB, which is 28.
    /// </summary>
    private static int columnNumber(string colText)
    {
      if (string.IsNullOrEmpty(colText))
        return int.MinValue;

      if (int.TryParse(colText, out var result))
        return result;

      // Assume the user has entered a Excel-style column reference e.g. AB
      return convertXLAlphaColReference(colText.ToUpper());
    }

    private static bool withinBounds(int testInt, int minValue, int maxValue)
      => !(testInt < minValue) && !(testInt > maxValue);

    /// <summary>
    /// Returns the message of the first rule that fails, or "" when all pass. Because the rules run
    /// in order, missing or out-of-range columns are reported before clashes between columns.
    /// </summary>
    private static string checkColumns(string constColText, string firstTimeColText, bool checkTotal,
      bool checkSubscripts,
      string totalsColText, bool checkUnits, string unitsColText, string inputNameColText)
    {
      var constCol = columnNumber(constColText);
      var firstTimeCol = columnNumber(firstTimeColText);
      var totalCol = columnNumber(totalsColText);
      var unitsCol = columnNumber(unitsColText);
      var nameCol = columnNumber(inputNameColText);
      var subscriptCol = 0;
      if (!withinBounds(nameCol, 1, 100))
        return "You must choose which column the labels will go in, and it must be less than 100.";

      if (!withinBounds(constCol, 1, 100))
        return "You must choose which column the constants will go in, and it must be less than 100.";

      if (!withinBounds(firstTimeCol, 1, 100))
        return "You must choose which column the first time period will be in, and it must be less than 100.";

      if (checkTotal && !withinBounds(totalCol, 1, 100))
        return
          "You must decide which column the row totals will be in and it must be less than 100";

      if (checkUnits)
      {
        if (!withinBounds(unitsCol, 1, 100))
          return "You must specify a column number, less than 100, for the units.";
        if (nameCol == unitsCol)
          return "The units and the labels cannot be in the same column.";
        if (unitsCol == constCol)
          return "The units and the constants cannot be in the same column.";
        if (firstTimeCol == unitsCol)
          return "The first time period and the units cannot be in the same column.";
      }

      if (nameCol == constCol)
        return "The constants and the labels cannot be in the same column.";
      if (firstTimeCol == nameCol)
        return "The first time period and the labels cannot be in the same column.";
      if (firstTimeCol == constCol)
        return "The first time period and the constants cannot be in the same column.";
      // Requires a gap column before the time columns. For example, labels in A (1) and constants
      // in B (2) force the first time column to be D (4) or later. An empty units box yields
      // int.MinValue, so its term here never fails.
      if (firstTimeCol < constCol + 2 || firstTimeCol < nameCol + 2 || firstTimeCol < unitsCol + 2)
        return "You must leave at least one blank column to the left of the first time column";
      if (checkSubscripts)
      {
        // The array names are taken to sit immediately right of the input names.
        subscriptCol = nameCol + 1;
        if (checkUnits && subscriptCol == unitsCol)
        {
          return "The array names and the units cannot be in the same column. You need to leave a column to the right of the input names.";
        }
        
        if (subscriptCol == constCol)
          return "The array names and the constants cannot be in the same column. You need to leave a column to the right of the input names.";

        if (subscriptCol == firstTimeCol)
          return "The array names and the first time column cannot be the same. You need to leave a column to the right of the input names.";
      }

      if (checkTotal)
      {
        if (totalCol == nameCol)
        {
          return "The FAST row totals and the names of the variables cannot be in the same column.";
        }

        if (checkUnits && totalCol == unitsCol)
        {
          return "The FAST row totals and the units cannot be in the same column.";
        }

        if (totalCol == constCol)
          return "The FAST row totals and the constants cannot be in the same column.";

        if (totalCol == firstTimeCol)
          return "The FAST row totals column and the first time column cannot be the same.";

        if (totalCol == subscriptCol)
          return
            "The FAST row totals and the array names cannot be in the same column. You need to leave a column to the right of the input names.";
      }

      return "";
    }

    /// <summary>
    /// Reads up to three letters as a 1-based column. "AB" gives 1 + 26·1 + 0 + 1 = 28, and "ABC"
    /// gives 2 + 26·2 + 676·1 + 1 = 731.
    /// </summary>
    public static int convertXLAlphaColReference(string columnAlphaRef)
    {
      // handle case where the users adds a '$' character before the column name in the reference
      columnAlphaRef = columnAlphaRef.Replace("$", "");
      // "$AB" is read as "AB"; text that is empty after removing "$", or longer than three
      // characters, gives int.MinValue.
      if (Strings.Len(columnAlphaRef) < 1 || Strings.Len(columnAlphaRef) > 3)
      {
                return int.MinValue;
      }
            var correctedString = columnAlphaRef.ToUpper();

      var lastLetter = Strings.Asc(Strings.Right(correctedString, 1)) - ascCapitalA;
      var firstLetter = 0;
      var secLetter = 0;

      if (Strings.Len(correctedString) > 1)
        firstLetter = Strings.Asc(Strings.Right(correctedString, 2)) - ascCapitalA + 1;

      if (Strings.Len(columnAlphaRef) == 3)
        secLetter = Strings.Asc(Strings.Left(correctedString, 1)) - ascCapitalA + 1;

      // The last letter must map to 0..25 and any earlier letter to 1..26, so a digit or symbol
      // anywhere gives int.MinValue.
      if (lastLetter < 0 || firstLetter < 0 || secLetter < 0 || lastLetter > 25 || firstLetter > 26 || secLetter > 26)
      {
                return int.MinValue;
      }

      return lastLetter + 26 * firstLetter + 676 * secLetter + 1;
    }

    private static string convertToColumnLetter(int colNumber)
    {
      if (colNumber < 0)
        throw new ArgumentOutOfRangeException();

      if (colNumber == 0)
        return "";
      return getColumnLetter(colNumber);
    }

    private static string getColumnLetter(int pIndex)
    {
      string digit;
      // 28 gives num 2 and num2 1, producing "A" + "B" = "AB". 26 gives num 26 and num2 0,
      // producing "Z" alone.
      int num = (pIndex - 1) % 26 + 1, num2 = (pIndex - 1) / 26;
      if (num == 26)
        digit = "Z";
      else
        digit = ((char)(64 + num))+"";

      // Recurses on the remaining higher-order part, so each call adds one letter on the right.
      if (num2 > 0)
        return getColumnLetter(num2) + digit;

      return digit;
    }

    private static string convertToColumnLetter(string colNumber)
    {
      var value = 0;
      // Letter text such as "ab" becomes 28 here and is then shown again as "AB".
      if (!Information.IsNumeric(colNumber))
      {
        value = columnNumber(colNumber);
      }

      return convertToColumnLetter(value);
    }
  }
