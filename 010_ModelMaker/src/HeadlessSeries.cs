/*
 * Plain data record for one named series: its flags, axis, units, and arrays of nullable values,
 * errors and text.
 */
namespace ModelMaker
{
    public sealed class HeadlessSeries
    {
        public string Name;
        public string ElementCombination;
        public string Units;
        public bool IsConstant;
        public bool IsCheck;
        public bool IsAlert;
        public int Axis;
        public double?[] Values;
        public string[] Errors;
        public string[] Text;
    }
}
