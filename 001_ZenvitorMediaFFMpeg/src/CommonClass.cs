/*
 * Static helpers and entry points that wrap FFmpeg, SDL, MediaInfo and Avisynth for a media
 * converter. InitFFMpegDll and InitFonts set process-wide state such as InitDllDone, and
 * CheckInputMedia needs that state before it probes a file into a ConvertTask. Later steps read
 * the filled task: the merge checks choose between stream copy ("copy") and re-encoding for each
 * track, and ContactFiles, ContactVideoAndAudio, CapturePicture and VideoToGIF build tasks and
 * pass them to VideoConvert.VideoConvertInit. codec_lock serializes the FFmpeg codec-open and
 * stream-probe calls across threads, while the concat and merge-progress paths share static fields
 * and fixed file names in a temp subfolder. The remaining members are small ports of FFmpeg macros
 * (tags, rounding, fixed-point RGB to YCbCr, alpha blending) plus string, time, image-size and
 * path converters.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;

using Zenvitor.Infrastructure.Extension;
using System.IO;
using System.Drawing;
using System.Reflection;
using Zenvitor.Infrastructure.Utility;
using System.Windows.Forms;
using System.Globalization;


using Zenvitor.Utils.ID3;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// Holds only static members and constants. Every helper that talks to native code goes through
    /// the P/Invoke declarations and the AV*, SDL and MediaInfo wrappers used below, so a caller
    /// never needs an instance.
    /// </summary>
    public class CommonClass
    {
        #region struct

        /// <summary>
        /// Mirrors the native version-info record that GetVersionEx fills in place, so the field
        /// order and sizes must stay exactly as declared. GetOperateSystemName sets
        /// dwOSVersionInfoSize to Marshal.SizeOf of this struct before the call.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct OSVERSIONINFOEX
        {
            public uint dwOSVersionInfoSize;
            public uint dwMajorVersion;
            public uint dwMinorVersion;
            public uint dwBuildNumber;
            public uint dwPlatformId;
            /// <summary>
            /// Marshaled as a fixed inline array of 128 elements, so the struct keeps the same size
            /// as the native record. That size is the value reported in dwOSVersionInfoSize.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
            public char[] szCSDVersion;
            public UInt16 wServicePackMajor;
            public UInt16 wServicePackMinor;
            public UInt16 wSuiteMask;
            public byte wProductType;
            public byte wReserved;
        };
        #endregion
        #region const value
        /// <summary>
        /// Fixed-point scale used by FIX and the RGB_TO_*_CCIR helpers: FIX multiplies by 1
        /// &lt;&lt; 10 = 1024. ONE_HALF (512) is one half in that scale and is added before the
        /// right shift so the result rounds to nearest instead of truncating.
        /// </summary>
        public const int SCALEBITS = 10;
        public const int ONE_HALF = (1 << 9);
        #endregion
        #region windows os server const define
      
        /// <summary>
        /// GetOperateSystemName passes SM_SERVERR2 to GetSystemMetrics to tell Server 2003 from its
        /// R2 release, and it compares wProductType with VER_NT_WORKSTATION. The suite-mask values
        /// sit beside them for the same native fields.
        /// </summary>
        public const int SM_SERVERR2 = 89;
        public const int VER_NT_DOMAIN_CONTROLLER = 0x0000002;
        public const int VER_NT_SERVER = 0x0000003;
        public const int VER_NT_WORKSTATION = 0x0000001;
        public const int VER_SUITE_BACKOFFICE = 0x00000004;
        public const int VER_SUITE_BLADE = 0x00000400;
        public const int VER_SUITE_COMPUTE_SERVER = 0x00004000;
        public const int VER_SUITE_DATACENTER = 0x00000080;
        public const int VER_SUITE_ENTERPRISE = 0x0000002;
        public const int VER_SUITE_EMBEDDEDNT = 0x00000040;
        public const int VER_SUITE_PERSONAL = 0x00000200;
        public const int VER_SUITE_SINGLEUSERTS = 0x00000100;
        public const int VER_SUITE_SMALLBUSINESS = 0x00000001;
        public const int VER_SUITE_SMALLBUSINESS_RESTRICTED = 0x00000020;
        public const int VER_SUITE_STORAGE_SERVER = 0x00002000;
        public const int VER_SUITE_TERMINAL = 0x00000010;
        public const int VER_SUITE_WH_SERVER = 0x00008000;
        #endregion

        #region extern function
        /// <summary>
        /// Copies Length bytes from one unmanaged address to another. CropAVPicture calls it once
        /// per image row.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "CopyMemory")]
        public static extern void CopyMemory(IntPtr Destination, IntPtr Source, int Length);
        [DllImport("kernel32.dll")]
        public static extern bool GetVersionEx(ref OSVERSIONINFOEX lpVersionInfo);
        [DllImport("user32.dll")]
        public static extern int GetSystemMetrics(int nIndex);
       
        /// <summary>
        /// Writes the remote name of a mapped local device such as "Z:" into remoteName. length
        /// passes the buffer capacity in characters, and a return of zero means success, which is
        /// the only case GetUNCPath acts on.
        /// </summary>
        [DllImport("mpr.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int WNetGetConnection([MarshalAs(UnmanagedType.LPTStr)] string localName, [MarshalAs(UnmanagedType.LPTStr)] StringBuilder remoteName, ref int length);
        [DllImport("msvcrt.dll", EntryPoint = "memset", CallingConvention = CallingConvention.Cdecl, SetLastError = false)]
        public static extern IntPtr MemSet(IntPtr dest, int c, int count);
        #endregion
        #region Lock Function
        /// <summary>
        /// Opens a codec while holding codec_lock, so it never overlaps another call guarded by
        /// that lock, including Lock_Avformat_Find_Stream_Info. The FFmpeg return code is passed
        /// back unchanged: negative means failure.
        /// </summary>
        internal static int Lock_Avcodec_Open(IntPtr avctx, IntPtr codec, ref IntPtr options)
        {
            lock (codec_lock)
            {
                return AVCodecDll.avcodec_open2(avctx, codec, ref options);
            }
        }
        /// <summary>
        /// Probes stream parameters under codec_lock. A managed exception from the call is logged
        /// and turned into -1, so callers such as CheckInputMedia and GetMediaDuration only need to
        /// test for a negative result.
        /// </summary>
        internal static int Lock_Avformat_Find_Stream_Info(IntPtr ic, IntPtr[] options)
        {
            lock (codec_lock)
            {
                int ret = 0;
                try
                {
                    ret = AVFormatDll.avformat_find_stream_info(ic, options);
                }
                catch (Exception ex)
                {
                    ret = -1;
                    Log.E(ex.Message);
                }
                return ret;
            }
        }

        /// <summary>
        /// Implements the four AVLockOp operations with SDL mutexes and returns 0 for success and
        /// negative for failure. pmtx carries the mutex handle between calls: it is written on
        /// create and read on every later operation.
        /// </summary>
        internal static int LockMgr(ref IntPtr pmtx, AVLockOp op)
        {
            switch (op)
            {
                case AVLockOp.AV_LOCK_CREATE:
                    // On create, the new SDL mutex handle is stored through the ref parameter. A
                    // zero handle means SDL could not create it and is reported as -1.
                    pmtx = SDL.SDL_CreateMutex();
                    if (pmtx == IntPtr.Zero)
                        return -1;
                    else
                        return 0;
                case AVLockOp.AV_LOCK_OBTAIN:
                    // Obtain and release return SDL's own result codes directly.
                    return SDL.SDL_LockMutex(pmtx);
                case AVLockOp.AV_LOCK_RELEASE:
                    return SDL.SDL_UnlockMutex(pmtx);
                case AVLockOp.AV_LOCK_DESTROY:
                    // Destroying a zero handle is a no-op that still returns success, so
                    // destroying after a failed create is harmless.
                    if (pmtx != IntPtr.Zero)
                        SDL.SDL_DestroyMutex(pmtx);
                    return 0;
            }
            // Any operation value outside the four handled cases is reported as failure.
            return -1;
        }

        /// <summary>
        /// Raised with TASK_ERROR when SDL fails to start in InitFFMpegDll, and with TASK_FINISH or
        /// TASK_ERROR by InitFonts. It stays null until something subscribes, and each raise checks
        /// for null first.
        /// </summary>
        public static event VideoProgressEventHandler InitFinish = null;
        /// <summary>
        /// The caller's progress handler for the merge in progress. ContactVideoAndAudio and
        /// ContactVideoAndAudioNoConvert store it here before starting a job, and the two static
        /// relay handlers forward rescaled events to it.
        /// </summary>
        private static VideoProgressEventHandler merge_progress_event;
        internal static bool bb = false;
        public static readonly object pic_lock = new object();
        /// <summary>
        /// Shared by Lock_Avcodec_Open and Lock_Avformat_Find_Stream_Info, so at most one of those
        /// FFmpeg calls runs at a time in the process.
        /// </summary>
        internal static readonly object codec_lock = new object();
        /// <summary>
        /// Serializes InitFonts' check of the font cache directory with its creation and the
        /// subtitle-filter initialization that follows.
        /// </summary>
        internal static readonly object fontcache_lock = new object();
        internal static bool bplay = false;
        /// <summary>
        /// 指示动态连接库是否已经初始化完毕
        /// </summary>
        public static bool InitDllDone = false;
        /// <summary>
        /// Records whether InitFFMpegDll started SDL, so FFMpegQuit only calls SDL_Quit on the path
        /// where SDL_Init ran. It starts true and is overwritten by the bsdl argument.
        /// </summary>
        internal static bool bInitSDL = true;
        /// <summary>
        /// 指示是否为服务系统
        /// </summary>
        public static bool bServerSystem = false;
        /// <summary>
        /// 系统的名字
        /// </summary>
        public static string SystemName = "";
        #endregion
        #region ffmpeg tool function
        /// <summary>
        /// Packs four characters little-endian, first character in the low byte:
        /// MKTAG('a','b','c','d') = 0x64636261. The uint cast keeps the Int64 result non-negative
        /// even when d is 0x80 or above.
        /// </summary>
        public static Int64 MKTAG(char a, char b, char c, char d)
        {
            return (uint)(a | (b << 8) | (c << 16) | (d << 24));
        }

        /// <summary>
        /// Big-endian counterpart of MKTAG, with the first character in the high byte:
        /// MKBETAG('a','b','c','d') = 0x61626364.
        /// </summary>
        public static Int64 MKBETAG(char a, char b, char c, char d)
        {
            return (uint)(d | (c << 8) | (b << 16) | (a << 24));
        }
        /// <summary>
        /// Negates the little-endian tag to form an FFmpeg-style negative error code. Tags whose
        /// high byte is 0x80 or more exceed int range before the negation, so the int cast wraps
        /// them.
        /// </summary>
        public static Int32 FFERRTAG(char a, char b, char c, char d)
        {
            return -(int)MKTAG(a, b, c, d);
        }


        /// <summary>
        /// On a tie (CompareTo returns 0), a is returned.
        /// </summary>
        public static T FFMIN<T>(T a, T b) where T : IComparable<T>
        {
            if (a.CompareTo(b) <= 0)
                return a;
            else
                return b;
        }

        /// <summary>
        /// On a tie, b is returned. So FFMIN and FFMAX pick different arguments when the two values
        /// compare equal.
        /// </summary>
        public static T FFMAX<T>(T a, T b) where T : IComparable<T>
        {
            if (a.CompareTo(b) <= 0)
                return b;
            else
                return a;
        }


        /// <summary>
        /// Rounds half away from zero, like rint below: 2.5 becomes 3 and -2.5 becomes -3.
        /// </summary>
        public static int lrint(Double f)
        {
            if (f >= 0)
                return (int)(f + 0.5);
            else
                return (int)(f - 0.5);
        }

        /// <summary>
        /// Uses the same rule as lrint even though the name refers to float; the argument is
        /// already a double. The cast truncates toward zero after the ±0.5 shift, so 1.49 gives 1
        /// and -1.5 gives -2.
        /// </summary>
        public static int lrintf(Double f)
        {
            if (f >= 0)
                return (int)(f + 0.5);
            else
                return (int)(f - 0.5);
        }

        /// <summary>
        /// 64-bit variant of the same half-away-from-zero rounding. Because the result is a long,
        /// values beyond int range keep their integer part: 3e9 + 0.6 rounds to 3000000001.
        /// </summary>
        public static Int64 llrintf(Double f)
        {
            if (f >= 0)
                return (long)(f + 0.5);
            else
                return (long)(f - 0.5);
        }
        /// <summary>
        /// Identical to llrintf. Both names exist so code ported from C can keep its original call
        /// names.
        /// </summary>
        public static Int64 llrint(Double f)
        {
            if (f >= 0)
                return (long)(f + 0.5);
            else
                return (long)(f - 0.5);
        }

        #region covret string to long function
        /// <summary>
        /// convert string to integer type(based on ffmpeg av_strtol function)
        /// </summary>
        /// <param name="str"></param>
        /// <param name="index">传出,表明str从第几个字符开始不符合数字类型格式</param>
        /// <param name="nbase">if 0, will use token determinace base</param>
        /// <returns></returns>
        internal static Int64 ConvertToLong(string str, out int index, int nbase)
        {
            // index starts at -1 and changes only when a character outside the chosen digit set
            // stops the scan. So -1 on return means either the whole string was used or the
            // conversion failed; 0 is returned both for a real zero and for failure.
            index = -1;
            int detected_base = 0;
            string dict;
            if (string.IsNullOrEmpty(str)) return 0;
            int i = 0;
            dict = "0123456789";
            // Base detection only looks at the prefix when the string has three or more
            // characters. Shorter strings take the else branch, whose rule is described in its own
            // comment.
            if (str.Length > 2)
            {
                // A "0x" or "0X" prefix selects base 16 and starts the scan after the prefix. The
                // substring handed to Convert still begins at position 0, so it includes the
                // prefix.
                if (str[0] == '0' && (str[1] == 'x' || str[1] == 'X'))
                {
                    //16进制
                    detected_base = 16;
                    dict = "0123456789abcdefABCDEF";
                    i = 2;
                }
                else if (str[0] == '0')
                {
                    // A leading 0 in a longer string selects base 8 and skips that digit during
                    // the scan. For "017", the scan accepts '1' and '7', and "017" converted in
                    // base 8 gives 15.
                    detected_base = 8;
                    dict = "01234567";
                    i = 1;
                }
                else if (str[0] == '-' || str[0] == '+')
                {
                    detected_base = 10;
                    // The sign is skipped during the scan but kept in the substring given to
                    // Convert. So "-12" scans '1' and '2', then converts "-12" in base 10 to -12.
                    i = 1;
                }
                else
                {
                    detected_base = 10;
                    i = 0;
                }
            }
            else
            {
                // For a one- or two-character string starting with '0', base 8 is chosen and the
                // scan starts at 0. A sign is skipped, as in the longer branch.
                if (str[0] == '0')
                {
                    detected_base = 8;
                    dict = "01234567";
                }
                else
                {
                    detected_base = 10;
                    i = (str[0] == '-' || str[0] == '+') ? 1 : 0;
                }
            }
            // Stops at the first character not in dict. For "123abc" the scan stops at i = 3, sets
            // index to 3, and only "123" is converted.
            for (; i < str.Length; i++)
            {
                if (!dict.Contains(str[i].ToString()))
                {
                    index = i;
                    break;
                }
            }
            // i is 0 only when the very first character was rejected in a scan that started at 0,
            // such as "abc". In that case there is nothing to convert.
            if (i == 0)
            {
                index = -1;
                return 0;
            }
            try
            {
                // A non-zero nbase overrides the detected base for the conversion only. The
                // detected base still decides which characters the scan accepted, and the prefix
                // stays part of the converted text. Format or overflow errors are logged and give
                // 0 with index -1.
                if (nbase == 0)
                    return System.Convert.ToInt64(str.Substring(0, i), detected_base);
                else
                    return System.Convert.ToInt64(str.Substring(0, i), nbase);
            }
            catch (FormatException ex)
            {
                index = -1;
                Log.E(ex);
            }
            catch (OverflowException ex)
            {
                index = -1;
                Log.E(ex);
            }
            return 0;
        }

        /// <summary>
        /// convert string to integer type(based on ffmpeg av_strtol function)
        /// </summary>
        /// <param name="str"></param>
        /// <param name="num">传出</param>
        /// <returns>成功返回true;失败返回false;</returns>
        internal static bool atoi(string str, ref int num)
        {
            // Finds the end of the leading integer. A sign is allowed only at position 0, the
            // first non-digit after a digit cuts the string there, and anything else fails the
            // whole call.
            for (int i = 0; i < str.Length; i++)
            {
                if (str[i] < 48 || str[i] > 57)
                {
                    if (i == 0)
                    {
                        if (str[i] != '-' && str[i] != '+')
                            return false;
                    }
                    else
                    {
                        // A sign followed directly by a non-digit, as in "+x" or "-a", fails the
                        // call. No number has started, so there is nothing to keep.
                        if (str[i - 1] == '-' || str[i - 1] == '+')
                            return false;
                        else
                        {
                            // Keeps the digits before the first non-digit: "12ab" becomes "12" and
                            // num is set to 12.
                            str = str.Substring(0, i);
                            break;
                        }
                    }
                }
            }
            // NumberStyles.Number with the invariant culture accepts the leading sign kept above.
            // An empty string, a lone sign, or a value outside int range makes TryParse fail, so
            // the method returns false and num is 0.
            if (!int.TryParse(str, NumberStyles.Number, CultureInfo.InvariantCulture, out num))
                return false;
            else
                return true;
        }
        #endregion
        /// <summary>
        /// Returns the length of the string stored at IntPtr
        /// </summary>
        /// <param name="ptr">Intptr</param>
        /// <returns>返回ptr指针所指向的字符串长度,若ptr为zero,则返回-1;若ptr指向发生异常.返回-1</returns>
        public static unsafe int IntptrBytesLen(IntPtr ptr)
        {
            int n = 0;
            // A zero pointer is logged and reported as -1 before any memory is touched, matching
            // the return contract in the summary.
            if (ptr == IntPtr.Zero)
            {
                Log.E("IntptrBytesLen error: ptr=IntPtr.Zero");
                return -1;
            }
            try
            {
                // Walks the bytes like strlen and does not count the terminating zero byte, so a
                // buffer holding "abc" followed by 0 gives 3. The pointer must reach a zero byte
                // within readable memory.
                byte* str = (byte*)ptr.ToPointer();
                while (*str++ != 0) n++;
            }
            catch (Exception ex)
            {
                Log.E("IntptrBytesLen error: " + ex);
                n = -1;
            }

            return n;
        }
        /// <summary>
        /// Determines the operating system of windows.
        /// </summary>
        /// <param name="system_name">ref:系统名称</param>
        /// <returns>true:获取成功;false:获取失败</returns>
        public static bool GetOperateSystemName(ref String system_name, out bool server_flag)
        {
            // server_flag is cleared first, so it is true on return only when a server branch
            // below matched.
            server_flag = false;
            // dwOSVersionInfoSize must hold the marshaled struct size before GetVersionEx is
            // called, which is why it is set right after construction.
            OSVERSIONINFOEX osvi = new OSVERSIONINFOEX();
            osvi.dwOSVersionInfoSize = (uint)Marshal.SizeOf(typeof(OSVERSIONINFOEX));
            // Returns false only when GetVersionEx itself fails. For a recognized major version
            // with an unlisted minor version or product type, system_name keeps the caller's value
            // and the method still returns true.
            if (GetVersionEx(ref osvi))
            {
                switch (osvi.dwMajorVersion)
                {
                    case 4:
                        switch (osvi.dwMinorVersion)
                        {
                            case 0:
                                // On 4.0, the platform id separates the NT name (2) from the 95
                                // name (1). Any other id leaves system_name untouched.
                                if (osvi.dwPlatformId == 2)
                                    system_name = "Microsoft Windows NT 4.0";
                                else if (osvi.dwPlatformId == 1)
                                    system_name = "Microsoft Windows 95";
                                break;
                            case 10:
                                system_name = "Microsoft Windows 98";
                                break;
                            case 90:
                                system_name = "Microsoft Windows Me";
                                break;
                        }
                        break;
                    case 5:
                        switch (osvi.dwMinorVersion)
                        {
                            case 0:
                                system_name = "Microsoft Windows 2000";
                                break;
                            case 1:
                                system_name = "Microsoft Windows XP";
                                break;
                            case 2:
                                // Version 5.2 covers both the x64 workstation edition and the 2003
                                // server releases. A workstation product on a 64-bit OS is named
                                // first; otherwise GetSystemMetrics(SM_SERVERR2) chooses between
                                // the plain and R2 names, and server_flag is set.
                                if ((osvi.wProductType == VER_NT_WORKSTATION) && (System.Environment.Is64BitOperatingSystem == true))
                                    system_name = "Microsoft Windows XP Professional x64 Edition";
                                else if (GetSystemMetrics(CommonClass.SM_SERVERR2) == 0)
                                {
                                    system_name = "Microsoft Windows Server 2003";
                                    server_flag = true;
                                }
                                else if (GetSystemMetrics(CommonClass.SM_SERVERR2) != 0)
                                {
                                    system_name = "Microsoft Windows Server 2003 R2";
                                    server_flag = true;
                                }
                                break;
                        }
                        break;
                    case 6:
                        switch (osvi.dwMinorVersion)
                        {
                            case 0:
                                // Within 6.x, a wProductType equal to VER_NT_WORKSTATION picks the
                                // client name. Any other product type is reported as the matching
                                // server release, with server_flag set.
                                if (osvi.wProductType == VER_NT_WORKSTATION)
                                    system_name = "Microsoft Windows Vista";
                                else
                                {
                                    system_name = "Microsoft Windows Server 2008";
                                    server_flag = true;
                                }
                                break;
                            case 1:
                                if (osvi.wProductType == VER_NT_WORKSTATION)
                                    system_name = "Microsoft Windows 7";
                                else
                                {
                                    system_name = "Microsoft Windows Server 2008 R2";
                                    server_flag = true;
                                }
                                break;
                            case 2:
                                if (osvi.wProductType == VER_NT_WORKSTATION)
                                    system_name = "Microsoft Windows 8";
                                else
                                {
                                    system_name = "Microsoft Windows Server 2012";
                                    server_flag = true;
                                }
                                break;
                            case 3:
                                if (osvi.wProductType == VER_NT_WORKSTATION)
                                    system_name = "Microsoft Windows 8.1";
                                else
                                {
                                    system_name = "Microsoft Windows Server 2012 R2";
                                    server_flag = true;
                                }
                                break;
                            // 6.4 only names a workstation product. A non-workstation product on
                            // 6.4, like one on 10.0 below, leaves system_name and server_flag
                            // unchanged.
                            case 4:
                                if (osvi.wProductType == VER_NT_WORKSTATION)
                                    system_name = "Microsoft Windows 10";
                                break;
                        }
                        break;
                    case 10:
                        switch (osvi.dwMinorVersion)
                        {
                            case 0:
                                if (osvi.wProductType == VER_NT_WORKSTATION)
                                    system_name = "Microsoft Windows 10";
                                break;
                        }
                        break;
                    default:
                        // Only a major version missing from the outer switch reaches this fixed
                        // Chinese "unknown operating system" text.
                        system_name = "未知操作系统";
                        break;
                }
            }
            else
                return false;
            return true;
        }
        /// <summary>
        /// 微秒数convert into "hour:minutes:sec.milliseconds"
        /// </summary>
        /// <param name="microseconds"></param>
        /// <returns></returns>
        public static String ConvertMicrosecondsToTime(Int64 microseconds)
        {
            // Negative input gives an empty string. For 3,723,500,000 µs: total_seconds is 3723,
            // giving hours 1, minutes 2, seconds 3 and milliseconds 500, so the text is
            // "01:02:03.500".
            if (microseconds < 0) return "";
            long total_seconds = microseconds / 1000000;
            // D2 is only a minimum width, so durations of 100 hours or more print with three or
            // more hour digits instead of wrapping.
            return String.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", total_seconds / 3600, (total_seconds % 3600) / 60, total_seconds % 60, (microseconds % 1000000) / 1000);
        }
        /// <summary>
        /// 毫秒convert into "hour:minutes:sec.millisec",(00:00:23.568)
        /// </summary>
        /// <param name="millisecond"></param>
        /// <returns></returns>
        public static String ConvertMillisecondToTime(Int64 millisecond)
        {
            if (millisecond < 0) return "";
            long total_seconds = millisecond / 1000;
            // Same layout as the microsecond version, but the milliseconds come straight from
            // millisecond % 1000: 3,661,001 ms gives "01:01:01.001".
            return String.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", total_seconds / 3600, (total_seconds % 3600) / 60, total_seconds % 60, millisecond % 1000);
        }
        /// <summary>
        /// 微秒convert into seconds
        /// </summary>
        /// <param name="microseconds"></param>
        /// <returns></returns>
        public static String ConvertToSeconds(Int64 microseconds)
        {
            if (microseconds < 0) return "";
            long total_seconds = microseconds / 1000000;
            // The fractional milliseconds part is zero-padded: 1005000 µs gives "1.005".
            return "" + total_seconds + "." + ((microseconds % 1000000) / 1000).ToString("D3");
        }
        /**
         * modulo operation with only positive remainders.
         * @param a dividend
         * @param b divisor
         * @return a % b
         */
        public static int compute_mod(int a, int b)
        {
            // The result is in [0, b) for b > 0. For example -1 % 5 = -1, plus 5 gives 4; (-5, 5)
            // gives 0.
            return a >= 0 ? a % b : (a % b + b) % b;
        }
        /**
         * Return integer value of the double d
         */
        public static long rint(double x)
        {
            // Same half-away-from-zero rule as lrint, returning long. GetCropRect uses it to turn
            // the scaled display size into whole pixels.
            return (long)((x) >= 0 ? ((x) + 0.5) : ((x) - 0.5));
        }

        /// <summary>
        /// copy object1 value to obect2
        /// </summary>
        /// <param name="origin">source object</param>
        /// <param name="target">destination object</param>
        /// <returns></returns>
        public static int CopyValue(object origin, object target)
        {
            // Copies by property name only. Every public readable property of origin is written
            // into each same-named writable property of target; properties whose names appear only
            // on one side are ignored.
            PropertyInfo[] target_properties = target.GetType().GetProperties();//属性
            PropertyInfo[] source_properties = origin.GetType().GetProperties();
            for (int i = 0; i < source_properties.Length; i++)
            {
                for (int j = 0; j < target_properties.Length; j++)
                {
                    if (source_properties[i].Name == target_properties[j].Name)
                    {
                        if (target_properties[j].CanWrite)
                        {
                            // SetValue throws when the value cannot be assigned to the target
                            // property's type, and GetValue throws for a source property without a
                            // getter. Neither exception is caught here, so reaching the return of
                            // 0 means every matching copy succeeded.
                            target_properties[j].SetValue(target, source_properties[i].GetValue(origin, null), null);
                        }

                    }
                }
            }
            return 0;
        }

        /// <summary>
        /// 数值的大小比较,没有用normal double to barely set the vaule to zero
        /// </summary>
        /// <param name="d1">数值1</param>
        /// <param name="d2">数值2</param>
        /// <returns>结果1(d1 > d2);结果-1(d1 < d2);结果0(d1 = d2)</returns>
        public static int CompareDouble(double d1, double d2)
        {
            // Uses an absolute tolerance of 1e-5 whatever the magnitude: 1.000001 and 1.000009
            // compare equal (0), while 1.0 and 1.0001 give -1.
            double EQN_EPS = 1e-5;
            double delta = d1 - d2;
            if (Math.Abs(delta) <= EQN_EPS)
                return 0;
            else if (delta < EQN_EPS)
                return -1;
            else
                return 1;
        }

        //fix image info, copy image data
        public static int CropAVPicture(ref AVPicture src_pic, ref AVPicture dst_pic, int left, int top, int width, int height, AVPixelFormat pix_fmt)
        {
            // Copies a width by height rectangle starting at (left, top) out of plane 0 of src_pic
            // into the start of plane 0 of dst_pic, one row per CopyMemory call. It returns 0
            // without checking anything.
            int byte_pixel;
            int src_linesize;
            int dst_linesize;
            int i;
            //The allocated data pointers point to unmanaged memory
            IntPtr tmp_src_data;

            // The linesize of a one-pixel-wide row is used as the byte count per pixel, for
            // example 4 for a 32-bit packed format. That turns left into a byte offset within each
            // source row.
            byte_pixel = AVUtil.av_image_get_linesize(pix_fmt, 1, 0);
            // The source stride is linesize[0], already in bytes.
            src_linesize = src_pic.linesize[0];
            // The destination stride is the tight row size for width pixels, and each row copy
            // moves exactly that many bytes.
            dst_linesize = AVUtil.av_image_get_linesize(pix_fmt, width, 0);

            // Source rows top through top + height - 1 land in destination rows 0 through height -
            // 1: with top = 10 and height = 2, source rows 10 and 11 become destination rows 0 and
            // 1.
            for (i = top; i < top + height; i++)
            {
                // Only plane 0 is read and written, which fits packed formats whose pixels all
                // live in data[0]. The caller must keep the rectangle inside the source and size
                // dst_pic for height rows of dst_linesize bytes.
                tmp_src_data = src_pic.data[0] + src_linesize * i + byte_pixel * left;
                CopyMemory(dst_pic.data[0] + dst_linesize * (i - top), tmp_src_data, dst_linesize);
            }
            return 0;
        }

        /// <summary>
        /// Fits the largest rectangle of the given aspect ratio into the screen and centres it. For
        /// a 1920x1080 screen at 4/3: height 1080, width 1440, so X = 240 and Y = 0.
        /// </summary>
        public static int GetCropRect(ref Rectangle rect, int scr_width, int scr_height, double aspect_ratio)
        {

            // A zero screen dimension or aspect ratio returns -1 and leaves rect unchanged, which
            // also avoids dividing by zero below.
            if (scr_width == 0 || scr_height == 0 || aspect_ratio == 0)
                return -1;
            //maximum available display size(The maximum size strike a height or width of the original video)
            int available_display_height = scr_height;
            // & ~1 clears the low bit so the width is always even.
            int available_display_width = (int)(rint(available_display_height * aspect_ratio)) & (~1);
            // When full height would be too wide, width is capped instead. At aspect 2.35 on
            // 1920x1080: 2538 > 1920, so width becomes 1920 and height becomes rint(817.02) = 817,
            // made even as 816, giving Y = 132.
            if (available_display_width > scr_width)
            {
                available_display_width = scr_width;
                available_display_height = (int)(rint(available_display_width / aspect_ratio)) & (~1);
            }
            rect.X = (scr_width - available_display_width) / 2;
            rect.Y = (scr_height - available_display_height) / 2;
            // The lower bound of 1 keeps an extreme aspect ratio or a tiny screen from producing a
            // zero-sized rectangle.
            rect.Width = CommonClass.FFMAX<int>(available_display_width, 1);
            rect.Height = CommonClass.FFMAX<int>(available_display_height, 1);
            return 0;
        }


        #region image transfer
        /// <summary>
        /// Subtitle codecs that decode to bitmaps rather than text. AV_CODEC_ID_DVD_SUBTITLE
        /// appears twice.
        /// </summary>
        internal static bool IS_SUBTITLE_BITMAP(AVCodecID id)
        {
            if (id == AVCodecID.AV_CODEC_ID_DVB_SUBTITLE ||
                id == AVCodecID.AV_CODEC_ID_HDMV_PGS_SUBTITLE ||
                id == AVCodecID.AV_CODEC_ID_DVD_SUBTITLE ||
                id == AVCodecID.AV_CODEC_ID_DVD_SUBTITLE ||
                id == AVCodecID.AV_CODEC_ID_XSUB)
                return true;
            else
                return false;
        }
        /// <summary>
        /// Writes to the machine-level environment, which needs administrator rights. pathValue is
        /// appended as a ';'-separated entry when it is not already one of the variable's entries.
        /// Returns true when a write was made.
        /// </summary>
        public static bool SetPath(string lpName,string pathValue)
        {
            // Reads the machine-level value, not the process copy, so the duplicate check sees
            // what is actually stored. The result is null when the variable does not exist.
            string oldPath = Environment.GetEnvironmentVariable(lpName, EnvironmentVariableTarget.Machine);

            bool isExist = false;
            if(oldPath!=null)
            {
                // Exact, case-sensitive match against each ';'-separated entry. With "C:\a;C:\b"
                // stored and pathValue "C:\b", the entry is found and nothing is written.
                foreach(string s in oldPath.Split(';'))
                {
                    if(s==pathValue)
                    {
                        isExist = true;
                    }
                }
            }
            if (!isExist)
            {
                // A missing or empty variable is set to pathValue alone, so no leading ';'
                // appears. Otherwise the new entry is appended after a ';'.
                Environment.SetEnvironmentVariable(lpName, string.IsNullOrEmpty(oldPath) ? pathValue : oldPath + ";" + pathValue, EnvironmentVariableTarget.Machine);
            }
            return !isExist;
        }
        #region b g r a  macros
        /// <summary>
        /// Reads one 32-bit pixel and unpacks it as 0xAARRGGBB: alpha from the top byte, then red,
        /// green, and blue from the lowest byte. The &amp; 0xff masks drop any sign bits the shift
        /// of the int cast carries down.
        /// </summary>
        public static void RGBA_IN(ref int r, ref int g, ref int b, ref int a, IntPtr s)
        {
            uint v = (uint)Marshal.ReadInt32(s);
            a = ((int)v >> 24) & 0xff;
            r = ((int)v >> 16) & 0xff;
            g = ((int)v >> 8) & 0xff;
            b = (int)v & 0xff;
        }

        /// <summary>
        /// Blends with weight a in 0..255: (oldp * (255 - a) + newp * a) / 255 when s is 0. For a =
        /// 128, oldp = 0 and newp = 200, the result is 25600 / 255 = 100. Because both oldp and the
        /// divisor are scaled by 1 &lt;&lt; s, newp may be a sum of 2^s samples.
        /// </summary>
        public static Byte ALPHA_BLEND(int a, Byte oldp, int newp, int s)
        {
            return (Byte)((((oldp << (s)) * (255 - (a))) + ((newp) * (a))) / (255 << (s)));
        }

        /* in: index in 8-bit palettized src image, palette in 8-bit/source-pixel AYUV
         * out: overwrites r,g,b 8-bit non-linear {rgb} in source color space */
        public static void YUVA_IN(out int y, out int u, out int v, out int a, IntPtr s, IntPtr pal)
        {
            // s points at an 8-bit palette index. The 4-byte palette entry at pal + index * 4 is
            // read and unpacked as A, Y, U, V from the high byte down.
            uint val = (uint)Marshal.ReadInt32(pal, Marshal.ReadByte(s) * 4);

            a = ((int)val >> 24) & 0xff;
            y = ((int)val >> 16) & 0xff;
            u = ((int)val >> 8) & 0xff;
            v = (int)val & 0xff;
        }
        /* Then this SHOULD overwrite d with packed destination-color YCbCr */
        public static void YUVA_OUT(IntPtr d, int y, int u, int v, int a)
        {
            // Packs the four components into one 32-bit word in the same A, Y, U, V order that
            // YUVA_IN reads. Each argument must lie in 0..255, or its bits spill into the
            // neighbouring field.
            Marshal.WriteInt32(d, (a << 24) | (y << 16) | (u << 8) | (v));
        }
        #endregion

        #region common used function

        /// <summary>
        /// Converts a coefficient to 10-bit fixed point with rounding. FIX(0.299 * 219 / 255) is
        /// 0.25679 * 1024 = 262.95, and adding 0.5 then truncating gives 263.
        /// </summary>
        public static int FIX(double x)
        {
            return (int)(x * (1 << SCALEBITS) + 0.5);
        }
        /// <summary>
        /// Limited-range luma. The coefficients FIX give are 263, 516 and 100, so white (255, 255,
        /// 255) yields (879 * 255 + 512 + 16384) &gt;&gt; 10 = 235, and black yields 16896 &gt;&gt;
        /// 10 = 16.
        /// </summary>
        public static int RGB_TO_Y_CCIR(int r, int g, int b)
        {
            return (FIX(219.0 / 255.0 * 0.299) * r + FIX(219.0 / 255.0 * 0.587) * g +
                    FIX(219.0 / 255.0 * 0.114) * b + (ONE_HALF + (16 << SCALEBITS))) >> SCALEBITS;
        }
        /// <summary>
        /// r1, g1 and b1 may be sums of 2^shift pixels, and the extra shift divides that back out.
        /// The three coefficients are -152, -298 and 450, summing to 0, so any gray input gives
        /// ((512 &lt;&lt; shift) - 1) &gt;&gt; (10 + shift) = 0, plus 128 = 128.
        /// </summary>
        public static int RGB_TO_U_CCIR(int r1, int g1, int b1, int shift)
        {
            return ((-FIX(0.168736 * 224.0 / 255.0) * r1 -
                    FIX(0.331264 * 224.0 / 255.0) * g1 +
                    FIX(0.5 * 224.0 / 255.0) * b1 + (ONE_HALF << shift) - 1) >>
                    (SCALEBITS + shift)) + 128;
        }
        /// <summary>
        /// Coefficients 450, -377 and -73 also sum to 0, so gray input again maps to the neutral
        /// chroma value 128, whatever shift is.
        /// </summary>
        public static int RGB_TO_V_CCIR(int r1, int g1, int b1, int shift)
        {
            return ((FIX(0.5 * 224.0 / 255.0) * r1 - FIX(0.418688 * 224.0 / 255.0) * g1 - FIX(0.081312 * 224.0 / 255.0) * b1 +
                    (ONE_HALF << shift) - 1) >>
                    (SCALEBITS + shift)) + 128;
        }
        #endregion
        #endregion
        #endregion

        #region api
        #region preaction before convert
        /// <summary>
        /// 输入视频预处理，获取主要视频信息
        /// </summary>
        /// <param name="task">输入视频路径及转换参数</param>
        /// <returns></returns>
        public static int CheckInputMedia(ConvertTask task, bool bmi = true)
        {
            // Requires InitFFMpegDll to have succeeded. Every failure returns -1 after logging.
            // Success fills the task's stream indexes, stream lists, resolution, rates, codec
            // names, channel layout, bitrate and duration.
            if (CommonClass.InitDllDone == false)
            {
                Log.E("Dlls don't init");
                return -1;
            }
            Console.WriteLine("开始打开视频" + task.in_file);
            String in_file_name = task.in_file;

            // Stream indexes are reset first, so any -1 left after the scan means that kind of
            // stream was not chosen.
            task.video_stream = -1;
            task.audio_stream = -1;
            task.subtitle_stream = -1;
            Int64 duration = 0;
            if (!File.Exists(in_file_name))
            {
                Log.E("file " + in_file_name + " doesn't exist");
                return -1;
            }
            int video_count = 0;

            #region MediaInfo
            // MediaInfo is skipped for 3D and images-to-video tasks and when bmi is false. Those
            // paths assume one video stream (video_count = 1) and leave the duration at 0 here, so
            // FFmpeg's value is the one used below.
            if (bmi)
            {
                if (task.info_3D == null && task.info_ImagesToVideo == null)
                {
                    MediaInfo mi = new MediaInfo();
                    mi.Open(in_file_name);
                    int audio_count = mi.Count_Get(StreamKind.Audio);
                    video_count = mi.Count_Get(StreamKind.Video);
                    int subtitle_count = mi.Count_Get(StreamKind.Text);
                    // A file for which MediaInfo reports neither audio nor video is rejected
                    // before FFmpeg ever opens it.
                    if (audio_count <= 0 && video_count <= 0)
                    {
                        mi.Close();
                        Log.E("file " + in_file_name + " doesn't contain any video or audio stream");
                        return -1;
                    }
                    // If the General Duration field is missing or not an integer, TryParse leaves
                    // 0, so the FFmpeg duration wins in the comparison below.
                    long.TryParse(mi.Get(StreamKind.General, 0, "Duration"), NumberStyles.Number, CultureInfo.InvariantCulture, out duration);
                    duration *= 1000;//毫秒convert into microsecond
                    task.in_fname = mi.Get(StreamKind.General, 0, "Format");
                    // A FrameRate_Mode equal to "VFR" (ignoring case) on the first video stream
                    // marks the task as variable frame rate. CheckMergeVideoConvertState treats
                    // that as a reason to re-encode.
                    string vfr_mode = mi.Get(StreamKind.Video, 0, "FrameRate_Mode");
                    if (!string.IsNullOrWhiteSpace(vfr_mode) && string.Compare(vfr_mode, "VFR", true) == 0)
                    {
                        task.VFR = true;
                    }
                    else
                        task.VFR = false;
                    mi.Close();
                }
                else
                {
                    video_count = 1;
                }
            }
            else
            {
                video_count = 1;
            }
            #endregion

            IntPtr avformatcontext = IntPtr.Zero ;
            AVCodecContext video_codeccontext;
            AVCodecContext audio_codeccontext;
            video_codeccontext = new AVCodecContext();
            audio_codeccontext = new AVCodecContext();
            // The path is passed to avformat_open_input as UTF-8 bytes, so names outside the ANSI
            // code page still open.
            Byte[] buffer = System.Text.Encoding.UTF8.GetBytes(in_file_name);
            if (AVFormatDll.avformat_open_input(ref avformatcontext, buffer, IntPtr.Zero, IntPtr.Zero) < 0)
            {
                Log.E("error on avformat_open_input");
                return -1;
            }
            // If probing fails after a successful open, the input is closed before returning, so
            // no format context is left open.
            if (Lock_Avformat_Find_Stream_Info(avformatcontext, null) < 0)
            {
                Log.E("error on avformat_find_stream_info");
                AVFormatDll.avformat_close_input(ref avformatcontext);
                return -1;
            }

            // The native format context is copied into a managed struct once, then its stream
            // pointer array is copied so each AVStream can be marshaled in turn. These are
            // snapshots of the native data at this moment.
            AVFormatContext ffmpeg_avformatcontext = (AVFormatContext)Marshal.PtrToStructure(avformatcontext, typeof(AVFormatContext));
            int video_stream_index, audio_stream_index, subtitle_stream_index;
            video_stream_index = -1;
            audio_stream_index = -1;
            subtitle_stream_index = -1;
            task.audioList = null;
            task.subList = null;
            IntPtr[] streams = new IntPtr[ffmpeg_avformatcontext.nb_streams];
            if (ffmpeg_avformatcontext.nb_streams > 0)
                Marshal.Copy(ffmpeg_avformatcontext.streams, streams, 0, (int)ffmpeg_avformatcontext.nb_streams);
            AVStream stream = new AVStream();
            // analysis_video stays -1 when no video is expected, so no stream index can match it
            // in the scan below.
            int analysis_video = -1;
            if(video_count>0)
                analysis_video = AVFormatDll.av_find_best_stream(avformatcontext, AVMediaType.AVMEDIA_TYPE_VIDEO, -1, -1, IntPtr.Zero, 0);
            int analysis_audio = AVFormatDll.av_find_best_stream(avformatcontext, AVMediaType.AVMEDIA_TYPE_AUDIO, -1, -1, IntPtr.Zero, 0);
            StreamInfo stream_info = new StreamInfo();
            for (int i = 0; i < ffmpeg_avformatcontext.nb_streams; i++)
            {
                AVStream st = (AVStream)Marshal.PtrToStructure(streams[i], typeof(AVStream));
                // A stream's three-letter language tag is matched against the neutral cultures and
                // replaced by their English name: "eng" becomes "English". A tag with no match
                // leaves language null.
                IntPtr language_ptr = AVUtil.av_dict_get(st.metadata, "language", IntPtr.Zero, 0);
                String language = null;
                if (language_ptr != IntPtr.Zero)//get language info
                {
                    AVDictionaryEntry language_entry = (AVDictionaryEntry)Marshal.PtrToStructure(language_ptr, typeof(AVDictionaryEntry));
                    CultureInfo[] cultures = CultureInfo.GetCultures(CultureTypes.NeutralCultures);
                    foreach (CultureInfo culture in cultures)
                    {
                        if (string.Compare(culture.ThreeLetterISOLanguageName, language_entry.value) == 0)
                        {
                            language = culture.EnglishName;
                        }
                    }
                }
                /****************get codec context***********/
                AVCodecContext avcodeccontext = (AVCodecContext)Marshal.PtrToStructure(st.codec, typeof(AVCodecContext));
                String codec_name = Marshal.PtrToStringAnsi(AVCodecDll.avcodec_get_name(avcodeccontext.codec_id));
                // Streams with no codec still advance their type's counter, so the ordinal numbers
                // given to later streams match their position among streams of that type.
                if (avcodeccontext.codec_id == AVCodecID.AV_CODEC_ID_NONE)
                {
                    if (avcodeccontext.codec_type == AVMediaType.AVMEDIA_TYPE_AUDIO)
                        audio_stream_index++;
                    if (avcodeccontext.codec_type == AVMediaType.AVMEDIA_TYPE_VIDEO)
                        video_stream_index++;
                    if (avcodeccontext.codec_type == AVMediaType.AVMEDIA_TYPE_SUBTITLE)
                        subtitle_stream_index++;
                    Log.E(String.Format("file={0} codec_type={1} streamindex={2} codec_id=AV_CODEC_ID_NONE", in_file_name, avcodeccontext.codec_type, i));
                }
                else
                {
                    switch (avcodeccontext.codec_type)
                    {
                        case AVMediaType.AVMEDIA_TYPE_AUDIO:
                            // When FFmpeg found no best audio stream, audio streams are skipped
                            // without advancing audio_stream_index.
                            if (analysis_audio < 0)//不存在音频流
                                break;
                            else
                                audio_stream_index++;
                            //add to title_list
                            if (i == analysis_audio)
                            {
                                // The best audio stream is recorded by its absolute index i. Its
                                // info is held in stream_info and inserted at the head of
                                // audioList after the scan.
                                task.audio_stream = i;
                                audio_codeccontext = avcodeccontext;
                                stream_info = new AudioStreamInfo() { stream_index = i, index = audio_stream_index, language = language, codec_name = codec_name, codec_id = avcodeccontext.codec_id, Profile = avcodeccontext.profile, Level = avcodeccontext.level };
                            }
                            else//add to title_list
                            {
                                // Every other audio stream is appended in file order, so after the
                                // later head insertion the list holds the chosen stream first,
                                // then the rest.
                                if (task.audioList == null)
                                    task.audioList = new List<StreamInfo>();
                                StreamInfo audio_info = new AudioStreamInfo() { stream_index = i, index = audio_stream_index, language = language, codec_name = codec_name, codec_id = avcodeccontext.codec_id, Profile = avcodeccontext.profile, Level = avcodeccontext.level };
                                task.audioList.Add(audio_info);
                            }
                            break;
                        case AVMediaType.AVMEDIA_TYPE_VIDEO:
                            if (video_count > 0)
                            {
                                // task.video_stream receives the ordinal among video streams,
                                // while video_info.stream_index keeps the absolute index i. The
                                // VOB step below passes the absolute one.
                                video_stream_index++;
                                if (i == analysis_video)
                                {
                                    task.video_stream = video_stream_index;
                                    stream = st;
                                    video_codeccontext = avcodeccontext;
                                    task.video_info = new VideoStreamInfo() { stream_index = i, language = language, codec_name = codec_name, codec_id = avcodeccontext.codec_id, Profile = avcodeccontext.profile, Level = avcodeccontext.level };
                                    // tbc is the codec time_base inverted (den/num), tbn is the
                                    // stream time_base inverted, and tbr is r_frame_rate
                                    // (num/den); each is 0 when its rational is invalid.
                                    // CheckMergeVideosAudiosState compares these three across
                                    // inputs.
                                    task.video_info.in_framerate_tbc = AVUtil.IsValid(video_codeccontext.time_base) ? (double)video_codeccontext.time_base.den / video_codeccontext.time_base.num : 0;
                                    task.video_info.in_framerate_tbn = AVUtil.IsValid(stream.time_base) ? (double)stream.time_base.den / stream.time_base.num : 0;
                                    task.video_info.in_framerate_tbr = AVUtil.IsValid(stream.r_frame_rate) ? (double)stream.r_frame_rate.num / stream.r_frame_rate.den : 0;
                                    break;
                                }
                            }
                            break;
                        case AVMediaType.AVMEDIA_TYPE_SUBTITLE:
                            // Teletext streams advance the subtitle counter but are not listed.
                            // The first other subtitle stream becomes task.subtitle_stream by
                            // absolute index.
                            subtitle_stream_index++;
                            if (avcodeccontext.codec_id == AVCodecID.AV_CODEC_ID_DVB_TELETEXT)
                                break;
                            if (task.subtitle_stream == -1)
                                task.subtitle_stream = i;
                            if (task.subList == null)
                                task.subList = new List<StreamInfo>();
                            StreamInfo subtitle_info = new StreamInfo() { stream_index = i, index = subtitle_stream_index, language = language, codec_name = codec_name, codec_id = avcodeccontext.codec_id };
                            task.subList.Add(subtitle_info);
                            break;
                    }
                }
            }
            // A file where no stream was chosen is closed and rejected, even if MediaInfo had
            // reported streams.
            if (task.audio_stream == -1 && task.video_stream == -1 && task.subtitle_stream == -1)
            {
                Log.E("file " + in_file_name + " doesn't contain any valid video or audio stream");
                AVFormatDll.avformat_close_input(ref avformatcontext);
                return -1;
            }
            if (task.video_stream != -1)
            {
                // The average frame rate is preferred, with r_frame_rate as the fallback and 25
                // when neither is valid.
                AVRational framerate = AVUtil.IsValid(stream.avg_frame_rate) ? stream.avg_frame_rate : stream.r_frame_rate;
                task.in_reso_h = video_codeccontext.height;
                task.in_reso_w = video_codeccontext.width;
                task.in_vbitrate = video_codeccontext.bit_rate;
                task.in_vcname = Marshal.PtrToStringAnsi(AVCodecDll.avcodec_get_name(video_codeccontext.codec_id));
                task.in_framerate = AVUtil.IsValid(framerate) ? (Double)framerate.num / framerate.den : 25;
                //sampling aspect
                if (video_codeccontext.height > 0 && video_codeccontext.width > 0 && video_codeccontext.sample_aspect_ratio.den > 0 && video_codeccontext.sample_aspect_ratio.num > 0)
                {
                    task.in_display_aspect_ratio = (Double)video_codeccontext.width * video_codeccontext.sample_aspect_ratio.num / video_codeccontext.sample_aspect_ratio.den / video_codeccontext.height;
                }
                // Input above 60 fps forces an output rate of 25. Lower rates leave out_framerate
                // as the caller set it.
                if (task.in_framerate > 60)
                    task.out_framerate = 25;
            }
            if (task.audio_stream != -1)
            {
                task.in_acname = Marshal.PtrToStringAnsi(AVCodecDll.avcodec_get_name(audio_codeccontext.codec_id));
                task.in_samplerate = audio_codeccontext.sample_rate;
                // The channel layout text is written into a 128-byte unmanaged buffer, read as an
                // ANSI string, and freed at once.
                IntPtr buf = Marshal.AllocHGlobal(128);
                AVUtil.av_get_channel_layout_string(buf, 128, AVUtil.av_get_channel_layout_nb_channels(audio_codeccontext.channel_layout), audio_codeccontext.channel_layout);
                task.in_channel_layout = Marshal.PtrToStringAnsi(buf);
                Marshal.FreeHGlobal(buf);
                task.in_abitrate = audio_codeccontext.bit_rate;
                if (task.audioList == null)
                    task.audioList = new List<StreamInfo>();
                // Inserting at index 0 makes audioList[0] the chosen audio stream.
                // CheckMergeAudioConvertState reads that entry.
                task.audioList.Insert(0, stream_info);
            }
            task.bitrate = ffmpeg_avformatcontext.bit_rate;
            // The larger of the two durations wins: MediaInfo 60,000,000 µs against FFmpeg
            // 60,040,000 µs keeps the FFmpeg value.
            if (ffmpeg_avformatcontext.duration <= duration)
                task.duration = duration;
            else
                task.duration = ffmpeg_avformatcontext.duration;
            if (!bmi)
            {
                // Without MediaInfo, the demuxer's long name is appended to in_fname after a '-'.
                AVInputFormat avinputformat = (AVInputFormat)Marshal.PtrToStructure(ffmpeg_avformatcontext.iformat, typeof(AVInputFormat));
                task.in_fname += "-" + Marshal.PtrToStringAnsi(avinputformat.long_name);
            }

            // The codec contexts are managed copies taken from the streams. The input is closed
            // last, after any codec close.
            if (task.video_stream != -1)
                AVCodecDll.avcodec_close(ref video_codeccontext);
            if (task.audio_stream != -1)
                AVCodecDll.avcodec_close(ref audio_codeccontext);
            AVFormatDll.avformat_close_input(ref avformatcontext);

            Console.WriteLine("结束打开视频" + task.in_file);

            #region check vob duration
            // For .vob input, an Avisynth script is built around the chosen streams and its
            // duration is measured with FFmpeg.
            if (string.Compare(System.IO.Path.GetExtension(task.in_file), ".vob", true) == 0)
            {
                string vob_path = CreateVobAvs(task.in_file, task.audio_stream, task.video_stream != -1 ? task.video_info.stream_index : -1);
                // Script or duration failures still return 0, keeping the values probed above.
                if (vob_path == null)
                    return 0;
                // A difference of more than 60,000,000 µs (60 s) from the probed duration switches
                // the task to the script input (bvob). The script's duration replaces the probed
                // one, and subtitles are dropped.
                long vob_duration = GetMediaDuration(vob_path, false);
                if (vob_duration < 0)
                    return 0;
                //原视频时长是否和实际有60秒偏差
                if (Math.Abs(vob_duration - task.duration) > 60000000)
                {
                    //在转换时采用avisynth文件作为输入
                    task.bvob = true;
                    task.duration = vob_duration;

                    //关闭subtitle选项
                    task.sub_info = null;
                    task.subtitle_stream = -1;
                }
            }

            #endregion
            return 0;
        }


        /// <summary>
        /// 添加mp3标签信息
        /// </summary>
        /// <param name="task"></param>
        /// <param name="duration">秒</param>
        /// <returns></returns>
        internal static bool AddAudioTagInfo(ConvertTask task, double duration)
        {
            // Does nothing and returns true when the output file does not exist. It returns false
            // only when the input has no readable tag.
            if (File.Exists(task.out_file))
            {
                
                // The tag is read from the input file and, after the changes below, saved onto the
                // output. So title-like fields carry over while the technical fields describe the
                // output.
                ID3Tag tag = Tag.GetTag(task.in_file, true);
                if (tag != null)
                {
                    // out_abitrate is in bit/s and the tag stores kbit/s: 128000 becomes 128. Zero
                    // or negative values leave the tag's own value.
                    if (task.out_abitrate > 0)
                        tag.AudioBitrate = task.out_abitrate / 1000;
                    if (!string.IsNullOrWhiteSpace(task.out_channel_layout))
                        tag.AudioChannels = AVUtil.av_get_channel_layout_nb_channels(AVUtil.av_get_channel_layout(task.out_channel_layout));
                    if (task.out_samplerate > 0)
                        tag.AudioSampleRate = task.out_samplerate;
                    if (duration > 0)
                        tag.AudioDuration = duration;
                    Tag.SaveTag(task.out_file, tag);
                }
                else
                    return false;
            }
            return true;
        }
        #endregion
        #region meida info
        /// <summary>
        /// 获取媒体的时长
        /// </summary>
        /// <param name="path">媒体的路径</param>
        /// <param name="bmi">if 'true',using MediaInfo to get duration item；else using Ffmpeg to get duration item；</param>
        /// <returns>ret>=0,成功获得文件的时长，单位微秒;ret<0,Failure举报错误</returns>
        public static long GetMediaDuration(string path, bool bmi = true)
        {
            // With bmi, MediaInfo is asked first; its millisecond Duration is returned in
            // microseconds. When MediaInfo sees neither audio nor video, -1 is returned without
            // trying FFmpeg.
            long duration = 0;
            if (bmi)
            {
                MediaInfo mi = new MediaInfo();
                mi.Open(path);
                int audio_count = mi.Count_Get(StreamKind.Audio);
                int video_count = mi.Count_Get(StreamKind.Video);
                if (audio_count <= 0 && video_count <= 0)
                {
                    mi.Close();
                    return -1;
                }
                // If the Duration text does not parse, the method falls through to the FFmpeg path
                // below instead of failing.
                if (long.TryParse(mi.Get(StreamKind.General, 0, "Duration"), NumberStyles.Number, CultureInfo.InvariantCulture, out duration))
                {
                    duration *= 1000;//毫秒convert into microsecond
                    mi.Close();
                    return duration;
                }
                mi.Close();
            }

            IntPtr AVContext = IntPtr.Zero;
            Byte[] buffer = System.Text.Encoding.UTF8.GetBytes(path);

            if (AVFormatDll.avformat_open_input(ref AVContext, buffer, IntPtr.Zero, IntPtr.Zero) < 0)
            {
                Log.E("error on avformat_open_input");
                return -1;
            }
            if (Lock_Avformat_Find_Stream_Info(AVContext, null) < 0)
            {
                Log.E("error on avformat_find_stream_info");
                AVFormatDll.avformat_close_input(ref AVContext);
                return -1;
            }
            AVFormatContext FormatContext = (AVFormatContext)Marshal.PtrToStructure(AVContext, typeof(AVFormatContext));

            // FFmpeg's format duration is in microseconds. When the container reports none, it can
            // be non-positive, which ContactFiles (<= 0) and the VOB check (< 0) treat as failure.
            duration = FormatContext.duration;

            AVFormatDll.avformat_close_input(ref AVContext);
            return duration;
        }
        /// <summary>
        /// 获取媒体信息，音频，视频，字幕
        /// </summary>
        /// <param name="media_path">媒体的路径</param>
        /// <returns></returns>
        public static string GetMediaInformation(string media_path)
        {
            string str = null;
            MediaInfo mi = new MediaInfo();
            // Opens the file with MediaInfo, takes its Inform text report, and closes the handle
            // before returning the report.
            mi.Open(media_path);
            str = mi.Inform();
            mi.Close();
            return str;
        }
        public static string GetPictureFormat(string pic_path)
        {
            string str;
            MediaInfo mi = new MediaInfo();
            mi.Open(pic_path);
            // Returns the General "Format" field as MediaInfo reports it; an unrecognized file can
            // give an empty string.
            str = mi.Get(StreamKind.General, 0, "Format");
            mi.Close();
            return str;
        }
        #endregion
        #region operate image
        /// <summary>
        /// 截取视频中的一帧图片，若pic_path文件存在，则会覆盖不会弹出提示框
        /// </summary>
        /// <param name="video_path">原视频路径</param>
        /// <param name="pic_path">图片存储路径</param>
        /// <param name="start_time">截取图片的时间点，单位微秒</param>
        /// <returns></returns>
        public static int CapturePicture(String video_path, String pic_path, Int64 start_time)
        {
            // Starts at -1, so an exception before the conversion runs is reported as failure.
            int ret = -1;
            try
            {
                Console.WriteLine("开始截图" + video_path);
                List<ClipTime> time_list = new List<ClipTime>();
                // A single clip whose start_time is the capture point, in microseconds. With the
                // CaptureImage type this tells VideoConvert which frame to write to out_file.
                time_list.Add(new ClipTime() { start_time = start_time });
                ConvertTask task = new ConvertTask() { in_file = video_path, out_file = pic_path,  clip_time_list = time_list, convert_type = ConvertType.CaptureImage };
                VideoConvert vc = new VideoConvert();
                // The task is registered for resource cleanup before VideoConvertInit runs it. Its
                // return value becomes the result of this method.
                vc.ResourceCleanupRegister(task);
                ret = vc.VideoConvertInit(task);
                Console.WriteLine("结束截图" + video_path);
            }
            catch (Exception ex)
            {
                // Exceptions from building or running the conversion are logged and reported as
                // -1.
                Log.E("error on capture picture: " + ex);
                return -1;
            }
            if (ret < 0)
                Log.E("error on capture picture:source= " + video_path);
            return ret;
        }
        #endregion
        /// <summary>
        /// 根据codec name获取codec id value
        /// </summary>
        /// <param name="codec_name">codec name</param>
        /// <returns>AVCodecId值</returns>
        public static AVCodecID GetCodecIDbyName(String codec_name)
        {
            // Maps encoder names used in the task to the codec ids seen in probed streams, so the
            // merge checks can tell whether a stream already has the target codec.
            if (string.IsNullOrWhiteSpace(codec_name))
                return AVCodecID.AV_CODEC_ID_NONE;
            switch (codec_name)
            {
                // Several encoder names share one id: libx264 maps to H264, and mpeg4, libxvid and
                // divx5 all map to MPEG4.
                case "libx264":
                    return AVCodecID.AV_CODEC_ID_H264;
                case "mpeg4":
                    return AVCodecID.AV_CODEC_ID_MPEG4;
                case "aac":
                    return AVCodecID.AV_CODEC_ID_AAC;
                case "mp3":
                    return AVCodecID.AV_CODEC_ID_MP3;
                case "ac3":
                    return AVCodecID.AV_CODEC_ID_AC3;
                case "libxvid":
                    return AVCodecID.AV_CODEC_ID_MPEG4;
                case "divx5":
                    return AVCodecID.AV_CODEC_ID_MPEG4;
                case "wmv2":
                    return AVCodecID.AV_CODEC_ID_WMV2;
                case "wmav2":
                    return AVCodecID.AV_CODEC_ID_WMAV2;
                case "wmav1":
                    return AVCodecID.AV_CODEC_ID_WMAV1;
                case "libx265":
                    return AVCodecID.AV_CODEC_ID_HEVC;
                case "h263":
                    return AVCodecID.AV_CODEC_ID_H263;
                case "libopencore_amrnb":
                    return AVCodecID.AV_CODEC_ID_AMR_NB;
                case "flv":
                    return AVCodecID.AV_CODEC_ID_FLV1;
                case "libvpx":
                    return AVCodecID.AV_CODEC_ID_VP8;
                case "libvorbis":
                    return AVCodecID.AV_CODEC_ID_VORBIS;
                case "msmpeg4":
                    return AVCodecID.AV_CODEC_ID_MSMPEG4V3;
                case "dvvideo":
                    return AVCodecID.AV_CODEC_ID_DVVIDEO;
                case "pcm_s16le":
                    return AVCodecID.AV_CODEC_ID_PCM_S16LE;
                case "mpeg2video":
                    return AVCodecID.AV_CODEC_ID_MPEG2VIDEO;
                case "mp2":
                    return AVCodecID.AV_CODEC_ID_MP2;
                case "libtheora":
                    return AVCodecID.AV_CODEC_ID_THEORA;
                case "gif":
                    return AVCodecID.AV_CODEC_ID_GIF;
                case "mpeg1video":
                    return AVCodecID.AV_CODEC_ID_MPEG1VIDEO;
                case "flac":
                    return AVCodecID.AV_CODEC_ID_FLAC;
                case "dca":
                    return AVCodecID.AV_CODEC_ID_DTS;
                case "pcm_s16be":
                    return AVCodecID.AV_CODEC_ID_PCM_S16BE;
                case "mjpeg":
                    return AVCodecID.AV_CODEC_ID_MJPEG;
                default:
                    // Any unlisted name, including "copy", yields AV_CODEC_ID_NONE. The merge
                    // checks then see it as different from any real stream codec.
                    return AVCodecID.AV_CODEC_ID_NONE;
            }
        }

        /// <summary>
        /// 检查视频的转换状态
        /// </summary>
        /// <param name="task"></param>
        /// <returns></returns>
        private static bool CheckMergeVideoAudioConvertState(ConvertTask task)
        {
            // Combines three tests: container change, audio change and video change. It stores the
            // per-track results in bConvert_Audio_Merge and bConvert_Video_Merge and the overall
            // result in bConvert.
            if (task == null)
                return false;
            bool bConvert = false;
            // Compares the input extension with "." + out_fname, case-sensitively: ".MP4" against
            // "mp4" counts as a container change.
            if (Path.GetExtension(task.in_file).CompareTo("." + task.out_fname) != 0)
                bConvert = true;
            //desactived codec of audio and video
            if (CheckMergeAudioConvertState(task))
            {
                bConvert = true;
                task.bConvert_Audio_Merge = true;
            }
            else
                task.bConvert_Audio_Merge = false;

            if (CheckMergeVideoConvertState(task))
            {
                bConvert = true;
                task.bConvert_Video_Merge = true;
            }
            else
                task.bConvert_Video_Merge = false;
            task.bConvert = bConvert;
            return bConvert;
        }
        /// <summary>
        /// Returns true as soon as any reason to re-encode video is found. Without a video stream,
        /// only the concat-without-video case and VFR can return true.
        /// </summary>
        private static bool CheckMergeVideoConvertState(ConvertTask task)
        {
            if (task == null)
                return false;
            // A concat that includes video, on an input with no video stream, must be converted.
            if (((task.concat_type & ConcatType.Video) != 0) && task.video_stream < 0)
                return true;
            if (task.VFR)
            {
                return true;
            }
            if (task.video_stream >= 0)
            {
                if (task.video_info == null)
                    return true;
                // The chosen stream's codec id must equal the id for out_vcname. A "copy" or
                // unlisted name maps to NONE and fails this test.
                if (task.video_info.codec_id != CommonClass.GetCodecIDbyName(task.out_vcname))
                    return true;

                // Frame rates may differ by up to 0.5, so 29.97 against 30 passes. Any size change
                // fails.
                if (Math.Abs(task.in_framerate - task.out_framerate) > 0.5 || task.in_reso_w != task.out_reso_w ||
                    task.in_reso_h != task.out_reso_h)
                    return true;
                if (task.clip_time_list != null && task.clip_time_list.Count > 0)
                    return true;
                if (!task.crop_rect.IsEmpty)
                    return true;
                // Any picture adjustment (brightness, contrast, saturation, flip, transpose,
                // watermark image, subtitles or speed change) needs re-encoding.
                if (task.brightness != 0 || task.contrast != 0 || task.saturation != 0)
                    return true;
                if (task.hflip || task.vflip || task.transpose != -1)
                    return true;
                if (!string.IsNullOrWhiteSpace(task.warter_img_path))
                    return true;
                if (task.subtitle_stream >= 0 || task.sub_info != null)
                    return true;
                if (task.pts_rate != 1)
                {
                    return true;
                }
                // A task with highquality off and a negative qscale is also marked for video
                // conversion.
                if (!task.highquality && task.qscale < 0)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Returns true as soon as any reason to re-encode audio is found. External audio always
        /// counts, even when the input has no audio stream.
        /// </summary>
        public static bool CheckMergeAudioConvertState(ConvertTask task)
        {
            if (task == null)
                return false;
            if (((task.concat_type & ConcatType.Audio) != 0) && task.audio_stream < 0)
                return true;
            if (task.external_audioinfo != null)
                return true;
            if (task.audio_stream >= 0)
            {
                // Exactly one audio entry is required for copying. None, or more than one, forces
                // conversion.
                if (task.audioList == null || task.audioList.Count == 0 || task.audioList.Count > 1)
                    return true;
                // audioList[0] is the chosen stream, placed there by CheckInputMedia. Its codec
                // must match the id for out_acname.
                if (task.audioList[0].codec_id != CommonClass.GetCodecIDbyName(task.out_acname))
                    return true;
                // Sample rate and channel layout must match exactly. The layout comparison is
                // case-sensitive, and two null layouts count as equal.
                if (task.out_samplerate != task.in_samplerate || string.Compare(task.out_channel_layout, task.in_channel_layout) != 0)
                    return true;
                if (task.volume != 100)
                    return true;
                if (task.adelay != 0)
                    return true;
                if (task.pts_rate != 1)
                {
                    return true;
                }
                if (task.clip_time_list != null && task.clip_time_list.Count > 0)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Decides for a list of concat inputs whether each track is copied or re-encoded. The list
        /// must be non-empty with a non-null first task, whose concat_type and output codec names
        /// decide which checks run. Tasks are changed in place, and unmarked tracks end up with the
        /// codec name "copy".
        /// </summary>
        public static void CheckMergeVideosAudiosState(List<ConvertTask> list_task)
        {
            //get convert state
            bool bConvert = false;
            bool bVideoConvert = false;
            bool bAudioConvert = false;
            bool profileconvert = false;
            bool bforcequalconvert = false;

            // First pass: each task's own checks. The list-wide flags record whether any task
            // needs audio, video, or any conversion.
            foreach (ConvertTask task in list_task)
            {
                if (task != null)
                {
                    if (CommonClass.CheckMergeVideoAudioConvertState(task))
                    {
                        if (task.bConvert_Audio_Merge)
                            bAudioConvert = true;
                        if (task.bConvert_Video_Merge)
                            bVideoConvert = true;
                        bConvert = true;
                    }
                }
            }
            // For video concats, any pair of inputs whose tbc, tbn or tbr differ forces video
            // re-encoding for every task (profileconvert), because the inputs cannot be joined as
            // they are.
            if ((list_task[0].concat_type & ConcatType.Video) != 0)
            {
                //若avg_framerate_r，avg_framerate_c,avg_framerate_n有一个不同,必须转化
                for (int i = 0; i < list_task.Count - 1; i++)
                {
                    if (list_task[i] != null && list_task[i].video_info != null)
                    {
                        for (int j = i + 1; j < list_task.Count; j++)
                        {
                            if (list_task[j] != null && list_task[j].video_info != null &&
                                (list_task[i].video_info.in_framerate_tbc != list_task[j].video_info.in_framerate_tbc ||
                                list_task[i].video_info.in_framerate_tbn != list_task[j].video_info.in_framerate_tbn ||
                                list_task[i].video_info.in_framerate_tbr != list_task[j].video_info.in_framerate_tbr))
                            {
                                {
                                    bVideoConvert = true;
                                    bConvert = true;
                                    profileconvert = true;
                                    break;
                                }
                            }
                        }
                    }
                    if (profileconvert)
                        break;
                }
            }

            if ((list_task[0].concat_type & ConcatType.Audio) != 0)
            {
                // Profile screening runs only for output codecs that CheckStateByProfileLevel
                // knows. AAC or DTS audio enables it. For a video concat without a timing
                // mismatch, the video codec then decides instead: aac audio with libvpx video ends
                // disabled.
                if (CheckStateByProfileLevel(new AudioStreamInfo() { codec_id = CommonClass.GetCodecIDbyName(list_task[0].out_acname) }) == -1)
                    bforcequalconvert = false;
                else
                    bforcequalconvert = true;
            }
            //video profile, level state
            if (!profileconvert && ((list_task[0].concat_type & ConcatType.Video) != 0))
            {
                //视频是否满足合并的前提
                if (CheckStateByProfileLevel(new VideoStreamInfo() { codec_id = CommonClass.GetCodecIDbyName(list_task[0].out_vcname) }) == -1)
                    bforcequalconvert = false;
                else
                    bforcequalconvert = true;
            }

            //在满足合并的前提下，对source进行筛选
            if (bforcequalconvert)
            {
                //audio profile,level state
                int index_audio1 = -1, index_audio2 = -1;
                // When some track kind is not yet marked, inputs are compared pairwise. Differing
                // audio profiles between task i's chosen audio and a later task's, or a differing
                // video profile or level, mark that kind for conversion.
                if (!bConvert || !bAudioConvert || !bVideoConvert)
                {
                    for (int i = 0; i < list_task.Count - 1; i++)
                    {
                        if (list_task[i] != null)
                        {
                            if ((list_task[i].concat_type & ConcatType.Audio) != 0 && list_task[i].audioList != null && list_task[i].audioList.Count > 0 && !bAudioConvert)
                            {
                                // GetAudioIndex returns the list position of the task's chosen
                                // audio entry. A negative value skips the comparison for that
                                // task.
                                ConvertTask.GetAudioIndex(list_task[i], out index_audio1);
                                if (index_audio1 >= 0)
                                {
                                    for (int j = i + 1; j < list_task.Count; j++)
                                    {
                                        if (list_task[j].audioList != null && list_task[j].audioList.Count > 0)
                                        {
                                            ConvertTask.GetAudioIndex(list_task[j], out index_audio2);
                                            if ((list_task[i].audioList[index_audio1] as AudioStreamInfo).Profile != (list_task[j].audioList[index_audio2] as AudioStreamInfo).Profile)
                                            {
                                                bAudioConvert = true;
                                                bConvert = true;
                                                break;
                                            }
                                        }

                                    }
                                }
                            }
                            if ((list_task[i].concat_type & ConcatType.Video) != 0 && list_task[i].video_info != null && !bVideoConvert)
                            {
                                for (int j = i + 1; j < list_task.Count; j++)
                                {

                                    if (list_task[i].video_info.Profile != list_task[j].video_info.Profile ||
                                        list_task[i].video_info.Level != list_task[j].video_info.Level)
                                    {
                                        bVideoConvert = true;
                                        bConvert = true;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }

                // Once conversion is needed, only tasks whose own stream differs from the
                // reference profile and level pair (check result 1) are marked. Inputs that
                // already match keep being copied.
                if (bConvert)//设置絮乱转换里的转换状态
                {
                    foreach (ConvertTask task in list_task)
                    {
                        index_audio1 = -1;
                        //rate convert case video need converting
                        if (!profileconvert && bVideoConvert && task.video_info != null && !task.bConvert_Video_Merge && CheckStateByProfileLevel(task.video_info) == 1)
                        {
                            task.bConvert_Video_Merge = true;
                            task.bConvert = true;
                        }
                        //case audio need converting
                        if (bAudioConvert && !task.bConvert_Audio_Merge)
                        {
                            ConvertTask.GetAudioIndex(task, out index_audio1);
                            if (index_audio1 >= 0
                                && CheckStateByProfileLevel(task.audioList[index_audio1]) == 1)
                            {
                                task.bConvert_Audio_Merge = true;
                                task.bConvert = true;
                            }
                        }
                    }
                }
            }

            //选择cmd命令
            if (bConvert)
            {
                // Runs only if something converts. Unmarked audio becomes "copy". A timing
                // mismatch forces video re-encoding on every task; otherwise unmarked video
                // becomes "copy".
                foreach (ConvertTask task in list_task)
                {
                    if (task != null)
                    {
                        if (!task.bConvert_Audio_Merge)
                            task.out_acname = "copy";
                        if (profileconvert)
                        {
                            task.bConvert = true;
                            task.bConvert_Video_Merge = true;
                        }
                        //only convert audio only set video out video name is copy
                        else if (!task.bConvert_Video_Merge)
                            task.out_vcname = "copy";
                    }
                }
            }
            return;
        }


        /// <summary>
        /// Returns 0 when the stream matches the single reference profile and level listed for its
        /// codec, and 1 when the codec is listed but the values differ. It returns -1 for null, for
        /// an unlisted codec, or for a base StreamInfo of neither audio nor video type.
        /// </summary>
        private static int CheckStateByProfileLevel(StreamInfo stream_info)
        {
            if (stream_info == null)
                return -1;
            int ret = -1;
            if (stream_info is AudioStreamInfo)
            {
                AudioStreamInfo audio_info = (AudioStreamInfo)stream_info;
                switch (stream_info.codec_id)
                {
                    case AVCodecID.AV_CODEC_ID_AAC:
                        // AAC and DTS are judged by profile alone; level is not consulted for
                        // audio.
                        if (audio_info.Profile == 1)
                            ret = 0;
                        else
                            ret = 1;
                        break;
                    case AVCodecID.AV_CODEC_ID_DTS:
                        if (audio_info.Profile == 20)
                            ret = 0;
                        else
                            ret = 1;
                        break;
                }
            }
            else if (stream_info is VideoStreamInfo)
            {
                // The four listed video codecs each require one exact profile and level pair, or a
                // level from a short list for MPEG-4. Any other pair returns 1.
                VideoStreamInfo video_info = (VideoStreamInfo)stream_info;
                //profile=3;level=8;hdtv_58678_ntsc 720*480@29.94
                switch (stream_info.codec_id)
                {
                    //mpeg2 video
                    case AVCodecID.AV_CODEC_ID_MPEG2VIDEO:
                        if (video_info.Profile == 4 && video_info.Level == 8)
                            ret = 0;
                        else
                            ret = 1;
                        break;
                    case AVCodecID.AV_CODEC_ID_H264:
                        if (video_info.Profile == 578 && video_info.Level == 30)
                            ret = 0;
                        else
                            ret = 1;
                        break;
                    case AVCodecID.AV_CODEC_ID_MPEG4:
                        if (video_info.Profile == 0 && (video_info.Level == 3 || video_info.Level == 1))
                            ret = 0;
                        else
                            ret = 1;
                        break;
                    case AVCodecID.AV_CODEC_ID_HEVC:
                        if (video_info.Profile == 1 && video_info.Level == 90)
                            ret = 0;
                        else
                            ret = 1;
                        break;
                }
            }
            return ret;
        }
        /// <summary>
        /// The list of multiple files into a single file(多个file list 合并到一个文件)
        /// </summary>
        /// <param name="out_path">The out_path.</param>
        /// <param name="in_file_list">file list</param>
        /// <returns>
        /// 成功返回0, 失败返回负数
        /// </returns>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        public static int ContactFiles(String out_path, List<String> in_file_list)
        {
            // The Synchronized attribute lets only one thread at a time run this method. That
            // matters because the concat list file has a fixed name.
            if (string.IsNullOrEmpty(out_path))
                return -1;
            int ret = 0;
            // A fixed subfolder of the user's temp directory, shared with SetDrawTextCMD and
            // CreateVobAvs. It is created before the input count is checked.
            String temp_out_dir = Path.Combine(Path.GetTempPath(), @"Zenvitor\Video Converter Studio");
            try
            {
                if (!Directory.Exists(temp_out_dir))
                    Directory.CreateDirectory(temp_out_dir);
                // At least two inputs are required, and every one must exist before any is probed.
                if (in_file_list == null || in_file_list.Count <= 1)
                {
                    Log.E("concat files error:input files count must be >= 2");
                    return -1;
                }
                //prepare concat file
                // 检查文件存在性
                foreach (String file in in_file_list)
                {
                    if (!File.Exists(file))
                    {
                        Log.E(String.Format("concat files error:{0} doesn't exist", file));
                        return -1;
                    }
                }
                Int64 duration = 0;
                List<String> failed_files = new List<string>();
                foreach (string f in in_file_list)
                {
                    // Durations come from FFmpeg only. A file that reports no positive duration is
                    // logged and left out of both the sum and the list.
                    long file_duration = GetMediaDuration(f, false);
                    if (file_duration <= 0)
                    {
                        Log.E(String.Format("concat files error:get {0}'s duration fail", f));
                        failed_files.Add(f);
                    }
                    else
                    {
                        duration += file_duration;
                    }
                }
                if (failed_files.Count > 0)
                {
                    // Unreadable files are removed from the caller's own list. The call fails only
                    // if none remain, so a single remaining file still proceeds.
                    in_file_list.RemoveAll(s => failed_files.Contains(s));
                    if (in_file_list.Count <= 0)
                    {
                        Log.E("files duration all err");
                        return -1;
                    }
                }

                // volume 256 is set for every concat task, and duration is the sum of the readable
                // inputs in microseconds.
                ConvertTask task = new ConvertTask()
                {
                    out_file = out_path,
                    duration = duration,
                    volume = 256

                };
                //in special convert extension change into ts or dv,use concat file input
                if (String.Compare(Path.GetExtension(out_path), ".dv", true) == 0 || String.Compare(Path.GetExtension(out_path), ".ts", true) == 0)
                {
                    // .dv and .ts outputs use FFmpeg's concat protocol with stream copy: inputs
                    // a.ts and b.ts become "concat:a.ts|b.ts".
                    task.in_file = "concat:";
                    foreach (string s in in_file_list)
                    {
                        task.in_file += s + "|";
                    }
                    // Removes the '|' left after the last path.
                    task.in_file = task.in_file.Substring(0, task.in_file.Length - 1);
                    task.out_acname = "copy";
                    task.out_vcname = "copy";
                    task.audio_stream = 0;
                    task.video_stream = 0;
                    task.convert_type = ConvertType.ContactFiles;
                }
                else
                {
                    //construct concat file s
                    String concat_filepath = temp_out_dir + "\\temp.txt";
                    // Other outputs use a list file read by the concat demuxer. It is overwritten
                    // on every call, which is why the method is synchronized.
                    StreamWriter sw = new StreamWriter(concat_filepath, false);
                    foreach (string filename in in_file_list)
                    {
                        // Backslashes are doubled and each single quote becomes '\'' so the quoted
                        // path survives parsing: C:\v\it's.mp4 is written as file
                        // 'C:\\v\\it'\''s.mp4'.
                        sw.WriteLine("file '" + filename.Replace("\\", "\\\\").Replace("'", "'\\''") + "'");
                    }
                    sw.Flush();
                    sw.Close();
                    if (!File.Exists(concat_filepath))
                    {
                        Log.E(String.Format("concat files error:create {0} fail", concat_filepath));
                        return -1;
                    }
                    task.in_file = concat_filepath;
                    task.convert_type = ConvertType.ContactFiles;
                }
                // The concat runs through VideoConvertInit like any other task, and its return
                // value is the method's result.
                task.bmergevideonoconvert = false;
                VideoConvert vc = new VideoConvert();
                vc.ResourceCleanupRegister(task);
                ret = vc.VideoConvertInit(task);
            }
            catch (Exception ex)
            {
                Log.E(ex);
                return -1;
            }
            return ret;
        }
        /// <summary>
        /// Static state shared by the merge progress relays. video_finish selects the phase;
        /// video_audio_ratio is the share of progress given to the audio mux step; used_time
        /// carries elapsed time from the video phase into the mux phase.
        /// </summary>
        static bool video_finish = false;
        static double video_audio_ratio = 0.5;
        static long used_time = 0;
        /// <summary>
        /// Phase one (video encode) maps progress onto the first (1 - ratio) of the bar. Phase two
        /// (mux) maps it onto the rest, so a single handler sees one continuous run.
        /// </summary>
        static void SetContactVideoAndAudio_ConvertProgress(Progress_EventData data, EventArgs e)
        {
            if (data.duration > 0 && data.currentTime >= 0 && merge_progress_event != null && !video_finish)//转化视频时用
            {
                // With ratio 0.5, elapsed 10 and remaining 30, the reported remaining time is (10
                // + 30) / 0.5 - 10 = 70, scaling the video estimate up to cover the whole job.
                merge_progress_event(new Progress_EventData() 
                {
                    currentTime = data.currentTime * (1 - video_audio_ratio), 
                    duration = data.duration, 
                    taskstate = Taskstate.TASK_PROCESS,
                    elapsed_time = data.elapsed_time,
                    remaining_time = (long)((data.elapsed_time + data.remaining_time) / (1 - video_audio_ratio)) - data.elapsed_time
                }, null);
                used_time = data.elapsed_time;
            }
            if (data.duration > 0 && data.currentTime >= 0 && merge_progress_event != null && video_finish)//转化音频时用
            {
                // With ratio 0.25, duration 100 and current 40, the reported position is 40 * 0.25
                // + 100 * 0.75 = 85. Elapsed time adds the video phase's used_time.
                merge_progress_event(new Progress_EventData() 
                {
                    currentTime = data.currentTime * video_audio_ratio + data.duration * (1 - video_audio_ratio), 
                    duration = data.duration, 
                    taskstate = Taskstate.TASK_PROCESS,
                    elapsed_time = used_time + data.elapsed_time,
                    remaining_time = data.remaining_time
                }, null);
            }
        }
        static void SetContactVideoAndAudioNoConvert_ConvertProgress(Progress_EventData data, EventArgs e)
        {
            // Forwards position and duration unchanged while video_finish is false, without
            // elapsed or remaining times.
            if (data.duration > 0 && data.currentTime >= 0 && merge_progress_event != null && !video_finish)//转化视频时用
            {
                merge_progress_event(new Progress_EventData() 
                { 
                    currentTime = data.currentTime, 
                    duration = data.duration, 
                    taskstate = Taskstate.TASK_PROCESS 
                }, null);
            }
        }
        /// <summary>
        /// 为视频文件添加特定音频流
        /// </summary>
        /// <param name="source_task">转化参数</param>
        /// <param name="VideoConvertProgressEvent">进度条</param>
        /// <returns></returns>
        public static int ContactVideoAndAudio(ConvertTask source_task, VideoProgressEventHandler VideoConvertProgressEvent, ref VideoConvert vc, bool bconvert = true)
        {
            #region check convert param
            // Requires a video stream, an external audio path and a positive duration; otherwise
            // -1 is returned without raising any progress event.
            if (source_task == null || source_task.video_stream == -1)
                return -1;
            if (source_task.external_audioinfo == null || String.IsNullOrEmpty(source_task.external_audioinfo.audio_path) || source_task.duration <= 0)
                return -1;
            #endregion
            int ret = 0;
            // Works on a deep copy, so source_task keeps its settings. vc is replaced with each
            // new VideoConvert, so the caller's variable refers to the job currently running.
            ConvertTask task = source_task.DeepClone();
            if (bconvert)
            {
                //若视频并不存在，转换codec或对视频参数进行调整，则先要进行转化
                string[] out_file_parts = task.out_file.Split(new char[] { '.' });
                // The output name must contain a '.'; the text after the last dot is reused as the
                // extension of the temporary video file.
                if (out_file_parts == null || out_file_parts.Length <= 1)
                    return -1;
                string final_out_file = task.out_file == null ? "" : task.out_file;
                Int64 clip_duration = 0;
                String temp_in_file = null;
                String temp_dir = null;
                // When the video itself needs changing, it is first encoded without audio into a
                // temp file. The second job then only muxes that file with the external audio.
                bool bVideoConvert = CommonClass.CheckMergeVideoConvertState(task);
                if (bVideoConvert)
                {
                    string ext = out_file_parts[out_file_parts.Length - 1];
                    temp_dir = Path.Combine(Path.GetDirectoryName(task.out_file), "temp");
                    if (!Directory.Exists(temp_dir))
                        Directory.CreateDirectory(temp_dir);
                    // For an output D:\out\movie.mp4, the temporary file is D:\out\temp\temp.mp4.
                    // The whole temp folder is deleted after the mux.
                    temp_in_file = Path.Combine(temp_dir, "temp." + ext);
                    task.audio_stream = -1;
                    video_finish = false;

                    task.convert_type = ConvertType.Normal;
                    task.out_file = temp_in_file;


                    // Without clips, the whole duration is used. Otherwise the clip durations are
                    // summed, so the progress split follows the length actually encoded.
                    if (task.clip_time_list == null || task.clip_time_list.Count == 0)
                    {
                        clip_duration = task.duration;
                    }
                    else
                    {
                        for (int i = 0; i < task.clip_time_list.Count; i++)
                        {
                            clip_duration += task.clip_time_list[i].clip_duration;
                        }
                    }
                    // The audio share is audio / (clip + audio), capped at 0.5 when the audio is
                    // longer: a 90 s clip with 30 s of audio gives 0.25.
                    if (task.external_audioinfo.duration > clip_duration)
                    {
                        video_audio_ratio = 0.5;
                    }
                    else
                    {
                        video_audio_ratio = (double)task.external_audioinfo.duration / (clip_duration + task.external_audioinfo.duration);
                    }
                    vc = new VideoConvert();
                    merge_progress_event = VideoConvertProgressEvent;
                    vc.VideoConvertProgressEvent += SetContactVideoAndAudio_ConvertProgress;
                    vc.ResourceCleanupRegister(task);
                    ret = vc.VideoConvertInit(task);
                    // Switches the relay to the mux phase. A stopped conversion then reports full
                    // progress and ends with 0, without muxing.
                    video_finish = true;
                    if (vc == null || vc.ConvertState == Taskstate.TASK_STOP)
                    {
                        SetContactVideoAndAudio_ConvertProgress(new Progress_EventData() { duration = 1, currentTime = 1 }, null);
                        return 0;
                    }
                    if (vc == null)
                        return 0;

                }
                else
                {
                    // Without video conversion, the original input is muxed directly. Ratio 1
                    // makes the relay's phase-two mapping pass positions through unchanged.
                    temp_in_file = task.in_file;
                    video_finish = true;
                    video_audio_ratio = 1;
                }
                //extract audio and video from origin video
                task.out_file = final_out_file;
                task.convert_type = ConvertType.ContactVideoandAudio;
                // The mux task is cloned from the task after out_file is restored, so it targets
                // the final output.
                ConvertTask mux_task = task.DeepClone();
                if (mux_task == null)
                    return -1;
                mux_task.convert_type = ConvertType.ContactVideoandAudio;

                // The mux duration is re-read from the file actually muxed, which after encoding
                // is the temp file.
                clip_duration = GetMediaDuration(temp_in_file, false);

                mux_task.duration = clip_duration;
                mux_task.in_file = temp_in_file;
                // Video is stream-copied and audio_stream is set to 0. Clips and subtitles are
                // cleared, since any trimming or burn-in already happened in the first job.
                mux_task.out_vcname = "copy";
                if (mux_task.clip_time_list != null)
                    mux_task.clip_time_list.Clear();
                mux_task.subtitle_stream = -1;
                mux_task.sub_info = null;
                if (mux_task.subList != null)
                {
                    mux_task.subList.Clear();
                    mux_task.subList = null;
                }
                mux_task.audio_stream = 0;//audio
                mux_task.out_file = final_out_file;

                if (bVideoConvert)
                {
                    if (vc == null || vc.ConvertState == Taskstate.TASK_STOP)
                    {
                        SetContactVideoAndAudio_ConvertProgress(new Progress_EventData() { duration = 1, currentTime = 1 }, null);

                        return 0;
                    }
                    if (vc == null)
                        return 0;
                }
                // A fresh VideoConvert runs the mux, attached to the same relay and caller
                // handler.
                vc = new VideoConvert();
                merge_progress_event = VideoConvertProgressEvent;
                vc.VideoConvertProgressEvent += SetContactVideoAndAudio_ConvertProgress;
                vc.ResourceCleanupRegister(mux_task);

                ret = vc.VideoConvertInit(mux_task);


                // Resets the phase flag for the next merge. Directory.Exists is false for a null
                // temp_dir, so nothing is deleted when no temp file was made.
                video_finish = false;
                //delete temp file
                if (Directory.Exists(temp_dir))
                    Directory.Delete(temp_dir, true);
            }
            else
            {
                // With bconvert false, both tracks are copied by the helper below.
                ret = ContactVideoAndAudioNoConvert(task, VideoConvertProgressEvent, ref vc);
            }
            // Sends the final event directly, so VideoConvertProgressEvent must not be null on
            // this path. ret below 0 is reported as TASK_ERROR.
            VideoConvertProgressEvent(new Progress_EventData() { currentTime = 1, duration = 1, taskstate = ret < 0 ? Taskstate.TASK_ERROR : Taskstate.TASK_FINISH, remaining_time = 0, elapsed_time = 0 }, null);
            return ret;
        }

        /// <summary>
        /// Muxes with stream copy for both tracks. The duration is re-read with FFmpeg, clips and
        /// subtitles are removed, and audio_stream is set to 0.
        /// </summary>
        private static int ContactVideoAndAudioNoConvert(ConvertTask task, VideoProgressEventHandler VideoConvertProgressEvent, ref VideoConvert vc)
        {
            task.convert_type = ConvertType.ContactVideoandAudio;
            task.duration = GetMediaDuration(task.in_file, false);

            task.out_vcname = "copy";//video
            task.out_acname = "copy";//audio
            task.volume = 256;
            //cut video
            if (task.clip_time_list != null)
                task.clip_time_list.Clear();
            task.subtitle_stream = -1;
            task.sub_info = null;
            if (task.subList != null)
            {
                task.subList.Clear();
                task.subList = null;
            }
            task.audio_stream = 0;//audio
            vc = new VideoConvert();
            merge_progress_event = VideoConvertProgressEvent;
            // Uses the pass-through relay, which forwards only while video_finish is false.
            vc.VideoConvertProgressEvent += SetContactVideoAndAudioNoConvert_ConvertProgress;
            vc.ResourceCleanupRegister(task);
            return vc.VideoConvertInit(task);
        }

        private static int SetCachePath(string path)
        {
            // Creates the directory if needed. Any exception, such as a null or invalid path, is
            // reported as -1.
            try
            {
                if (!Directory.Exists(path))
                    Directory.CreateDirectory(path);
                return 0;
            }
            catch (Exception)
            {
                return -1;
            }
        }
        /// <summary>
        /// 获取字体缓存路径
        /// </summary>
        /// <param name="path">路径</param>
        public static string GetFontCachePath(string path)
        {
            // Returns the text between <cachedir> and </cachedir> on the first line containing the
            // opening tag. The result is null when no line has the tag or reading fails.
            try
            {
                StreamReader sr = new StreamReader(path);
                String line = "";
                int pos = -1;
                while ((line = sr.ReadLine()) != null)
                {
                    if ((pos = line.IndexOf("<cachedir>")) >= 0)
                    {
                        sr.Close();
                        // Both tags must be on the same line: "  <cachedir>C:\cache</cachedir>"
                        // gives "C:\cache". A missing closing tag makes Substring throw, which is
                        // logged and yields null.
                        line = line.Substring(pos + "<cachedir>".Length);//"<cachedir>".Length=10,
                        pos = line.IndexOf("</cachedir>");
                        line = line.Substring(0, pos);
                        return line;
                    }
                }
                sr.Close();
            }
            catch (Exception ex)
            {
                Log.E(ex);
            }
            return null;
        }
        /// <summary>
        /// 初始化ffmpeg动态库
        /// </summary>
        /// <param name="bsdl">指示是否初始化SDL环境</param>
        /// <returns>
        /// 失败返回负数
        /// </returns>
        public static int InitFFMpegDll(Boolean bsdl = true)
        {
            // Returns 0 at once after a successful earlier run. A failed SDL start leaves
            // InitDllDone false, so the whole registration runs again on the next call.
            if (InitDllDone)
                return 0;
            int ret = 0;
            // Codecs, filters, formats and devices are registered and network support is
            // initialized before any other FFmpeg use, CheckInputMedia included.
            AVCodecDll.avcodec_register_all();
            AVFilterDll.avfilter_register_all();
            AVFormatDll.av_register_all();
            AVDevice.avdevice_register_all();
            AVFormatDll.avformat_network_init();
            CMDUtils.register_exit(null);

            bInitSDL = bsdl;

            if (bsdl)
            {
                // SDL video starts only when bsdl is true. On failure, InitFinish reports
                // TASK_ERROR and SDL's negative code is returned.
                ret = SDL.SDL_Init(SDL.SDL_INIT_VIDEO);
                if (ret < 0)
                {
                    if (InitFinish != null)
                        InitFinish(new Progress_EventData() { taskstate = Taskstate.TASK_ERROR }, null);
                    return ret;
                }
                // System window-manager and user events are ignored and the screen saver is
                // disabled while SDL runs.
                SDL.SDL_EventState(SDL.SDL_EventType.SDL_SYSWMEVENT, 0);
                SDL.SDL_EventState(SDL.SDL_EventType.SDL_USEREVENT, 0);

                SDL.SDL_DisableScreenSaver();
            }
            // Set only after every step has succeeded; CheckInputMedia refuses to work until it is
            // true.
            InitDllDone = true;
            return 0;
        }
        public static int InitFonts()
        {
            int ret = 0;
            // The cache directory comes from etc\fonts\fonts.conf under the application folder. A
            // null result leads to SetCachePath failing, and the code still continues.
            String cache_path = GetFontCachePath(System.Windows.Forms.Application.StartupPath.ToString() + "\\etc\\fonts\\fonts.conf");
            // test.srt is looked up relative to the current working directory, not the application
            // folder. Its absence raises InitFinish with TASK_ERROR and returns -1.
            if (!File.Exists("test.srt"))
            {
                if (InitFinish != null)
                    InitFinish(new Progress_EventData() { taskstate = Taskstate.TASK_ERROR }, null);
                Log.E("InitFonts error:test.srt does not exit!");
                return -1;
            }
            lock (fontcache_lock)
            {
                // Only a missing or empty cache directory triggers the subtitle-filter
                // initialization. Otherwise InitFinish reports TASK_FINISH at once.
                if (!Directory.Exists(cache_path) || Directory.GetFiles(cache_path).Length == 0)
                {
                    SetCachePath(cache_path);
                    IntPtr avfilter_graph = AVFilterDll.avfilter_graph_alloc();
                    SubtitleInfo test_sub = new SubtitleInfo() { subtitles_path = "test.srt" };

                    IntPtr last_filter = IntPtr.Zero;
                    IntPtr filt_asink = IntPtr.Zero;
                    // A buffersink is created as the end point so init_ass_new2 has a filter to
                    // link to. When it fails, the subtitle step is skipped and ret stays negative.
                    ret = AVFilterDll.avfilter_graph_create_filter(ref filt_asink,
                                                AVFilterDll.avfilter_get_by_name("buffersink"),
                                                "ffplay_buffersink", null, IntPtr.Zero, avfilter_graph);
                    if (ret >= 0)
                    {
                        last_filter = filt_asink;
                        ret = AVUtil.init_ass_new2(avfilter_graph, "subtitles", "test.srt", ref test_sub.subtitle_params, ref last_filter, 0, 0, 1);
                    }
                    // The temporary graph is freed whatever the result. Only the state left on
                    // disk is kept.
                    AVFilterDll.avfilter_graph_free(ref avfilter_graph);
                    if (InitFinish != null)
                        InitFinish(new Progress_EventData() { taskstate = (ret >= 0 ? Taskstate.TASK_FINISH : Taskstate.TASK_ERROR) }, null);
                }
                else
                {
                    if (InitFinish != null)
                        InitFinish(new Progress_EventData() { taskstate = Taskstate.TASK_FINISH }, null);
                }
            }

            if (ret < 0)
                Log.E("InitFonts error");
            return ret;
        }
        /// <summary>
        /// 退出ffmpeg动态库
        /// </summary>
        public static void FFMpegQuit()
        {
            // Quits SDL only if InitFFMpegDll started it. Both flags are then cleared so a later
            // InitFFMpegDll call runs the full setup again.
            if (CommonClass.bInitSDL)
            {
                SDL.SDL_Quit();
            }
            InitDllDone = false;
            bInitSDL = false;
        }

        /// <summary>
        /// 获取预估的视频帧数.用于计算secondpass。
        /// </summary>
        /// <param name="task"></param>
        /// <returns></returns>
        public static long GetVideoFrameCount(ConvertTask task)
        {
            // Returns -1 for a non-positive duration or a frame rate within 1e-5 of zero.
            // Otherwise 10,000,000 µs at 29.97 fps gives 299 frames, truncated.
            if (task.duration <= 0 || CommonClass.CompareDouble(task.in_framerate, 0) == 0)
                return -1;
            return (Int64)(task.duration * task.in_framerate / 1000000);
        }
        #region GIF
        #region Image convert to video
        /// <summary>
        /// 设置转化参数
        /// </summary>
        /// <param name="task"></param>
        /// <returns></returns>
        public static int Set3DParam(ConvertTask task)
        {
            // Delegates to info_3D.VideoTo3DParam and treats a null result as failure.
            if (task == null || task.info_3D == null)
            {
                Log.E("Set3DParam error:task or info_3D=null");
                return -1;
            }
            if (task.info_3D != null && task.info_3D.VideoTo3DParam(task) == null)
            {
                Log.E("Set3DParam failed:VideoTo3DParam error");
                return -1;
            }
            return 0;
        }
        /// <summary>
        /// Creates the images_to_video avs.
        /// </summary>
        /// <param name="info">图片转视频信息.</param>
        /// <param name="task">图片转视频task</param>
        /// <returns>0:正常，其它负值则不正常</returns>
        public static int SetParamsForImagesToVideo(InfoImagesToVideo info, ConvertTask task, bool bconvert)
        {
            // Replaces the task input with a generated script and describes it as if probed: one
            // raw video stream at 25 fps sized to the background, plus an optional PCM audio
            // stream.
            if (info == null || task == null)
            {
                Log.E("SetParamsForImagesToVideo params error");
                return -1;
            }
            // The script path becomes the input file. An empty or null result fails the call.
            task.in_file = info.ImagesToVideoAVS(bconvert);
            if (String.IsNullOrEmpty(task.in_file))
            {
                Log.E("create script failed");
                return -1;
            }
            task.video_info = new VideoStreamInfo()
            {
                stream_index = 0,
                language = null,
                codec_name = "rawvideo",
                codec_id = AVCodecID.AV_CODEC_ID_RAWVIDEO
            };
            task.in_reso_h = info.Back_Height;
            task.in_reso_w = info.Back_Width;
            task.in_vcname = "rawvideo";
            task.in_framerate = 25;
            task.video_stream = 0;
            // Stored as invariant-culture text, so the decimal separator is always '.'.
            task.aspect_ratio = ((Double)info.Back_Width / info.Back_Height).ToString(CultureInfo.InvariantCulture);
            // Audio is added as stream 1 only when more than one image is presented and an audio
            // path is set; otherwise the task has no audio stream.
            if (!info.PresentOneImage && !String.IsNullOrEmpty(info.Audio_Path))
            {
                task.audio_stream = 1;
                StreamInfo sinfo = new StreamInfo()
                { stream_index = 1, language = null, codec_name = "pcm_s16le", codec_id = AVCodecID.AV_CODEC_ID_PCM_S16LE };
                task.audioList = new List<StreamInfo>();
                task.audioList.Add(sinfo);
            }
            else
            {
                task.audio_stream = -1;
            }


            // Duration in microseconds is image count times seconds per image: 12 images of 3 s
            // each give 36,000,000.
            task.duration = (info.ListImages.Count * info.DurationPerImage) * 1000000L;

            return 0;
        }
        /// <summary>
        /// Gets the width and height of the image.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="width">The width.</param>
        /// <param name="height">The height.</param>
        /// <returns></returns>
        public static int GetImageSize(String path, ref int width, ref int height)
        {
            // Returns -1 when the path is empty or missing.
            if (String.IsNullOrEmpty(path) || !File.Exists(path))
            {
                Log.E(String.Format("ImageWidthAndHeight {0} error", path));
                return -1;
            }
            // Reads Width and Height from the Image section and falls back to the Video section,
            // so both still pictures and video files work.
            MediaInfo mi = new MediaInfo();
            mi.Open(path);

            string size_text = mi.Get(StreamKind.Image, 0, "Width");
            if (String.IsNullOrEmpty(size_text))
                size_text = mi.Get(StreamKind.Video, 0, "Width");

            if (!int.TryParse(size_text, NumberStyles.Number, CultureInfo.InvariantCulture, out width))
            {
                Log.E(String.Format("ImageWidthAndHeight {0} width error", path));
                mi.Close();
                return -1;
            }
            // Each dimension is capped on its own, without keeping the aspect ratio: 4000x3000
            // becomes 1920x1080.
            if (width > 1920)
                width = 1920;
            size_text = mi.Get(StreamKind.Image, 0, "Height");
            if (String.IsNullOrEmpty(size_text))
                size_text = mi.Get(StreamKind.Video, 0, "Height");
            // MediaInfo is closed before the height is parsed, so a parse failure here has no
            // handle left to release.
            mi.Close();
            if (!int.TryParse(size_text, NumberStyles.Number, CultureInfo.InvariantCulture, out height))
            {
                Log.E(String.Format("ImageWidthAndHeight {0} height error", path));
                return -1;
            }
            if (height > 1080)
                height = 1080;
            return 0;
        }
        //set  text cmd param of video watermark text info
        internal static String SetDrawTextCMD(List<VFDrawText> list_texts)
        {
            // Writes a timed command script that re-initializes drawtext for each text. It returns
            // the script path, or null when no line was written or an error occurred.
            String temp_cmd_path = null;
            StreamWriter sw = null;
            String cmd_line = null;
            String text = null;
            try
            {
                String cmd_dir = Path.Combine(Path.GetTempPath(), @"Zenvitor\Video Converter Studio");
                if (!Directory.Exists(cmd_dir))
                    Directory.CreateDirectory(cmd_dir);
                // Fixed file in the shared temp subfolder, overwritten on every call.
                temp_cmd_path = cmd_dir + @"\temp.cmd";

                // UTF-8 without a byte-order mark, so the first command line starts with plain
                // text.
                sw = new StreamWriter(temp_cmd_path, false, new System.Text.UTF8Encoding(false));

                foreach (VFDrawText draw_text in list_texts)
                {
                    if (draw_text != null)
                    {
                        text = draw_text.GetDrawText();
                        if (!String.IsNullOrEmpty(text))
                        {
                            // An end time after the start gives an interval: start 1.5 and end 4
                            // write "1.5-4 [enter] drawtext reinit '<text>'," followed by a
                            // [leave] line that empties the text.
                            if (CommonClass.CompareDouble(draw_text.EndTime, draw_text.StartTime) > 0)
                            {
                                cmd_line = String.Format("{0}-{1} [enter] drawtext reinit '{2}',", draw_text.StartTime, draw_text.EndTime
                                    , text);
                                sw.WriteLine(cmd_line);
                                cmd_line = String.Format("        [leave] drawtext reinit 'text=';");
                                sw.WriteLine(cmd_line);
                            }
                            else if (CommonClass.CompareDouble(draw_text.EndTime, 0) == 0)
                            {
                                // An end time of zero writes a single [enter] command at the start
                                // time, so the text stays until a later command replaces it. Other
                                // texts are skipped.
                                cmd_line = String.Format("{0} [enter] drawtext reinit '{1}';", draw_text.StartTime
                                    , text);
                                sw.WriteLine(cmd_line);
                            }
                        }
                    }
                }
                // cmd_line is set only when a line is written, so null here means the file holds
                // no commands and is not returned.
                if (cmd_line == null)
                {
                    temp_cmd_path = null;
                }
            }
            catch (Exception ex)
            {
                Log.E(ex);
                temp_cmd_path = null;
            }
            finally
            {
                // The writer is flushed and closed on every path, including after an exception.
                if (sw != null)
                {
                    sw.Flush();
                    sw.Close();
                }
            }
            return temp_cmd_path;
        }

        #endregion
        #region get information from mediainfo dll
        /// <summary>
        /// Gets the output video info.
        /// </summary>
        /// <param name="outfileinfo">The outfileinfo.</param>
        /// <param name="baudio">
        /// true:纯音频输出
        /// </param>
        /// <returns></returns>
        public static int GetOutputVideoInfo(OutputMediaFileInfo outfileinfo, bool baudio)
        {
            // Checks and completes an output description in place, returning -1 for invalid input.
            // Duration must be positive, and for video output width, height and frame rate must be
            // positive too.
            if (outfileinfo == null)
            {
                Log.E("GetOutputVideoInfo error:outfileinfo = null");
                return -1;
            }
            if (outfileinfo.Duration <= 0)
            {
                Log.E("GetOutputVideoInfo error:Duration={0}", outfileinfo.Duration);
                return -1;
            }
            if (!baudio)//判断是否为只音频输出
            {
                if (outfileinfo.Width <= 0 || outfileinfo.Height <= 0 || outfileinfo.Framerate <= 0)
                {
                    Log.E("GetOutputVideoInfo error:Width={0},Height={1},Framerata={2}", outfileinfo.Width, outfileinfo.Height, outfileinfo.Framerate);
                    return -1;
                }
            }

            /*******second:setting the bitrate********/
            if (baudio)
            {
                /*****set audio bitrate*******/
                if (outfileinfo.Audio_bitrate == 0)
                    outfileinfo.Audio_bitrate = outfileinfo.Recommended_AudioBitrate;
                // For audio-only output, a zero audio bitrate takes the recommended value, and
                // every video field is zeroed.
                outfileinfo.Video_bitrate = 0;
                outfileinfo.Width = 0;
                outfileinfo.Height = 0;
                outfileinfo.Framerate = 0;
            }
            /*****set video bitrate*****/
            if (!baudio && outfileinfo.Video_bitrate == 0)
                outfileinfo.Video_bitrate = outfileinfo.Recommended_VideoBitrate;
            return 0;
        }




        /// <summary>
        /// info.SetGifParams fills a new task, and its negative result is returned unchanged. vc
        /// must be a live VideoConvert, since it is used without a null check.
        /// </summary>
        public static int VideoToGIF(InfoVideoToGIF info, VideoConvert vc)
        {
            int ret = 0;
            if (info == null)
            {
                Log.E("VideoToGIF error:info=null");
                return -1;
            }
            ConvertTask task = new ConvertTask();

            ret = info.SetGifParams(task);
            if (ret < 0)
                return ret;
            vc.ResourceCleanupRegister(task);


            ret = vc.VideoConvertInit(task);
            if (ret < 0)
                Log.E("VideoToGIF error:source= " + info.Video_path);
            return ret;
        }
        /// <summary>
        /// 创建avisynth脚本，读取VOB文件
        /// </summary>
        /// <param name="vob_path">vob文件路径</param>
        /// <param name="audio_stream_index">音频通道号,audio通道号从0开始，小于0表示忽略音频通道</param>
        /// <param name="video_stream_index">Video通道号,video通道号从0开始，小于0表示忽略Video通道</param>
        /// <returns></returns>
        public static String CreateVobAvs(String vob_path, Int32 audio_stream_index, Int32 video_stream_index)
        {
            // Builds an Avisynth script reading the given streams and returns its path. It returns
            // null when the file is missing or both indexes are negative.
            if (!File.Exists(vob_path))
            {
                Log.E(vob_path + " doesn't exist");
                return null;
            }
            if (audio_stream_index < 0 && video_stream_index < 0)
            {
                Log.E(vob_path + " doesn't contain any video or audio stream");
                return null;
            }
            System.Text.StringBuilder sb = new StringBuilder();
            // The source plugin is loaded from avs\plugins under the application folder. The
            // memory limit line follows it.
            sb.AppendFormat("LoadPlugin(\"{0}{1}\")", System.Windows.Forms.Application.StartupPath, "\\avs\\plugins\\LSMASHSource.dll");
            sb.AppendLine();
            sb.AppendLine("SetMemoryMax(100)");
            if (video_stream_index >= 0)
            {
                sb.AppendLine("try{");
                // Each source first tries a 1-based track number, then a 0-based stream index:
                // stream 0 becomes track=1 or stream_index=0. Video is forced to 25 fps in YV12.
                sb.AppendFormat("v1=LSMASHVideoSource(source=\"{0}\",track={1},threads=0,fpsnum=25,fpsden=1,format=\"YV12\")", vob_path, video_stream_index + 1);
                sb.AppendLine("}catch(err_msg){");
                sb.AppendFormat("v1=LWLibavVideoSource(source=\"{0}\",stream_index={1},threads=0,cache=True,fpsnum=25,fpsden=1,format=\"YV12\")", vob_path, video_stream_index);
                sb.AppendLine("}");
            }
            if (audio_stream_index >= 0)
            {
                sb.AppendLine("try{");
                // Audio is forced to stereo at 44100 Hz in both the primary and fallback source
                // calls.
                sb.AppendFormat("a1=LSMASHAudioSource(source=\"{0}\",track={1},layout=\"stereo\",rate=44100)", vob_path, audio_stream_index + 1);
                sb.AppendLine("}catch(err_msg){");
                sb.AppendFormat("a1=LWLibavAudioSource(source=\"{0}\",stream_index={1},cache=True,layout=\"stereo\",rate=44100)", vob_path, audio_stream_index);
                sb.AppendLine("}");
            }
            // The script's last expression is its output: video and audio joined with AudioDubEx,
            // or the single clip when only one was requested.
            if (video_stream_index >= 0 && audio_stream_index >= 0)
            {
                sb.Append("AudioDubEx(v1,a1)");
            }
            else if (video_stream_index >= 0)//only video
            {
                sb.Append("v1");
            }
            else if (audio_stream_index >= 0)//only audio
            {
                sb.Append("a1");
            }
            String cmd_dir = Path.Combine(Path.GetTempPath(), @"Zenvitor\Video Converter Studio");
            if (!Directory.Exists(cmd_dir))
                Directory.CreateDirectory(cmd_dir);
            String temp_cmd_path = cmd_dir + @"\vob.avs";

            // Written in the system default ANSI encoding to a fixed vob.avs in the shared temp
            // subfolder, overwriting any earlier script.
            File.WriteAllText(temp_cmd_path, sb.ToString(), System.Text.Encoding.Default);

            return temp_cmd_path;
        }
        /// <summary>
        /// Rewrites a path on a mapped network drive into its UNC form. Any other path, or a failed
        /// lookup, is returned unchanged.
        /// </summary>
        public static string GetUNCPath(string originalPath)
        {

            StringBuilder sb = new StringBuilder(512);
            int size = sb.Capacity;

            // look for the {LETTER}: combination ...
            if (originalPath.Length > 2 && originalPath[1] == ':')
            {
                // don't use char.IsLetter here - as that can be misleading
                // the only valid drive letters are a-z && A-Z.
                char c = originalPath[0];
                // Only ASCII letters count as drive letters. A path of exactly two characters such
                // as "Z:" fails the length test and is returned as given.
                if ((c >= 'a' && c <= 'z') || (c >= 'A' && c <= 'Z'))
                {
                    // With Z: mapped to \\host\share, the lookup yields that remote name. A local
                    // or unmapped drive returns a non-zero code and falls through.
                    int error = WNetGetConnection(originalPath.Substring(0, 2),
                        sb, ref size);
                    if (error == 0)
                    {
                        DirectoryInfo dir = new DirectoryInfo(originalPath);

                        // The remainder after the drive root is appended: "Z:\dir\a.mp4" becomes
                        // "\\host\share\dir\a.mp4". TrimEnd strips trailing whitespace from the
                        // remote name.
                        string path = Path.GetFullPath(originalPath)
                            .Substring(Path.GetPathRoot(originalPath).Length);
                        return Path.Combine(sb.ToString().TrimEnd(), path);
                    }
                }
            }

            return originalPath;
        }
        #endregion
        #endregion
        #endregion
    }
}
