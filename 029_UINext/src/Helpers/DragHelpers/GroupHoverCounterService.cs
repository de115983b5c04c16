using FenbeRo;
using System.Diagnostics;

namespace UINext.Helpers.DragHelpers
{
    // A group will not Unfold unless one hovers on it for 500 milliseconds

    internal static class GroupHoverCounterService
    {
        private static readonly Stopwatch _stopwatch = new Stopwatch();
        private const int MillisecondsToWait = 500;

        private static IGroupNode _stopWatchNodeFollowed = null;

        /// <summary>
        /// Returns false only on the call where the same folded group has been hovered for at least
        /// 500 ms. It then resets, so the next group starts its own count. A null or unfolded group
        /// clears the tracking.
        /// </summary>
        public static  bool ShouldWait(IGroupNode newGroup)
        {
            if (newGroup == null || ! newGroup.Folded)
            {
                _stopWatchNodeFollowed = null;
                _stopwatch.Reset();
                return true; // Indicates to do nothing since there's no change or the group is already un folded
            }

            if (_stopwatch.IsRunning)
            {
                if (newGroup == _stopWatchNodeFollowed) // Same node, let's see if it's been long enough
                {
                    if (_stopwatch.ElapsedMilliseconds >= MillisecondsToWait)
                    {
                        _stopWatchNodeFollowed = null;
                        _stopwatch.Reset();
                        return false; // we can go, it's been MillisecondsToWait milliseconds, we'll take it!
                    }
                }
                else // different groupNode, start over
                {
                    _stopWatchNodeFollowed = newGroup;
                    // Restart zeroes the elapsed time, so moving to another group never inherits
                    // hover time.
                    _stopwatch.Restart();
                }
            }
            else
            {
                _stopWatchNodeFollowed = newGroup;
                _stopwatch.Start();
            }

            return true; // We'll KEEP WAITING
        }
    }

}
