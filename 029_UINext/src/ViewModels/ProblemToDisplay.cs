/*
 * Display form of a problem: a severity, an optional location and a description, fixed at
 * construction and rendered as one line by ToString.
 */
using FenbeRo;

namespace UINext.ViewModels
{
    public class ProblemToDisplay
    {
        public Severity Severity { get; }
        public string SeverityText
        {
            get
            {
                // Any severity value not listed maps to "Unknown".
                switch (Severity)
                {
                    case FenbeRo.Severity.CriticalError:
                        return "Critical";

                    case FenbeRo.Severity.RegularError:
                        return "Error";

                    case FenbeRo.Severity.Warning:
                        return "Warning";

                    default:
                        return "Unknown";
                }
            }
        }
        public string Location { get; }
        public string Description { get; }

        public ProblemToDisplay(Severity pSeverity, string pLocationName, string pDescription)
        {
            Severity = pSeverity;
            Location = pLocationName;
            Description = pDescription;
        }

        public override string ToString()
        {
            string retVal;

            // A missing location drops the suffix. A warning "Value unused" at "Sheet1" prints
            // "Warning: Value unused at Sheet1"; with no location it prints "Warning: Value
            // unused".
            if (string.IsNullOrEmpty(Location))
                retVal = SeverityText + ": " + Description;
            else
                retVal = SeverityText + ": " + Description + " at " + Location;

            return retVal;
        }
    }
}
