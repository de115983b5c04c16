/*
 * Declares a static class in the converters namespace that has no members.
 */
using Irony.Parsing;

namespace LambdaProcessor.Converters
{
    public static class ConverterXLToVBA
    {
    }
}
