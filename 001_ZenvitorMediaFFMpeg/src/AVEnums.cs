/*
 * Integer copies of FFmpeg's codec id, media type, pixel format and lock operation enums, so that
 * values read from native structures or passed to native calls can be compared by name.
 */
namespace Zenvitor.Media.FFMpeg
{
    // Values as in FFmpeg 5.1's headers; codec ids and media types are read from native memory.

    public enum AVCodecID
    {
        /// <summary>
        /// Only some codecs are named; an id read from a stream that is not listed still converts,
        /// and its ToString gives the bare number.
        /// </summary>
        AV_CODEC_ID_NONE = 0,
        AV_CODEC_ID_MPEG1VIDEO = 1,
        AV_CODEC_ID_MPEG2VIDEO = 2,
        AV_CODEC_ID_H263 = 4,
        AV_CODEC_ID_MJPEG = 7,
        AV_CODEC_ID_MPEG4 = 12,
        AV_CODEC_ID_RAWVIDEO = 13,
        AV_CODEC_ID_MSMPEG4V3 = 16,
        AV_CODEC_ID_WMV2 = 18,
        AV_CODEC_ID_FLV1 = 21,
        AV_CODEC_ID_DVVIDEO = 24,
        AV_CODEC_ID_H264 = 27,
        AV_CODEC_ID_THEORA = 30,
        AV_CODEC_ID_GIF = 97,
        AV_CODEC_ID_VP8 = 139,
        AV_CODEC_ID_HEVC = 173,
        /// <summary>
        /// FIRST_AUDIO shares its value with PCM_S16LE, and FIRST_SUBTITLE with DVD_SUBTITLE, so
        /// ToString of those values may give either name.
        /// </summary>
        AV_CODEC_ID_FIRST_AUDIO = 0x10000,
        AV_CODEC_ID_PCM_S16LE = 0x10000,
        AV_CODEC_ID_PCM_S16BE = 0x10001,
        AV_CODEC_ID_AMR_NB = 0x12000,
        AV_CODEC_ID_MP2 = 0x15000,
        AV_CODEC_ID_MP3 = 0x15001,
        AV_CODEC_ID_AAC = 0x15002,
        AV_CODEC_ID_AC3 = 0x15003,
        AV_CODEC_ID_DTS = 0x15004,
        AV_CODEC_ID_VORBIS = 0x15005,
        AV_CODEC_ID_WMAV1 = 0x15007,
        AV_CODEC_ID_WMAV2 = 0x15008,
        AV_CODEC_ID_FLAC = 0x1500C,
        AV_CODEC_ID_FIRST_SUBTITLE = 0x17000,
        AV_CODEC_ID_DVD_SUBTITLE = 0x17000,
        AV_CODEC_ID_DVB_SUBTITLE = 0x17001,
        AV_CODEC_ID_XSUB = 0x17003,
        AV_CODEC_ID_HDMV_PGS_SUBTITLE = 0x17006,
        AV_CODEC_ID_DVB_TELETEXT = 0x17007
    }

    public enum AVMediaType
    {
        /// <summary>
        /// UNKNOWN is -1, so a zero-filled or default AVMediaType reads as VIDEO, not as unknown.
        /// </summary>
        AVMEDIA_TYPE_UNKNOWN = -1,
        AVMEDIA_TYPE_VIDEO = 0,
        AVMEDIA_TYPE_AUDIO = 1,
        AVMEDIA_TYPE_DATA = 2,
        AVMEDIA_TYPE_SUBTITLE = 3,
        AVMEDIA_TYPE_ATTACHMENT = 4
    }

    public enum AVPixelFormat
    {
        /// <summary>
        /// NONE is -1, so a zeroed field means YUV420P.
        /// </summary>
        AV_PIX_FMT_NONE = -1,
        AV_PIX_FMT_YUV420P = 0,
        AV_PIX_FMT_YUYV422 = 1,
        AV_PIX_FMT_RGB24 = 2,
        AV_PIX_FMT_BGR24 = 3
    }

    /// <summary>
    /// Operations of FFmpeg's former lock manager callback (see CommonClass.LockMgr).
    /// </summary>
    public enum AVLockOp
    {
        AV_LOCK_CREATE = 0,
        AV_LOCK_OBTAIN = 1,
        AV_LOCK_RELEASE = 2,
        AV_LOCK_DESTROY = 3
    }
}
