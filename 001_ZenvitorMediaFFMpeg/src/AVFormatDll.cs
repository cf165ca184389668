using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// libavformat (FFmpeg 5.1, libavformat.so.59 through the dllmap in ZenvitorMediaFFMpeg.dll.config).
    /// </summary>
    public static class AVFormatDll
    {
        private const string DllName = "avformat-59";

        [DllImport(DllName, EntryPoint = "avformat_open_input", CallingConvention = CallingConvention.Cdecl)]
        private static extern int avformat_open_input_native(ref IntPtr ps, byte[] url, IntPtr fmt, IntPtr options);

        /// <summary>
        /// url holds the path's bytes (UTF-8) without a terminator; a 0 byte is added here.
        /// </summary>
        public static int avformat_open_input(ref IntPtr ps, byte[] url, IntPtr fmt, IntPtr options)
        {
            byte[] path = new byte[url.Length + 1];
            Array.Copy(url, path, url.Length);
            return avformat_open_input_native(ref ps, path, fmt, options);
        }

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int avformat_find_stream_info(IntPtr ic, IntPtr[] options);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int av_find_best_stream(IntPtr ic, AVMediaType type, int wanted_stream_nb, int related_stream, IntPtr decoder_ret, int flags);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void avformat_close_input(ref IntPtr s);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int avformat_network_init();

        /// <summary>
        /// Formats register themselves since FFmpeg 4.0; av_register_all is gone in 5.x.
        /// </summary>
        public static void av_register_all()
        {
        }
    }
}
