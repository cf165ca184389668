// Stand-in for the maker's Zenvitor.Infrastructure.Extension library: string search with a
// StringComparison (absent from net48).
using System;

namespace Zenvitor.Infrastructure.Extension
{
    public static class StringExtension
    {
        public static bool Contains(this string source, string value, StringComparison comparison)
        {
            return source != null && value != null && source.IndexOf(value, comparison) >= 0;
        }
    }
}
