// Stand-in for the maker's Zenvitor.CommUtilities hotkey support (HotkeyInfo, HotKeyHandler,
// HotkeyHelper), which registers system-wide hotkeys with user32. Under Mono an application-wide
// key filter catches the keys while the program has focus; a caught key is posted to the
// registering window as WM_HOTKEY (wParam = the key's id), and HandleMessages, called from that
// window's WndProc, runs the handler.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.WinAPI;
using ZenvitorWinApi;

namespace Zenvitor.CommUtilities
{
    public delegate void HotKeyHandler();

    public class HotkeyInfo
    {
        public HotkeyInfo(string name, string description, Keys hotkey, HotKeyHandler handler)
        {
            Name = name;
            Description = description;
            Hotkey = hotkey;
            Handler = handler;
        }

        public string Name { get; private set; }
        public string Description { get; private set; }
        public Keys Hotkey { get; private set; }
        public HotKeyHandler Handler { get; private set; }
    }

    public static class HotkeyHelper
    {
        private static readonly Dictionary<int, HotkeyInfo> registered = new Dictionary<int, HotkeyInfo>();
        private static readonly List<HotkeyInfo> failed = new List<HotkeyInfo>();
        private static readonly KeyFilter filter = new KeyFilter();
        private static IntPtr window;
        private static bool filterAdded;
        private static int nextId = 1;

        /// <summary>
        /// Registers the keys for the window. A key already taken (twice in the list, or by an
        /// earlier registration) fails; Keys.None is left unregistered. False when any failed.
        /// </summary>
        public static bool RegisterHotkeys(IntPtr hWnd, List<HotkeyInfo> hotkeys)
        {
            window = hWnd;
            failed.Clear();
            foreach (var info in hotkeys ?? new List<HotkeyInfo>())
            {
                if (info == null || (info.Hotkey & Keys.KeyCode) == Keys.None)
                    continue;
                if (registered.Values.Any(r => r.Hotkey == info.Hotkey))
                {
                    failed.Add(info);
                    continue;
                }
                registered.Add(nextId++, info);
            }
            if (registered.Count > 0 && !filterAdded)
            {
                Application.AddMessageFilter(filter);
                filterAdded = true;
            }
            return failed.Count == 0;
        }

        public static void UnRegisterHotkeys()
        {
            registered.Clear();
            failed.Clear();
            if (filterAdded)
            {
                Application.RemoveMessageFilter(filter);
                filterAdded = false;
            }
        }

        /// <summary>
        /// The keys that failed in the last registration, e.g. "Ctrl+F5, Alt+R".
        /// </summary>
        public static string GetFailedKeyNames()
        {
            var converter = new KeysConverter();
            return string.Join(", ", failed.Select(f => converter.ConvertToString(f.Hotkey)));
        }

        /// <summary>
        /// Runs the handler of a WM_HOTKEY for a registered key; true when the message was one.
        /// </summary>
        public static bool HandleMessages(ref Message m)
        {
            HotkeyInfo info;
            if (m.Msg != WindowMessages.WM_HOTKEY || !registered.TryGetValue(m.WParam.ToInt32(), out info))
                return false;
            if (info.Handler != null)
                info.Handler();
            return true;
        }

        private class KeyFilter : IMessageFilter
        {
            public bool PreFilterMessage(ref Message m)
            {
                if (m.Msg != WindowMessages.WM_KEYDOWN && m.Msg != WindowMessages.WM_SYSKEYDOWN)
                    return false;
                var key = ((Keys)(m.WParam.ToInt64() & 0xFFFF) & Keys.KeyCode) | Control.ModifierKeys;
                var hit = registered.FirstOrDefault(r => r.Value.Hotkey == key);
                if (hit.Value == null)
                    return false;
                var target = MessageDispatch.FindTarget(window);
                return MessageDispatch.Post(target, WindowMessages.WM_HOTKEY, new IntPtr(hit.Key), IntPtr.Zero);
            }
        }
    }
}
