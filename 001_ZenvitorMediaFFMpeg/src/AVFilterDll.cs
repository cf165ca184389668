/*
 * P/Invoke calls that build a filter graph: allocate the graph, look up a filter by name, create
 * an instance of it inside the graph, link the pads, and free the graph at the end.
 */
using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// libavfilter (FFmpeg 5.1, libavfilter.so.8 through the dllmap).
    /// </summary>
    public static class AVFilterDll
    {
        private const string DllName = "avfilter-8";

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr avfilter_graph_alloc();

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr avfilter_get_by_name(string name);

        /// <summary>
        /// filt_ctx receives the new instance, which belongs to graph_ctx and is freed with it;
        /// name and args go as C strings.
        /// </summary>
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int avfilter_graph_create_filter(ref IntPtr filt_ctx, IntPtr filt, string name, string args, IntPtr opaque, IntPtr graph_ctx);

        /// <summary>
        /// Joins output pad srcpad of src to input pad dstpad of dst; init_ass_new2 links pad 0 of
        /// the new subtitle filter into the previous last filter.
        /// </summary>
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int avfilter_link(IntPtr src, uint srcpad, IntPtr dst, uint dstpad);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void avfilter_graph_free(ref IntPtr graph);

        /// <summary>
        /// Filters register themselves since FFmpeg 4.0; the call is gone in 5.x.
        /// </summary>
        public static void avfilter_register_all()
        {
        }
    }
}
