using Irony.Parsing;
using System.Collections.Generic;

namespace LambdaProcessor
{
    public partial class FunctionXL
    {
        /// <summary>
        /// The LAMBDA's parameters are its arguments before the last one, which is the body. A
        /// formula without a LAMBDA has none.
        /// </summary>
        private static List<string> getParamNames(ParseTreeNode parsedText)
        {
            var lambdaNode = ReadLambdasFromExcel.findLambdaNode(parsedText);
            if (lambdaNode == null)
                return new List<string>();

            return ReadLambdasFromExcel.paramNames(lambdaNode);
        }
    }
}
