// Stand-in for the maker's Zenvitor.Utils.VideoConverter engine lifetime (Initialization). The
// stand-in converter keeps no engine-wide state, so there is nothing to release.
namespace Zenvitor.Utils.VideoConverter
{
    public static class Initialization
    {
        public static void UnInitialize()
        {
        }
    }
}
