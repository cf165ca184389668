using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// libavcodec (FFmpeg 5.1, libavcodec.so.59 through the dllmap).
    /// </summary>
    public static class AVCodecDll
    {
        private const string DllName = "avcodec-59";

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int avcodec_open2(IntPtr avctx, IntPtr codec, ref IntPtr options);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr avcodec_get_name(AVCodecID id);

        /// <summary>
        /// The context read from a stream is a managed copy of its codec parameters, which belong
        /// to the stream and are freed with it; no decoder was opened, so nothing is closed.
        /// </summary>
        public static int avcodec_close(ref AVCodecContext avctx)
        {
            return 0;
        }

        /// <summary>
        /// Codecs register themselves since FFmpeg 4.0; the call is gone in 5.x.
        /// </summary>
        public static void avcodec_register_all()
        {
        }
    }
}
