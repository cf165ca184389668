// Part of the stand-in for the maker's Zenvitor.WinAPI / Zenvitor.WinForm: a per-user local
// (Unix-domain) socket through which a second copy of the program reaches the first. The first
// copy listens on it (SingleInstance.CreateMutex); Win32.SendArgs writes to it.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;

namespace Zenvitor.WinAPI
{
    internal static class LocalChannel
    {
        /// <summary>
        /// One socket per user and program, in the temp folder (TMPDIR; /tmp when that path is too long).
        /// </summary>
        public static string SocketPath
        {
            get
            {
                var entry = Assembly.GetEntryAssembly();
                var app = entry != null ? entry.GetName().Name : "app";
                var name = "zenvitor-" + Environment.UserName + "-" + app + ".sock";
                var path = Path.Combine(Path.GetTempPath(), name);
                // A socket path has room for about 100 bytes.
                return Encoding.UTF8.GetByteCount(path) < 100 ? path : Path.Combine("/tmp", name);
            }
        }

        public static Socket NewSocket()
        {
            return new Socket(AddressFamily.Unix, SocketType.Stream, ProtocolType.Unspecified);
        }

        public static Socket Connect(string path)
        {
            var socket = NewSocket();
            try
            {
                socket.Connect(new UnixEndPoint(path));
                return socket;
            }
            catch
            {
                socket.Close();
                throw;
            }
        }

        public static byte[] Encode(IntPtr hWnd, string args)
        {
            return Encoding.UTF8.GetBytes(hWnd.ToInt64() + "\n" + args);
        }

        public static void Decode(byte[] data, out IntPtr hWnd, out string args)
        {
            var text = Encoding.UTF8.GetString(data);
            var nl = text.IndexOf('\n');
            long h;
            hWnd = nl > 0 && long.TryParse(text.Substring(0, nl), out h) ? new IntPtr(h) : IntPtr.Zero;
            args = nl >= 0 ? text.Substring(nl + 1) : text;
        }

        public static byte[] ReadToEnd(Socket socket)
        {
            var ms = new MemoryStream();
            var buf = new byte[4096];
            int n;
            while ((n = socket.Receive(buf)) > 0)
                ms.Write(buf, 0, n);
            return ms.ToArray();
        }

        /// <summary>
        /// sockaddr_un for a socket path (the framework has no Unix endpoint type of its own).
        /// </summary>
        internal class UnixEndPoint : EndPoint
        {
            private readonly string path;

            public UnixEndPoint(string path)
            {
                this.path = path;
            }

            public override AddressFamily AddressFamily
            {
                get { return AddressFamily.Unix; }
            }

            public override SocketAddress Serialize()
            {
                var bytes = Encoding.UTF8.GetBytes(path);
                var sa = new SocketAddress(AddressFamily.Unix, 2 + bytes.Length + 1);
                for (int i = 0; i < bytes.Length; i++)
                    sa[2 + i] = bytes[i];
                sa[2 + bytes.Length] = 0;
                return sa;
            }

            public override EndPoint Create(SocketAddress socketAddress)
            {
                var len = socketAddress.Size - 2;
                var bytes = new byte[Math.Max(0, len)];
                for (int i = 0; i < bytes.Length; i++)
                    bytes[i] = socketAddress[2 + i];
                var end = Array.IndexOf(bytes, (byte)0);
                return new UnixEndPoint(Encoding.UTF8.GetString(bytes, 0, end >= 0 ? end : bytes.Length));
            }

            public override string ToString()
            {
                return path;
            }
        }
    }
}
