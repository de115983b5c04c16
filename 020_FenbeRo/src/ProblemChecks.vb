''' <summary>
''' Holds eight string constants naming problem-check categories, so callers can use a constant such
''' as Units instead of retyping its literal key.
''' </summary>
Public Module ProblemChecks
    Public Const Syntax As String = "syntax"
    Public Const References As String = "references"
    Public Const Units As String = "units"
    Public Const EquationConsistency As String = "equation_consistency"
    Public Const Placeholders As String = "placeholders"
    Public Const Unused As String = "unused"
    Public Const UnmergedBalances As String = "unmerged_balances"
    Public Const Style As String = "style"
End Module
