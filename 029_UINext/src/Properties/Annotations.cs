using System;

namespace UINext.Annotations
{
    /// <summary>
    /// Marks a method that raises PropertyChanged for the property named by its argument (as in
    /// JetBrains' code annotations): a hint for code analysis, with no effect when running.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class NotifyPropertyChangedInvocatorAttribute : Attribute
    {
        public NotifyPropertyChangedInvocatorAttribute() { }

        public NotifyPropertyChangedInvocatorAttribute(string parameterName)
        {
            ParameterName = parameterName;
        }

        public string ParameterName { get; }
    }
}
