/*
 * Stores one chosen LLM and its API key in shared static fields, and builds a matching wrapper
 * from them on each AI call. SetAPIKey has to run before AI; until then the fields hold their
 * default values.
 */
using System;

using FenbeRo;

namespace Amy
{
    public static class AIWrapperFactory
    {
        private static LLMToUse _selectedLLM;
        private static string _apiKey;

        #region -------------------- AI --------------------

        /// <summary>
        /// Each call builds a new wrapper from the current stored pair. Any LLMToUse value other
        /// than the two handled cases throws InvalidOperationException.
        /// </summary>
        public static AmyWrapperBase AI(AmyType type, Func<string, IProject> loadComponent)
        {
            switch (_selectedLLM)
            {
                case LLMToUse.GPT4Turbo:
                    return new AmyWrapperOpenAI(_apiKey, type, loadComponent);
                case LLMToUse.Claude:
                    return new AmyWrapperClaude(_apiKey, type, loadComponent);
                default:
                    throw new InvalidOperationException("Cannot connect to an LLM of type " + _selectedLLM.ToString());
            }
        } // AI

        #endregion // -------------------- AI --------------------

        /// <summary>
        /// Replaces both fields together, so later AI calls use the new LLM and key.
        /// </summary>
        public static void SetAPIKey(LLMToUse selectedLLM, string apiKey)
        {
            _selectedLLM = selectedLLM;
            _apiKey = apiKey;
        } // SetAPIKey
    }
}
