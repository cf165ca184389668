// Stand-in for the maker's Zenvitor.Utils.VideoGrabber.Utilities.DetectedHttpService: the
// grabber's HTTP detection, which asks the program (GetDecCount) whether the trial's detection
// limit is reached before it reports a video.
using System;

namespace Zenvitor.Utils.VideoGrabber.Utilities
{
    public static class DetectedHttpService
    {
        /// <summary>
        /// Set by the program; true when the trial's detection limit is reached.
        /// </summary>
        public static Func<bool> GetDecCount { get; set; }
    }
}
