/*
 * Decides whether a time-axis menu item is checked for the current selection. It needs exactly two
 * bound values, an int and a collection holding a single group node. The parameter tells whether
 * this item stands for the primary axis, and the item is checked when the group's axis matches it.
 * Any other shape of input gives false.
 */
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;

namespace UINext.Views
{
    public class SelectedGroupToCheckedMenuItemMultiConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            if (values.Length != 2) return false;
            if (!(values[0] is int)) return false;
            if (!(values[1] is ICollection<INode> nodes) || nodes.Count != 1) return false;
            if (!(nodes.First() is IGroupNode groupNode)) return false;

            // The parameter must be a boxed bool, or this cast throws.
            var currentTimeAxisIsPrimary = (bool)parameter;

            switch (groupNode.TimeAxis)
            {

                case TimeAxis.Primary:
                    return currentTimeAxisIsPrimary;

                case TimeAxis.Secondary:
                    return !currentTimeAxisIsPrimary;

                // Axis values other than Primary and Secondary throw here instead of returning
                // false.
                default:
                    throw new InvalidOperationException(
                        "SelectedGroupToCheckedMenuItemMultiConverter only supports TimeAxis.Primary or TimeAxis.Secondary.");
            }
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
