using System.Runtime.InteropServices;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// libavdevice (FFmpeg 5.1, libavdevice.so.59 through the dllmap).
    /// </summary>
    public static class AVDevice
    {
        [DllImport("avdevice-59", CallingConvention = CallingConvention.Cdecl)]
        public static extern void avdevice_register_all();
    }
}
