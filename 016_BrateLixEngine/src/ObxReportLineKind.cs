/*
 * Names five kinds of report line: headers, subheaders, subtotals, totals, plain.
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
