// Stand-in for the maker's ZenvitorWinApi namespace (Win32 constants): the window-message
// numbers the messaging stand-ins post to a form's WndProc.
namespace ZenvitorWinApi
{
    public static class WindowMessages
    {
        public const int WM_KEYDOWN = 0x0100;
        public const int WM_SYSKEYDOWN = 0x0104;
        public const int WM_COPYDATA = 0x004A;
        public const int WM_HOTKEY = 0x0312;
    }
}
