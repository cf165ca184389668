// Stand-in for the maker's Zenvitor.CommUtilities.Utils: the file-name helpers that
// Zenvitor.Net.Video's SpideredVideoInfo calls (a name made from the current time, and a title
// cleaned for use as a file name).
using System;
using System.Linq;

namespace Zenvitor.CommUtilities
{
    public static partial class Utils
    {
        // Characters Windows does not allow in a file name; control characters are dropped too.
        private static readonly char[] invalidFileNameChars = { '\\', '/', ':', '*', '?', '"', '<', '>', '|' };

        /// <summary>
        /// A file name from the current time: the date, and with <paramref name="withTime"/> the
        /// time of day after <paramref name="separator"/>, e.g. "20240131-154502".
        /// </summary>
        public static string GetFilenameFromTime(bool withTime, string separator)
        {
            var now = DateTime.Now;
            return withTime ? now.ToString("yyyyMMdd") + separator + now.ToString("HHmmss") : now.ToString("yyyyMMdd");
        }

        /// <summary>
        /// The text without the characters a file name may not hold, trimmed; empty for null.
        /// </summary>
        public static string RemoveInvalidChars(string text)
        {
            if (string.IsNullOrEmpty(text)) return string.Empty;
            return new string(text.Where(c => !char.IsControl(c) && !invalidFileNameChars.Contains(c)).ToArray()).Trim();
        }
    }
}
