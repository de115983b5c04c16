/*
 * Decides whether a WPF multi-binding's current selection meets every condition supplied as the
 * converter parameter. The first bound value is taken as the selection, and the parameter supplies
 * either one predicate or a sequence of them. ProjectSelectionConditions holds the predicates as
 * static readonly delegate fields, so they can be passed as that parameter. The result is true
 * only when no predicate rejects the selection.
 */
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using System.Windows.Data;

namespace UINext.Views
{
    public static class ProjectSelectionConditions
    {
        /// <summary>
        /// Count() walks the whole sequence, so an empty or multi-item selection gives false before
        /// the type test runs.
        /// </summary>
        public static bool SingleIEquationNodeFunc(IEnumerable<Object> nodes)
        {
            return nodes.Count() == 1 && nodes.FirstOrDefault() is IEquationNode;
        }

        public static bool SingleIGroupNodeFunc(IEnumerable<Object> nodes)
        {
            return nodes.Count() == 1 && nodes.FirstOrDefault() is IGroupNode;
        }

        public static readonly Func<IEnumerable<Object>, bool> SingleIEquationNode = SingleIEquationNodeFunc;
        public static readonly Func<IEnumerable<Object>, bool> SingleIGroupNode = SingleIGroupNodeFunc;
    }

    public class ConditionsMultiConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // With no bound values there is no selection to test, so the answer is false.
            if (values.Length < 1) return false;

            var nodes = TryGetOrCreateIEnumerable<Object>(values[0]);
            if (nodes == null) return false;

            var conditions = TryGetOrCreateIEnumerable<Func<IEnumerable<Object>, bool>>(parameter);
            // A missing or unusable parameter means there are no conditions, so any selection
            // passes; otherwise the predicates run in order and the first false one ends the
            // check.
            if (conditions == null) return true;

            foreach (var condition in conditions)
            {
                if (!condition(nodes)) return false;
            }
            return true;
        }

        /// <summary>
        /// A value that is already a sequence of T is returned as is, a lone T is wrapped in a
        /// one-item list, and null or any other type yields null.
        /// </summary>
        internal static IEnumerable<T> TryGetOrCreateIEnumerable<T>(object rawValue)
        {
            if (rawValue == null) return null;
            if (rawValue is IEnumerable<T> enumerable) return enumerable;
            if (rawValue is T single) return new List<T> { single };
            return null;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
