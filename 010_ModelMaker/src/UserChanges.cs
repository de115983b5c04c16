/*
 * Groups changed row numbers by change type and then by sheet name. BlocksForSheet turns one
 * sheet's rows into runs of consecutive rows, given as inclusive min/max pairs.
 */
using System.Linq;

namespace ModelMaker
{
    public class UserChanges : System.Collections.Generic.Dictionary<UserChangesType, UserChangesOfOneType>
    {
        public bool Any()
        {
            foreach (UserChangesOfOneType ocType in this.Values)
            {
                // LINQ Any on the inner dictionary is true once any sheet key exists, even if that
                // sheet's row list is empty.
                if (ocType.Any()) return true;
            }
            return false;
        }
    }

    public class UserChangesOfOneType : System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<int>>
    {
        public System.Collections.Generic.List<RowMinMaxPair> BlocksForSheet(string sheetName)
        {
            var result = new System.Collections.Generic.List<RowMinMaxPair>();
            // The indexer throws KeyNotFoundException when the sheet has no entry.
            System.Collections.Generic.List<int> rows = this[sheetName];
            if (rows.Any())
            {
                if (rows.Count() == 1)
                {
                    result.Add(new RowMinMaxPair(rows[0], rows[0]));
                }
                else
                {
                    // Sorts the stored list in place. For example, rows 5,2,3,7 become 2,3,5,7,
                    // giving blocks (2,3), (5,5) and (7,7).
                    rows.Sort();
                    int thisMin = rows[0];
                    int thisMax = thisMin;
                    // iterate through the sorted rows, splitting whenever we find a gap
                    for (int i1 = 1; i1 < rows.Count(); i1++)
                    {
                        int rowNum = rows[i1];
                        // A repeated row is not thisMax + 1, so it takes the gap branch.
                        if (rowNum == thisMax + 1)
                        { // add current
                            thisMax += 1;
                            // There is no flush after the loop, so the last row must close the
                            // open block here and in the gap branch.
                            if (i1 == rows.Count() - 1) // catch last one
                                result.Add(new RowMinMaxPair(thisMin, thisMax));
                        }
                        else
                        { // gap found: close the current block
                            result.Add(new RowMinMaxPair(thisMin, thisMax));
                            thisMin = rowNum;
                            thisMax = rowNum;
                            if (i1 == rows.Count() - 1) // catch last one
                                result.Add(new RowMinMaxPair(thisMin, thisMax));
                        }
                    }
                }
            }
            return result;
        }
    }

    /// <summary>
    /// Both Min and Max are inclusive row numbers.
    /// </summary>
    public class RowMinMaxPair
    {
        internal RowMinMaxPair(int min, int max)
        {
            this.Min = min;
            this.Max = max;
        }

        public int Min { get; }

        public int Max { get; }
    }
}
