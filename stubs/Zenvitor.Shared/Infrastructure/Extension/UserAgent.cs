// Stand-in for the maker's Zenvitor.Infrastructure.Extension.UserAgent: User-Agent strings the
// downloaders send.
namespace Zenvitor.Infrastructure.Extension
{
    public static class UserAgent
    {
        public const string Chrome = "Mozilla/5.0 (Windows NT 10.0; Win64; x64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/120.0.0.0 Safari/537.36";
    }
}
