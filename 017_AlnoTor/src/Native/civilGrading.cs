// Stand-in for the enums of the native grading engine (namespace civilGrading of the host's
// MiteroGradingAcad.arx module). The managed enums are cast to these, so the order is the same.
namespace AlnoTor.civilGrading
{
    public enum EGradingCornerType
    {
        eGradingRoundedCorners,
        eGradingSharpCorners,
        eGradingOldCorners
    }

    public enum EGradingProfileAlignment
    {
        eGradingVertical,
        eGradingOrthogonal
    }
}
