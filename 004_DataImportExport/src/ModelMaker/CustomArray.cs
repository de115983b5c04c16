/*
 * Copies one column or one row of a two-dimensional object array into a new flat array, indexing
 * each dimension from zero.
 */
using System;
using System.Linq;

namespace ModelMaker
{
    public static class CustomArray
    {
        public static object[] GetColumn(this object[,] matrix, int columnNumber)
        {
            if (matrix == null)
            {
                throw new ArgumentNullException("matrix");
            }
            // For a 3x2 matrix and column 1, this yields matrix[0,1], matrix[1,1], matrix[2,1].
            return Enumerable.Range(0, matrix.GetLength(0)).Select(x => matrix[x, columnNumber]).ToArray();
        }

        public static object[] GetRow(this object[,] matrix, int rowNumber)
        {
            if (matrix == null)
            {
                throw new ArgumentNullException("matrix");
            }
            // Walks the second dimension, so the result has one entry per column.
            return Enumerable.Range(0, matrix.GetLength(1)).Select(x => matrix[rowNumber, x]).ToArray();
        }
    }
}
