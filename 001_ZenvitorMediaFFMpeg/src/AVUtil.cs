using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// libavutil (FFmpeg 5.1, libavutil.so.57 through the dllmap).
    /// </summary>
    public static class AVUtil
    {
        private const string DllName = "avutil-57";

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int av_image_get_linesize(AVPixelFormat pix_fmt, int width, int plane);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr av_dict_get(IntPtr m, string key, IntPtr prev, int flags);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void av_get_channel_layout_string(IntPtr buf, int buf_size, int nb_channels, ulong channel_layout);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int av_get_channel_layout_nb_channels(ulong channel_layout);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern ulong av_get_channel_layout(string name);

        public static bool IsValid(AVRational r)
        {
            return r.num > 0 && r.den > 0;
        }

        /// <summary>
        /// Puts a subtitle filter ("subtitles" or "ass") reading file in front of last_filter in
        /// graph and makes it the new last_filter; the play size, when set, becomes its
        /// original_size. Building the filter loads the fonts through fontconfig. The last three
        /// arguments are not needed by FFmpeg's own filter.
        /// </summary>
        public static int init_ass_new2(IntPtr graph, string filter, string file, ref SubtitleParams subtitle_params, ref IntPtr last_filter, int arg1, int arg2, int arg3)
        {
            IntPtr ctx = IntPtr.Zero;
            string args = "filename='" + file.Replace("'", "'\\''") + "'";
            if (!string.IsNullOrEmpty(subtitle_params.pPlayResX) && !string.IsNullOrEmpty(subtitle_params.pPlayResY))
                args += ":original_size=" + subtitle_params.pPlayResX + "x" + subtitle_params.pPlayResY;
            int ret = AVFilterDll.avfilter_graph_create_filter(ref ctx, AVFilterDll.avfilter_get_by_name(filter), filter, args, IntPtr.Zero, graph);
            if (ret < 0)
                return ret;
            ret = AVFilterDll.avfilter_link(ctx, 0, last_filter, 0);
            if (ret >= 0)
                last_filter = ctx;
            return ret;
        }
    }
}
