/*
 * Raises PropertyChanged for each public instance property of the object's runtime type, so
 * bindings read every value again at once.
 */
using GalaSoft.MvvmLight;
using FenbeRo;

using System;
using System.Reflection;


namespace UINext.Helpers
{
    public static class ObservableObjectExtensions
    {
        public static void RaiseAllPropertyChanged(this ObservableObject observableObject)
        {
            Type type = observableObject.GetType();
            try
            {
                foreach (PropertyInfo prop in type.GetProperties(BindingFlags.Instance | BindingFlags.Public))
                {
                    observableObject.RaisePropertyChanged(prop.Name);
                }
            }
            catch (TargetParameterCountException targetException)
            {
                // If a TargetParameterCountException escapes the loop, it is reported through
                // Telemetry, and the remaining properties are not raised.
                Telemetry.SubmitIssue("Could not find the properties of " + type.Name);
                Telemetry.SubmitException(targetException);
            }
        }
    }
}
