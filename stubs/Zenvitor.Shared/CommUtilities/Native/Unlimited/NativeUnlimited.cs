// Stand-in for the maker's Zenvitor.CommUtilities.Native.Unlimited.NativeUnlimited: the check
// whether the maker's "Unlimited" suite launched this program. The suite does not exist here, so
// the program is never launched by it.
namespace Zenvitor.CommUtilities.Native.Unlimited
{
    public static class NativeUnlimited
    {
        public static bool LaunchedByUnlimited { get; private set; }
        public static string AuthorizedAppLanguage { get; private set; }
        public static string AuthorizedAppType { get; private set; }

        public static void AuthorizeCheck()
        {
            LaunchedByUnlimited = false;
            AuthorizedAppLanguage = null;
            AuthorizedAppType = null;
        }
    }
}
