// Stand-in for the maker's Zenvitor.WinForm.SingleInstance (a named mutex, which Mono does not
// share between processes). The first copy binds a per-user local socket and listens on it; a
// later copy finds it answering, so CreateMutex returns false there. What a later copy sends
// (Win32.SendArgs) is handed to the first copy's window as WM_COPYDATA.
using System;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using Zenvitor.WinAPI;

namespace Zenvitor.WinForm
{
    public static class SingleInstance
    {
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(SingleInstance));
        private static Socket listener;
        private static string boundPath;

        /// <summary>
        /// True when this is the only running copy (it now holds the lock); false when another
        /// copy holds it.
        /// </summary>
        public static bool CreateMutex()
        {
            if (listener != null) return true;
            var path = LocalChannel.SocketPath;
            if (File.Exists(path))
            {
                try
                {
                    using (LocalChannel.Connect(path))
                    {
                    }
                    return false;
                }
                catch (SocketException)
                {
                    // Nobody listens: left over from a copy that ended without releasing it.
                    File.Delete(path);
                }
            }
            var socket = LocalChannel.NewSocket();
            try
            {
                socket.Bind(new LocalChannel.UnixEndPoint(path));
                socket.Listen(4);
            }
            catch (SocketException)
            {
                // Another copy bound it in the meantime.
                socket.Close();
                return false;
            }
            listener = socket;
            boundPath = path;
            new Thread(Listen) { IsBackground = true, Name = "SingleInstance" }.Start(socket);
            return true;
        }

        public static void ReleaseMutex()
        {
            var socket = listener;
            listener = null;
            if (socket == null) return;
            try
            {
                socket.Close();
                File.Delete(boundPath);
            }
            catch (Exception ex)
            {
                log.WarnFormat("Releasing the single-instance lock: {0}", ex.Message);
            }
        }

        private static void Listen(object state)
        {
            var socket = (Socket)state;
            while (listener == socket)
            {
                Socket client;
                try
                {
                    client = socket.Accept();
                }
                catch
                {
                    return;
                }
                try
                {
                    using (client)
                    {
                        client.ReceiveTimeout = 5000;
                        var data = LocalChannel.ReadToEnd(client);
                        if (data.Length == 0) continue;
                        IntPtr hWnd;
                        string args;
                        LocalChannel.Decode(data, out hWnd, out args);
                        var ok = Win32.DeliverCopyData(hWnd, args);
                        client.Send(new[] { ok ? (byte)1 : (byte)0 });
                    }
                }
                catch (Exception ex)
                {
                    log.WarnFormat("Message from another copy not delivered: {0}", ex.Message);
                }
            }
        }
    }
}
