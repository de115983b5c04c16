/*
 * Passes lookups through to a component index. A single phrase is looked up alone, while a list is
 * combined by intersection when MatchAllWords is true, the default, or by union otherwise.
 */
using System;
using System.Collections.Generic;
using FenbeRo;

namespace Suggester
{
    public class ComponentSuggesterModel
    {
        private readonly IComponentIndex _currentIndex;

        public ComponentSuggesterModel(IComponentIndex currentIndexFile)
        {
            if (currentIndexFile == null) throw new ArgumentNullException();
            _currentIndex = currentIndexFile;
            MatchAllWords = true;
        }

        public bool MatchAllWords { get; set; }

        public List<IComponentLibraryItem> SuggestedComponents(string phrase)
        {
            return _currentIndex.Suggest(phrase);
        }

        public List<IComponentLibraryItem> SuggestedComponents(List<string> phrases)
        {
            return _currentIndex.Suggest(phrases, MatchAllWords);
        }
    }
}
