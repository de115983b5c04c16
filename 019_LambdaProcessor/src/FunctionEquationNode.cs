/*
 * A lambda function whose body is OBX equation text, stored alongside the name and parameter names
 * held by LambdaFunction.
 */
using System.Collections.Generic;

namespace LambdaProcessor
{
    public class FunctionEquationNode : LambdaFunction
    {
        public string OBXEquation { get; }

        public FunctionEquationNode(string name, List<string> parameterNames, string obxEquation) 
            : base(name, parameterNames) 
        {
            OBXEquation = obxEquation;
        }

    }
}
