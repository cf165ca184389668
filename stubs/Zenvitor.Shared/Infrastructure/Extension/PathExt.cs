// Stand-in for the maker's Zenvitor.Infrastructure.Extension library: file names and paths (invalid
// characters removed, unique paths in a folder, moving over an existing file).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Zenvitor.Infrastructure.Extension
{
    public static class PathExt
    {
        /// <summary>
        /// A path in <paramref name="dir"/> for <paramref name="name"/> that is neither an existing
        /// file or folder nor one of <paramref name="existing"/>: "name.ext", then "name (1).ext", ...
        /// </summary>
        public static string GetValidPath(this string dir, string name, string[] existing = null)
        {
            return GetValidPath(dir, Path.GetFileNameWithoutExtension(name), Path.GetExtension(name), existing);
        }

        public static string GetValidPath(this string dir, string title, string ext, string[] existing = null)
        {
            if (!string.IsNullOrEmpty(ext) && !ext.StartsWith("."))
                ext = "." + ext;
            // A title that already ends in the extension (a file name) does not get it twice.
            if (!string.IsNullOrEmpty(ext) && title != null && title.EndsWith(ext, StringComparison.OrdinalIgnoreCase))
                title = title.Substring(0, title.Length - ext.Length);
            var taken = new HashSet<string>((existing ?? new string[0]).Where(s => s != null).Select(Path.GetFullPath), StringComparer.OrdinalIgnoreCase);
            for (int i = 0; ; i++)
            {
                var path = Path.GetFullPath(Path.Combine(dir, (i == 0 ? title : string.Format("{0} ({1})", title, i)) + ext));
                if (!taken.Contains(path) && !File.Exists(path) && !Directory.Exists(path))
                    return path;
            }
        }
    }

    public static class FileNameHelper
    {
        private static readonly char[] errorChars = Path.GetInvalidFileNameChars().Concat("\\/:*?\"<>|\r\n\t").Distinct().ToArray();

        /// <summary>The name without the characters a file name cannot hold (Windows rules).</summary>
        public static string RemoveErrorChars(this string name)
        {
            if (string.IsNullOrEmpty(name))
                return name ?? string.Empty;
            return new string(name.Where(c => Array.IndexOf(errorChars, c) < 0).ToArray()).Trim();
        }
    }

    public static class FileDirectoryHelper
    {
        public static string GetFileTitle(string path)
        {
            return string.IsNullOrEmpty(path) ? string.Empty : Path.GetFileNameWithoutExtension(path);
        }

        public static void CreateDirForFilePath(string filePath)
        {
            var dir = Path.GetDirectoryName(Path.GetFullPath(filePath));
            if (!string.IsNullOrEmpty(dir))
                Directory.CreateDirectory(dir);
        }

        /// <summary>Moves the file to <paramref name="dest"/>, replacing a file already there.</summary>
        public static void MoveToOverwrite(this FileInfo file, string dest)
        {
            CreateDirForFilePath(dest);
            if (string.Equals(Path.GetFullPath(file.FullName), Path.GetFullPath(dest), StringComparison.Ordinal))
                return;
            if (File.Exists(dest))
                File.Delete(dest);
            file.MoveTo(dest);
        }
    }
}
