/*
 * Holds one property's value as an object, plus a read-only flag.
 */
namespace BrimeRix.Acad.Tools.Tools.SpreadsheetProperties
{
    public class AcProperty
    {
        public object obValue; 

        public bool Readonly;
    }
}
