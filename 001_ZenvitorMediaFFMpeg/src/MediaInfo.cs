/*
 * Wraps MediaInfo's char entry points around one native handle per object. The constructor creates
 * the handle and sets it to UTF-8, Open attaches a file, Get and Count_Get read stream fields,
 * Inform returns the whole text report, Close detaches the file, and the finalizer deletes the
 * handle. The queries only make sense between Open and Close.
 */
using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// Kinds of stream as numbered by MediaInfo (MediaInfo_stream_t).
    /// </summary>
    public enum StreamKind
    {
        /// <summary>
        /// These numbers are passed straight to MediaInfoA_Get and MediaInfoA_Count_Get, so they
        /// must match MediaInfo's own stream kind values.
        /// </summary>
        General = 0,
        Video = 1,
        Audio = 2,
        Text = 3,
        Other = 4,
        Image = 5,
        Menu = 6
    }

    /// <summary>
    /// The MediaInfo library (libmediainfo.so.0 through the dllmap), through its char (UTF-8)
    /// entry points.
    /// </summary>
    public class MediaInfo
    {
        private const string DllName = "MediaInfo";

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr MediaInfoA_New();
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        private static extern void MediaInfoA_Delete(IntPtr handle);
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        private static extern UIntPtr MediaInfoA_Open(IntPtr handle, string file);
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        private static extern void MediaInfoA_Close(IntPtr handle);
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr MediaInfoA_Inform(IntPtr handle, UIntPtr reserved);
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr MediaInfoA_Get(IntPtr handle, StreamKind kind, UIntPtr number, string parameter, int kindOfInfo, int kindOfSearch);
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr MediaInfoA_Option(IntPtr handle, string option, string value);
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        private static extern UIntPtr MediaInfoA_Count_Get(IntPtr handle, StreamKind kind, UIntPtr number);

        /// <summary>
        /// Created in the constructor and deleted only in the finalizer, so it lives until the
        /// object is collected.
        /// </summary>
        private IntPtr handle;

        public MediaInfo()
        {
            handle = MediaInfoA_New();
            // Makes the string arguments and the returned texts of this char API UTF-8.
            MediaInfoA_Option(handle, "CharSet", "UTF-8");
        }

        ~MediaInfo()
        {
            MediaInfoA_Delete(handle);
        }

        /// <summary>
        /// 1 when the file was opened, 0 otherwise.
        /// </summary>
        public int Open(string fileName)
        {
            // The native size_t result is narrowed to int.
            return (int)MediaInfoA_Open(handle, fileName);
        }

        public void Close()
        {
            MediaInfoA_Close(handle);
        }

        public string Inform()
        {
            // Copies the text, which the library owns, into a managed string; the native buffer is
            // not freed here.
            return Marshal.PtrToStringAnsi(MediaInfoA_Inform(handle, UIntPtr.Zero));
        }

        /// <summary>
        /// The text of parameter (e.g. "Duration", in ms) of the given stream; "" when unknown.
        /// </summary>
        public string Get(StreamKind kind, int streamNumber, string parameter)
        {
            return Marshal.PtrToStringAnsi(MediaInfoA_Get(handle, kind, (UIntPtr)streamNumber, parameter, 1, 0));
        }

        public int Count_Get(StreamKind kind)
        {
            // A stream number with all bits set, size_t -1, asks MediaInfo for the number of
            // streams of kind instead of a field of one stream.
            return (int)MediaInfoA_Count_Get(handle, kind, new UIntPtr(ulong.MaxValue));
        }
    }
}
