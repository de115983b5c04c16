using LambdaProcessor.Converters;
using System.Text;

namespace LambdaProcessor
{
    public static partial class ConverterOBXToXL
    {
        /// <summary>
        /// The function's precedents (its parameter names) become LET bindings around the converted
        /// body, e.g. LET(a,a,b,b,a*b); the body is the last LET argument, which is what
        /// ConverterXLToEquationNode keeps when it reads the LAMBDA back.
        /// </summary>
        private static string convertOBXFnAndPrecsToXLString(FunctionEquationNode obxFn, string validFnName)
        {
            var body = convertOBXFnStringToXLString(obxFn.OBXEquation, validFnName);
            if (obxFn.ParameterNames == null || obxFn.ParameterNames.Count == 0)
                return body;

            var sb = new StringBuilder("LET(");
            foreach (var precedent in obxFn.ParameterNames)
            {
                var letName = ValidNameMaker.ValidName(precedent);
                sb.Append(letName).Append(',').Append(letName).Append(',');
            }
            sb.Append(body).Append(')');
            return sb.ToString();
        }
    }
}
