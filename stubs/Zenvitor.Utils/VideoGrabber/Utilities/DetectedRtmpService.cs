// Stand-in for the maker's Zenvitor.Utils.VideoGrabber.Utilities.DetectedRtmpService: the grabber's
// RTMP hook, which the passive downloader suspends for a stream while it downloads that stream
// itself and resumes once the download makes progress. Here it keeps the suspended addresses.
using System;
using System.Collections.Generic;

namespace Zenvitor.Utils.VideoGrabber.Utilities
{
    public static class DetectedRtmpService
    {
        private static readonly HashSet<string> suspended = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>True when the hook for this address was running and is now suspended.</summary>
        public static bool Suspend(string realUrl)
        {
            if (string.IsNullOrEmpty(realUrl))
                return false;
            lock (suspended)
                return suspended.Add(realUrl);
        }

        /// <summary>True when the hook for this address was suspended and now runs again.</summary>
        public static bool Resume(string realUrl)
        {
            if (string.IsNullOrEmpty(realUrl))
                return false;
            lock (suspended)
                return suspended.Remove(realUrl);
        }
    }
}
