/*
 * Wraps a defined name from either a NetOffice Excel workbook or a SpreadsheetGear workbook behind
 * one interface. A flag set by the constructor chooses which backing object every property reads.
 * RefersToRange and Name turn any exception into a null result, but RefersTo lets exceptions
 * through.
 */
using NetOffice.ExcelApi;
using NetOffice.ExcelApi.Enums;
using SpreadsheetGear;
using System;
using System.Linq;
using ExcelManager;

public class NameEither
{
    private Name _xlName;
    private IName? _ssGearName;
    /// <summary>
    /// When true only _xlName is set, and when false only _ssGearName is set, which is why the
    /// SpreadsheetGear branches use the null-forgiving operator.
    /// </summary>
    private bool _fromXL;

    public NameEither(Name Base)
    {
        _xlName = Base;
        _fromXL = true;
    }
    public NameEither(IName Base)
    {
        _ssGearName = Base;
        _fromXL = false;
    }
    public RangeEither? RefersToRange
    {
        get
        {
            RangeEither? ret;
            if (_fromXL)
            {
                try
                {
                    // Any exception from the ExcelTrier helper or from the RangeEither constructor
                    // makes the property return null.
                    ret = new RangeEither(ExcelTrier.TryGetRange(() => _xlName.RefersToRange, false, true));
                }
                catch (Exception)
                {
                    ret = null;
                }
            }
            else
            {
                try
                {
                    // A name whose reference cannot be read as a range ends here with a null
                    // result.
                    ret = new RangeEither(_ssGearName!.RefersToRange);
                }
                catch (Exception)
                {
                    ret = null;
                }
            }
            return ret;
        }
    }
    public string? Name
    {
        get
        {
            string? ret;
            if (_fromXL)
            {
                try
                {
                    // Excel returns a sheet's name qualified by its sheet, e.g. "Sheet1!Rate". This
                    // keeps only the part after the last '!', "Rate"; a workbook's name, with no
                    // '!', is kept whole.
                    ret = ExcelTrier.tryExcelFunction(() => _xlName.Name.Split('!').Last(), false, true);
                }
                catch (Exception)
                {
                    ret = null;
                }
            }
            else
            {
                try
                {
                    ret = _ssGearName!.Name;
                }
                catch (Exception)
                {
                    ret = null;
                }
            }
            return ret;
        }
    }
    public string? RefersTo
    {
        get
        {
            if (_fromXL)
            {
                // The Excel value goes through ToString, while the SpreadsheetGear value is
                // returned as it is; neither branch catches exceptions.
                return _xlName.RefersTo.ToString();
            }
            else
            {
                return _ssGearName!.RefersTo;
            }
        }
    }
}
