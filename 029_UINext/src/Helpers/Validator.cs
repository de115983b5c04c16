using System;
using System.Collections;
using System.Collections.Generic;

namespace UINext.Helpers
{
    /// <summary>
    /// Argument guards used at the start of methods and constructors: each throws the matching
    /// Argument*Exception naming the argument, and does nothing when the value is acceptable.
    /// </summary>
    public static class Validator
    {
        public static void Validate(object value, string name)
        {
            if (value == null)
            {
                throw new ArgumentNullException(name);
            }
        }

        /// <summary>
        /// Both bounds are inclusive.
        /// </summary>
        public static void Validate(int value, int minimum, int maximum, string name)
        {
            if (value < minimum || value > maximum)
            {
                throw new ArgumentOutOfRangeException(name, value, $"Must be between {minimum} and {maximum}.");
            }
        }

        /// <summary>
        /// A list that must exist and hold no null item; it may be empty.
        /// </summary>
        public static void Validate<T>(IEnumerable<T> values, string name)
        {
            Validate(values, true, false, name);
        }

        public static void Validate(IEnumerable values, bool allowEmpty, string name)
        {
            Validate(values, allowEmpty, true, name);
        }

        public static void Validate(IEnumerable values, bool allowEmpty, bool allowNullItems, string name)
        {
            Validate((object)values, name);
            bool empty = true;
            foreach (var item in values)
            {
                empty = false;
                if (item == null && !allowNullItems)
                {
                    throw new ArgumentException("The collection holds a null item.", name);
                }
                if (allowNullItems)
                {
                    break;
                }
            }
            if (empty && !allowEmpty)
            {
                throw new ArgumentException("The collection is empty.", name);
            }
        }
    }
}
