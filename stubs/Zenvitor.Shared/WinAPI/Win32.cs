// Stand-in for the maker's Zenvitor.WinAPI.Win32 (user32 wrappers). SendArgs hands a text to the
// first copy of the program: it goes over the local socket the first copy listens on
// (SingleInstance), and the first copy gives it to the window's WndProc as WM_COPYDATA with a
// CopyDataStruct, as Windows' SendMessage would. It waits until WndProc has run.
using System;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace Zenvitor.WinAPI
{
    public static class Win32
    {
        [StructLayout(LayoutKind.Sequential)]
        public struct CopyDataStruct
        {
            public IntPtr dwData;
            public int cbData;
            public IntPtr lpData;
        }

        /// <summary>
        /// Sends args (UTF-16 in lpData) to the window hWnd of the running copy. False when no
        /// copy answered.
        /// </summary>
        public static bool SendArgs(IntPtr hWnd, string args)
        {
            try
            {
                using (var socket = LocalChannel.Connect(LocalChannel.SocketPath))
                {
                    socket.ReceiveTimeout = 10000;
                    socket.Send(LocalChannel.Encode(hWnd, args ?? ""));
                    socket.Shutdown(SocketShutdown.Send);
                    var ack = new byte[1];
                    return socket.Receive(ack) == 1 && ack[0] == 1;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// In the first copy: builds the WM_COPYDATA message for args and delivers it to the
        /// window's WndProc on its UI thread.
        /// </summary>
        internal static bool DeliverCopyData(IntPtr hWnd, string args)
        {
            var target = MessageDispatch.FindTarget(hWnd);
            if (target == null) return false;
            var text = Marshal.StringToHGlobalUni(args);
            var cds = new CopyDataStruct { dwData = IntPtr.Zero, cbData = (args.Length + 1) * 2, lpData = text };
            var lParam = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(CopyDataStruct)));
            try
            {
                Marshal.StructureToPtr(cds, lParam, false);
                return MessageDispatch.Send(target, AppConstants.WM_COPYDATA, IntPtr.Zero, lParam);
            }
            finally
            {
                Marshal.FreeHGlobal(lParam);
                Marshal.FreeHGlobal(text);
            }
        }
    }
}
