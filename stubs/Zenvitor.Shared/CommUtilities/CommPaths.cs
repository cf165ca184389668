// Part of the stand-in for the maker's Zenvitor.CommUtilities: the folder where the comm module
// keeps its own records (trial start, feedback reports, statistics).
using System;
using System.IO;

namespace Zenvitor.CommUtilities
{
    internal static class CommPaths
    {
        public static string DataDir
        {
            get
            {
                return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zenvitor", "CommUtilities");
            }
        }
    }
}
