/*
 * Abstract base that stores a function's name and optional parameter names, which subclasses may
 * reassign through the protected setters.
 */
using System.Collections.Generic;

namespace LambdaProcessor
{
    public abstract class LambdaFunction
    {
        public string Name { get; protected set; }
        public List<string> ParameterNames { get; protected set; }

        public LambdaFunction(string name, List<string> parameterNames)
        {
            Name = name;
            ParameterNames = parameterNames;
        }
        /// <summary>
        /// This overload leaves ParameterNames null, so readers must handle a missing list.
        /// </summary>
        public LambdaFunction(string name)
        {
            Name = name;
        }
    }
}
