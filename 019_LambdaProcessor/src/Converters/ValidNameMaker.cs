/*
 * Makes a name usable by replacing each space with an underscore, so "my var" becomes "my_var";
 * nothing else changes.
 */
using NetOffice.ExcelApi;
using Parser;
using System;

namespace LambdaProcessor.Converters
{
    public static class ValidNameMaker
    {
        public static string ValidName(string possiblyBadName)
        {
            return possiblyBadName.Replace(" ", "_");
        }
    }
}
