/*
 * Holds an Excel formula's text together with its XLParser tree. One constructor parses the given
 * text at once. The other reads a LAMBDA from a workbook Name and throws ArgumentException if none
 * is found there.
 */
using Irony.Parsing;
using System;
using System.Collections.Generic;
using XLParser;

namespace LambdaProcessor
{
    public partial class FunctionXL : LambdaFunction
    {
        public string FunctionText { get; }
        public ParseTreeNode ParsedText { get; }

        public FunctionXL(string name, List<string> parameterNames, string textToParse)
             : base(name, parameterNames)
        {
            ParsedText = ExcelFormulaParser.Parse(textToParse);
            FunctionText = textToParse;
        }

        public FunctionXL(NetOffice.ExcelApi.Name xlName)
            :base(xlName.Name)
        {
            var lambdaFn = ReadLambdasFromExcel.ReadLambdaFunctionFromName(xlName);
            if (lambdaFn == null)
                throw new ArgumentException("xlName");
            
            // Only the tree is copied from the read function, so FunctionText is not assigned on
            // this path.
            ParsedText = lambdaFn.ParsedText;
            ParameterNames = getParamNames(ParsedText);
        }
    }
}
