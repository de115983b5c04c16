' Builds an Excel LAMBDA from an equation node and registers it as a workbook name through the
' NetOffice Excel application. InsertLambda turns the node's precedents into parameters, converts
' the node to Excel text, makes sure a workbook is open, and then adds the name through
' ExcelTrier. When that fails it submits an issue and returns False. paramsAndFormula assembles
' the formula text.
Imports System.Text
Imports LambdaProcessor
Imports FenbeRo

''' <summary>
''' Class to make lambdas in excel
''' </summary>
Public NotInheritable Class LambdaMaker

    Public Overloads Shared Function InsertLambda(xlApp As NetOffice.ExcelApi.Application,
                                                item As IEquationNode,
                                                insertPrecedentsAsLets As Boolean) As Boolean
        If xlApp Is Nothing Then
            Throw New ArgumentNullException("xlApp")
        End If

        Dim fname As String = item.Name
        ' Each precedent's name becomes one parameter, kept in precedent order.
        Dim params As List(Of String) = item.Precedents.ConvertAll(Function(x) x.Name)
        Dim letterFn As New FunctionEquationNode(fname, params, item.EquationOBXInternal)

        Dim escapedFunction As FunctionXL = ConverterOBXToXL.Convert(letterFn, insertPrecedentsAsLets)

        ' why do we need to add a workbook to get any item?
        If xlApp.ActiveWorkbook Is Nothing Then
            Using Books As NetOffice.ExcelApi.Workbooks = xlApp.Workbooks
                Books.Add()
            End Using
        End If
        Dim Names As NetOffice.ExcelApi.Names = xlApp.Names

        ' add code to add new name
        Dim finalFormula As String = paramsAndFormula(escapedFunction)
        ' The third argument of Names.Add makes the name visible, and the add runs only when
        ' ExcelTrier invokes this action.
        Dim insertNameAction As Action =
            Sub() Names.Add(escapedFunction.Name, finalFormula, True)

        Dim message = $"Could not insert the following LAMBDA: {finalFormula}"
        If ExcelTrier.tryExcelAction(insertNameAction, True, False) Then
            Return True
        Else
            Telemetry.SubmitIssue(message, Nothing)
            Return False
        End If

    End Function

    Private Shared Function paramsAndFormula(lambdaFormula As FunctionXL) As String
        Dim s As New StringBuilder()

        ' Parameters and body are joined by commas: names {a, b} with body a+b give
        ' =LAMBDA(a,b,a+b), and with no parameters the result is =LAMBDA(a+b).
        s.Append("=LAMBDA(")
        For ix As Integer = 0 To lambdaFormula.ParameterNames.Count - 1
            s.Append(lambdaFormula.ParameterNames(ix))
            s.Append(",")
        Next
        s.Append(lambdaFormula.FunctionText)
        s.Append(")")

        Return s.ToString

    End Function


End Class
