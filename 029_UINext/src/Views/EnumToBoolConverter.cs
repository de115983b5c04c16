/*
 * Converts between an enum value and a bool so that several bool properties can each bind two-way
 * to one enum property, with the converter parameter naming the enum member that bool stands for.
 * Convert answers whether the bound value equals the parameter. ConvertBack hands back the
 * parameter only when the bool is true. Every null, mismatched type or unsupported target type
 * yields DependencyProperty.UnsetValue, which the binding treats as having no value.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace UINext.Views
{
    /// <summary>Implements the EnumToBoolConverter class	. </summary>
    /// <remarks>An converter for binding two-way enumeration types to boolean values. </remarks>
    /// <typeparam name="TEnum">The enumerable type to convert to a boolean.</typeparam>
    internal class EnumToBoolConverter<TEnum> : IValueConverter where TEnum : struct, Enum
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
            {
                return DependencyProperty.UnsetValue;
            }

            if (targetType == null)
            {
                return DependencyProperty.UnsetValue;
            }

            // Without a parameter there is no member to compare against, so no answer can be
            // given.
            if (parameter == null)
            {
                return DependencyProperty.UnsetValue;
            }

            if (value is TEnum)
            {
                var enumeration = (TEnum) value;
                if (parameter is TEnum)
                {
                    var enumParameter = (TEnum) parameter;
                    // Object is accepted as well as bool and bool?, which lets bindings that ask
                    // for a general object target still get a bool.
                    if (targetType == typeof(bool) || targetType == typeof(Nullable<bool>) || targetType == typeof(object))
                    {
                        // Equality of enum values, so a bound value equal to the parameter member
                        // gives true and any other member gives false.
                        return enumeration.Equals(enumParameter);
                    }
                }
            }

            return DependencyProperty.UnsetValue;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
            {
                return DependencyProperty.UnsetValue;
            }

            // The source must be exactly TEnum; a nullable enum source type is rejected here.
            if (targetType == null || targetType != typeof(TEnum))
            {
                return DependencyProperty.UnsetValue;
            }

            if (parameter == null)
            {
                return DependencyProperty.UnsetValue;
            }

            if (value is bool)
            {
                var isSelected = (bool)value;
                if (parameter is TEnum)
                {
                    var selectedEnum = (TEnum) parameter;
                    // On false, UnsetValue makes the binding transfer nothing, so turning one bool
                    // off leaves the enum alone and only the bool turned on sets it.
                    return isSelected ? selectedEnum : DependencyProperty.UnsetValue;
                } 
            }

            return DependencyProperty.UnsetValue;
        }
    }
}
