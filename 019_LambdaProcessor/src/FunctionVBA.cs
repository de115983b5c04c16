/*
 * Holds a VBA function body and builds its opening and closing lines from the name and parameters,
 * declaring every parameter and the return type as Variant.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace LambdaProcessor
{
    public class FunctionVBA : LambdaFunction
    {
        public string VBAFunctionBody { get; private set; }
        /// <summary>
        /// Example: name "Add" with parameters a and b gives "Public Function Add(a As Variant, b
        /// As Variant) As Variant".
        /// </summary>
        public string VBAFunctionDeclaration =>
            "Public Function " + Name + "(" + paramsCommaDelim(ParameterNames) + ") As Variant";

        private static string paramsCommaDelim(List<string> parameterNames)
        {
            if (parameterNames.Count == 0)
                return "";

            var sb = new StringBuilder();
            // Every parameter but the last gets a trailing comma, and the last is appended after
            // the loop. An empty list returns early, so index -1 is never read.
            for (var i = 0; i < parameterNames.Count-1; i++)
            {
                sb.Append(parameterNames[i]);
                sb.Append(" As Variant, ");
            }

            sb.Append(parameterNames[parameterNames.Count - 1]);
            sb.Append(" As Variant");
           
            return sb.ToString();
        }

        public string VBAFunctionClose => "End Function";

        public List<string> ProcsFound;

        public FunctionVBA(string name, List<string> parameters, string functionBody) 
            : base(name, parameters)
        {
            VBAFunctionBody = functionBody;
        }
    }
}
