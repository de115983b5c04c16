/*
 * Read-only pair of two names set at construction; only code in this assembly can create one.
 */
using Microsoft.Win32.SafeHandles;

namespace UINext.Views
{
    public class NameTuple
    {
        public string OldName { get; }
        public string OriginalNewName { get; }
        internal NameTuple(string oldName, string originalNewName)
        {
            OldName = oldName;
            OriginalNewName = originalNewName;
        }
    }
}
