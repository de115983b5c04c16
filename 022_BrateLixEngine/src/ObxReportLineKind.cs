/*
 * Lists the kinds of report line: header, sub-header, sub-total, total and plain.
 */
namespace BrateLix.Engine
{
    internal enum ObxReportLineKind
    {
        Header,
        SubHeader,
        SubTotal,
        Total,
        Plain,
    }
}
