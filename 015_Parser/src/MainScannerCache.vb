' Lazily builds and reuses one Scanner per culture; the invariant accessor simply delegates to the
' per-culture lookup, so both share one cache.
Option Strict On
Option Explicit On


Imports System.Globalization
Friend Class MainScannerCache
    Private Shared scanners As New Dictionary(Of CultureInfo, Scanner)

    Friend Shared Function GetScannerFor(ByVal culture As CultureInfo) As Scanner
        If Not scanners.ContainsKey(culture) Then scanners.Add(culture, New Scanner(culture))
        Return scanners(culture)
    End Function

    Friend Shared Function GetInvariantScanner() As Scanner
        Return GetScannerFor(CultureInfo.InvariantCulture)
    End Function
End Class
