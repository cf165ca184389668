using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Media.FFMpeg
{
    // FFmpeg 5.1 structures, x86_64 layout. Only the fields that are read are declared, and each
    // declared size ends after the last of them, so reading one never runs past the native memory.

    [StructLayout(LayoutKind.Sequential)]
    public struct AVRational
    {
        public int num;
        public int den;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct AVDictionaryEntry
    {
        public IntPtr key;
        [MarshalAs(UnmanagedType.LPStr)]
        public string value;
    }

    [StructLayout(LayoutKind.Explicit, Size = 16)]
    public struct AVInputFormat
    {
        [FieldOffset(0)] public IntPtr name;
        [FieldOffset(8)] public IntPtr long_name;
    }

    [StructLayout(LayoutKind.Explicit, Size = 88)]
    public struct AVFormatContext
    {
        [FieldOffset(8)] public IntPtr iformat;
        [FieldOffset(44)] public uint nb_streams;
        [FieldOffset(48)] public IntPtr streams;
        /// <summary>AV_TIME_BASE units (microseconds)</summary>
        [FieldOffset(72)] public long duration;
        [FieldOffset(80)] public long bit_rate;
    }

    [StructLayout(LayoutKind.Explicit, Size = 216)]
    public struct AVStream
    {
        [FieldOffset(16)] public AVRational time_base;
        [FieldOffset(64)] public IntPtr metadata;
        [FieldOffset(72)] public AVRational avg_frame_rate;
        [FieldOffset(200)] public AVRational r_frame_rate;
        /// <summary>
        /// The stream's codec parameters (AVStream.codecpar; the old codec context field is gone
        /// in 5.x). Read it as an AVCodecContext.
        /// </summary>
        [FieldOffset(208)] public IntPtr codec;
    }

    /// <summary>
    /// The fields of a stream's codec that are read, in the layout of AVCodecParameters, which is
    /// what AVStream.codec points to.
    /// </summary>
    [StructLayout(LayoutKind.Explicit, Size = 120)]
    public struct AVCodecContext
    {
        [FieldOffset(0)] public AVMediaType codec_type;
        [FieldOffset(4)] public AVCodecID codec_id;
        /// <summary>low 32 bits of the int64 bit rate</summary>
        [FieldOffset(32)] public int bit_rate;
        [FieldOffset(48)] public int profile;
        [FieldOffset(52)] public int level;
        [FieldOffset(56)] public int width;
        [FieldOffset(60)] public int height;
        [FieldOffset(64)] public AVRational sample_aspect_ratio;
        [FieldOffset(104)] public ulong channel_layout;
        [FieldOffset(116)] public int sample_rate;

        /// <summary>
        /// Codec parameters carry no codec time base; 0/0 (not valid).
        /// </summary>
        public AVRational time_base
        {
            get { return default(AVRational); }
        }
    }

    /// <summary>
    /// Picture planes (AV_NUM_DATA_POINTERS = 8); filled and read in managed code only.
    /// </summary>
    public struct AVPicture
    {
        public IntPtr[] data;
        public int[] linesize;
    }
}
