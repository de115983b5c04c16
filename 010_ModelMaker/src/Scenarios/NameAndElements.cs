/*
 * Immutable holder that pairs a name with its element combination and a constant flag, all fixed
 * by the constructor.
 */
using FenbeRo;

namespace ModelMaker.Scenarios
{
    internal class NameAndElements
    {
        public NameAndElements(string Name, MMElements elems, bool IsConstant)
        {
            this.Name = Name;
            this.Elems = elems;
            this.IsConstant = IsConstant;
        }

        public string Name { get; }

        public MMElements Elems { get; }

        public bool IsConstant { get; }

    }
}
