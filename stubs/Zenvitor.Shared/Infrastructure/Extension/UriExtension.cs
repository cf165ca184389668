// Stand-in for the maker's Zenvitor.Infrastructure.Extension library: ForceCanonical, the canonical
// form of an absolute Uri (lower-case scheme and host, default port dropped, path escaped).
using System;

namespace Zenvitor.Infrastructure.Extension
{
    public static class UriExtension
    {
        public static Uri ForceCanonical(this Uri uri)
        {
            if (uri == null || !uri.IsAbsoluteUri)
                return uri;
            return new Uri(uri.GetComponents(UriComponents.AbsoluteUri, UriFormat.UriEscaped));
        }
    }
}
