/*
 * Pairs an MMElements with a list of values; the parameterless constructor leaves both properties
 * null.
 */
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection.Emit;

namespace ModelMaker
{
    [Serializable()]
    public class DimensionedArrayValues
    {
        public DimensionedArrayValues()
        { }
        public DimensionedArrayValues(MMElements Elems, object[] Vals)
        {
            Elements = Elems;

            // A null array becomes an empty list; otherwise the array is copied into a new list.
            if(Vals == null)
                Values = new List<object>();
            else
                Values = Vals.ToList();
        }
        public MMElements Elements { get; set; }
        public List<object> Values { get; set; }
    }
}
