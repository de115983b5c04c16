using System;
using System.Collections.Generic;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// "Did you mean X?" suggester for not-found item names, using a case-insensitive Levenshtein distance.
    /// </summary>
    public static class NameSuggester
    {
        // Maximum edit distance at which a candidate counts as a plausible typo match.
        private const int MaxDistance = 3;

        /// <summary>
        /// Returns the candidate closest to <paramref name="name"/> by case-insensitive Levenshtein distance,
        /// tie-broken by first occurrence in <paramref name="candidates"/>, or null if no candidate is within the
        /// typo threshold, or either argument is null.
        /// </summary>
        public static string Suggest(string name, IEnumerable<string> candidates)
        {
            if (name == null || candidates == null)
            {
                return null;
            }

            string best = null;
            int bestDistance = int.MaxValue;
            // Both sides are lowercased so "revenue" and "Revenue" score distance 0.
            string needle = name.ToLowerInvariant();
            foreach (string candidate in candidates)
            {
                if (candidate == null)
                {
                    continue;
                }

                int d = Levenshtein(needle, candidate.ToLowerInvariant());
                // Strict less-than keeps the earliest candidate on a tie; for "cost" against
                // "cast" then "coat", both distance 1, "cast" wins.
                if (d < bestDistance)
                {
                    bestDistance = d;
                    best = candidate;
                }
            }

            // With no candidates, or the nearest more than 3 edits away, no suggestion is given;
            // "taxes" vs "tax" is distance 2 and is suggested.
            return (best != null && bestDistance <= MaxDistance) ? best : null;
        }

        private static int Levenshtein(string a, string b)
        {
            int n = a.Length;
            int m = b.Length;
            // The grid is (n+1) by (m+1) ints, so memory grows with the product of the two
            // lengths.
            int[,] grid = new int[n + 1, m + 1];
            for (int i = 0; i <= n; i++)
            {
                grid[i, 0] = i;
            }

            for (int j = 0; j <= m; j++)
            {
                grid[0, j] = j;
            }

            for (int i = 1; i <= n; i++)
            {
                for (int j = 1; j <= m; j++)
                {
                    int cost = a[i - 1] == b[j - 1] ? 0 : 1;
                    int deletion = grid[i - 1, j] + 1;
                    int insertion = grid[i, j - 1] + 1;
                    int substitution = grid[i - 1, j - 1] + cost;
                    // Each cell takes the cheapest of a delete, an insert, or a substitute that is
                    // free when the characters match.
                    int min = deletion < insertion ? deletion : insertion;
                    min = substitution < min ? substitution : min;
                    grid[i, j] = min;
                }
            }

            return grid[n, m];
        }
    }
}
