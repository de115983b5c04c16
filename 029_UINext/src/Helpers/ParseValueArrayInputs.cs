/*
 * Recognises brace-wrapped text such as {1,2;3} as a list of values and feeds them into an
 * equation node. CouldBeArrayInput checks for the braces, ParsedValues splits the inner text, and
 * ApplyMultipleInputs picks a storage path from the node's kind. Each apply path returns false
 * instead of throwing when the node rejects the values.
 */
using System;


using System.Windows;
using System.Windows.Forms;
using FenbeRo;

namespace UINext.Helpers
{
    public class ParseValueArrayInputs
    {
        
        public static bool CouldBeArrayInput(string inputText)
        {
            var text = inputText.Trim();

            return text.StartsWith("{") && text.EndsWith("}");
        }

        public static string[] ParsedValues(string inputText)
        {
            if (!CouldBeArrayInput(inputText)) 
                return null;
            // Trim strips all leading and trailing braces, and both commas and semicolons split.
            // So {1,2;3} gives 1, 2 and 3, {} gives one empty string, and parts keep their inner
            // spaces.
            return inputText.Trim().Trim(new char[] { '{', '}' }).Split(new char[] { ',', ';' });

        }

        public static bool ApplyMultipleInputs(IEquationNode tNode, string[] arrayValues)
        {
            if (tNode.IsBuiltInTimeNode)
                return false;

            // Built-in time nodes are refused. Dimensioned nodes must be constants with exactly
            // one dimension, and other nodes take the constant or the series path.
            return tNode.HasDimensions
                ? 
                    tNode.IsConstant && tNode.Dimensions.Count == 1 && applyInputsToDimensionedConstant(tNode, arrayValues)
                :
                    tNode.IsConstant 
                    ?
                        applyInputsToScenarioConstant(tNode, arrayValues)
                    :
                        applyInputsToSeries(tNode, arrayValues);
        }

        private static bool applyInputsToScenarioConstant(IEquationNode tNode, string[] arrayValues)
        {
            try
            {
                tNode.AddMultipleInputValues(null, arrayValues);
                return true;

            } catch(Exception ex)
            {
                return false;
            }

        }

        private static  bool applyInputsToSeries(IEquationNode tNode, string[] arrayValues)
        {
            try
            {
                tNode.AddMultipleInputValues(null, arrayValues);
                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        private static bool applyInputsToDimensionedConstant(IEquationNode tNode, string[] arrayValues)
        {
            try
            {
                var onlyDimension = tNode.Dimensions[0];

                // We want the MINIMUM of the two in case there's "BLANK VALUE" inputs in the constant
                var numbValues = onlyDimension.Elements.Count;
                
                // With 4 elements and 6 values, 4 values are applied; with 4 elements and 2
                // values, 2 are applied.
                if (numbValues > arrayValues.Length ) 
                    numbValues = arrayValues.Length;


                for (var i = 0; i < numbValues; i++)
                {
                    // Each value gets its own one-element selection from the single dimension.
                    var elems = new MMElements(onlyDimension);
                    elems.Add(onlyDimension.Elements[i]);

                    tNode.AddMultipleInputValue( elems,arrayValues[i]);
                }
                return true;

            }
            catch (Exception ex)
            {
                return false;
            }
        }
    }

    
}
