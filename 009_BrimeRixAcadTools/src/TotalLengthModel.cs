/*
 * One grid row of the totals dialog: an entity type name, how many of that type were selected, and
 * their summed length, with DisplayName supplying the column headers.
 */
using System.ComponentModel;

namespace BrimeRix.Acad.Tools
{
    internal class TotalLengthModel
    {
        public TotalLengthModel(string entity)
        {
            Entity = entity;
            TotalCount = 1;
            TotalLength = 0;
        }

        public TotalLengthModel(LengthModel entity)
        {
            Entity = entity.Name;
            TotalCount = 1;
            TotalLength = entity.Length;
        }

        [DisplayName("Entity")]
        public string Entity { get; set; }
        [DisplayName("Count")]
        public int TotalCount { get; set; }
        [DisplayName("Total Length")]
        public double TotalLength { get; set; }
    }
}
