// Stand-in for the maker's Zenvitor.WinAPI.AppConstants (Win32 message numbers).
namespace Zenvitor.WinAPI
{
    public static class AppConstants
    {
        public const int WM_COPYDATA = ZenvitorWinApi.WindowMessages.WM_COPYDATA;
    }
}
