/*
 * Holds an input value with the Excel source it came from, and records whether that value is a
 * single object or an object array.
 */
using FenbeRo;

public class ConstantInput
{
    public ConstantInput(object singleVal, IExcelSource excelSource)
    {
        Value = singleVal;
        ExcelSource = excelSource;
        HasMultipleValues = false;
    }
    public ConstantInput(object[] multipleValues, IExcelSource excelSource)
    {
        Value = multipleValues;
        ExcelSource = excelSource;
        HasMultipleValues = true;
    }
    public object Value { get; private set; }
    public IExcelSource ExcelSource { get; private set; } = null!;
    public bool HasMultipleValues { get; private set; }
}
