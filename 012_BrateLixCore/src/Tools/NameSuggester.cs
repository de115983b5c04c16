using System;
using System.Collections.Generic;
using System.Linq;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Suggests a close name for a name a caller could not find, so an error can say
    /// "did you mean" instead of only that the name is unknown.
    /// </summary>
    public static class NameSuggester
    {
        /// <summary>Longest spelling distance that still counts as a suggestion.</summary>
        private const int MaxDistance = 3;

        /// <summary>
        /// The candidate closest to <paramref name="name"/> by spelling, case-insensitively,
        /// or null when none is within reach. An exact match is the closest of all, so this
        /// also covers a name that differs from a candidate only by case.
        /// </summary>
        public static string Suggest(string name, IEnumerable<string> candidates)
        {
            // Suggest returns the first candidate seen among those at the smallest distance, so
            // candidate order breaks ties.
            if (name == null || candidates == null)
                return null;
            string best = null;
            int bestDistance = int.MaxValue;
            // Both sides are lower-cased, so a case-only difference scores 0. The returned name
            // keeps the candidate's own casing.
            string folded = name.ToLowerInvariant();
            foreach (var candidate in candidates)
            {
                if (candidate == null)
                    continue;
                int distance = Levenshtein(folded, candidate.ToLowerInvariant());
                if (distance < bestDistance)
                {
                    bestDistance = distance;
                    best = candidate;
                }
            }
            // Example: "revnue" against "Revenue" is distance 1 and is suggested; a name four or
            // more edits from every candidate gets null.
            return bestDistance <= MaxDistance ? best : null;
        }

        /// <summary>
        /// Standard edit-distance table with cost 1 per insertion, deletion or substitution. It
        /// uses O(len(a) × len(b)) memory, so very long names are costly.
        /// </summary>
        private static int Levenshtein(string a, string b)
        {
            var distance = new int[a.Length + 1, b.Length + 1];
            for (int i = 0; i <= a.Length; i++)
                distance[i, 0] = i;
            for (int j = 0; j <= b.Length; j++)
                distance[0, j] = j;
            for (int i = 1; i <= a.Length; i++)
            {
                for (int j = 1; j <= b.Length; j++)
                {
                    int cost = a[i - 1] == b[j - 1] ? 0 : 1;
                    int deletion = distance[i - 1, j] + 1;
                    int insertion = distance[i, j - 1] + 1;
                    int substitution = distance[i - 1, j - 1] + cost;
                    int shorter = deletion < insertion ? deletion : insertion;
                    distance[i, j] = substitution < shorter ? substitution : shorter;
                }
            }
            return distance[a.Length, b.Length];
        }
    }
}
