/*
 * Turns one set of media settings into argument lists for ffmpeg.exe, which converts, and
 * ffplay.exe, which previews. A caller fills in probed input facts such as stream ids, sizes,
 * rates and durations, plus the requested output settings, then calls GetCmdargv or
 * GetPlayCmdargv. GetCmdargv picks a builder by convert_type. The main builder runs SetTaskTimes
 * for the -i inputs, then SetTaskComplexFilter once per input for the filter graph, then stream
 * mapping, then SetCommonParams for codec, rate and size options, and the output path goes last.
 * Building changes the task itself: stream ids, qscale, pix_format, output size, audio defaults,
 * crop size and subtitle state, so a second call starts from the changed values.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Drawing;
using System.IO;
using Zenvitor.Infrastructure.Extension;
using Zenvitor.Infrastructure.Utility;

namespace Zenvitor.Media.FFMpeg
{
    [Serializable]
    public class ConvertTask
    {
        /// <summary>
        /// 是否带转换
        /// </summary>
        public  bool bmergevideonoconvert = false;

        /// <summary>
        /// 输入文件的路径,全名
        /// </summary>
        private String _in_file;
      
        /// <summary>
        /// 输出文件的路径,全名
        /// </summary>
        private String _out_file;

        /// <summary>
        /// 线程数(直接指定数量或设置为auto)
        /// </summary>
        private string _threads = "auto";

        /// <summary>
        /// 输入文件名,没有后缀名
        /// </summary>
        private String _in_fname;

        /// <summary>
        /// 输出文件名,没有后缀名
        /// </summary>
        private String _out_fname;

        /// <summary>
        /// 输入文件视频解码器名
        /// </summary>
        private String _in_vcname;
        /// <summary>
        /// 输出文件视频编码器名
        /// </summary>
        private String _out_vcname;

        /// <summary>
        /// 高画质
        /// </summary>
        private bool _highquality;

        /// <summary>
        /// 合并视频+视频
        /// </summary>
        public bool bConvert_Video_Merge = false;

        /// <summary>
        /// 合并视频+音频
        /// </summary>
        public bool bConvert_Audio_Merge = false;

        /// <summary>
        /// 默认转换
        /// </summary>
        public bool bConvert = false;

        /// <summary>
        /// Written as the -profile:v value, and only when the video encoder is libx264;
        /// _h264_profile_level goes with it as the -level value.
        /// </summary>
        private string _h264_profile = "baseline";

        private string _h264_profile_level = "3";

        /// <summary>
        /// 输入视频码率
        /// </summary>
        private int _in_vbitrate;

        /// <summary>
        /// 输出视频码率
        /// </summary>
        private int _out_vbitrate = 800000;

        /// <summary>
        /// 输入视频帧率
        /// </summary>
        private double _in_framerate;

        internal bool VFR = false;

        /// <summary>
        /// 输入视频宽高比
        /// </summary>
        private double _in_display_aspect_ratio;


        /// <summary>
        /// 输出视频帧率
        /// </summary>
        private double _out_framerate;

        /// <summary>
        /// 输入视频宽度
        /// </summary>
        private int _reso_w;

        /// <summary>
        /// 输入视频高度
        /// </summary>
        private int _reso_h;

        /// <summary>
        /// 输出视频宽度
        /// </summary>
        private int _out_reso_w;
        /// <summary>
        /// Output width as the builders read it. While nothing nonzero is stored the getter returns
        /// the input width, so 0 means keep the source width: with _out_reso_w 0 and in_reso_w 1280
        /// it yields 1280.
        /// </summary>
        public int out_reso_w
        {
            get
            {
                // With an encoder named that is not libxvid, mpeg4, libx264 or libvpx, a stored
                // width above 1920 is lowered to 1920. The getter writes the lowered value back,
                // so reading the property can change the field.
                if (_out_reso_w > 1920 && !String.IsNullOrEmpty(_out_vcname) && String.Compare(_out_vcname, "libxvid") != 0 && String.Compare(_out_vcname, "mpeg4") != 0 &&
                    String.Compare(_out_vcname, "libx264") != 0 && String.Compare(_out_vcname, "libvpx") != 0)
                {
                    _out_reso_w = 1920;
                }
                if (_out_reso_w == 0)
                {
                    return _reso_w;
                }
                return _out_reso_w;
            }
            set
            {
                if (value > 1920 && !String.IsNullOrEmpty(_out_vcname) && String.Compare(_out_vcname, "libxvid") != 0 && String.Compare(_out_vcname, "mpeg4") != 0 &&
                    String.Compare(_out_vcname, "libx264") != 0 && String.Compare(_out_vcname, "libvpx") != 0)
                {
                    _out_reso_w = 1920;
                }
                // Odd widths are rounded down to even, e.g. 1281 is stored as 1280;
                // SetCommonParams picks yuv420p for most encoders, and 4:2:0 chroma is sampled at
                // half the width.
                _out_reso_w = value % 2 == 0 ? value : value - 1;
            }
        }

        /// <summary>
        /// 输出视频高度
        /// </summary>
        private int _out_reso_h;
        /// <summary>
        /// Output height with the same rules as out_reso_w, but the cap is 1080 and h263 joins the
        /// encoders that keep larger heights.
        /// </summary>
        public int out_reso_h
        {
            get
            {
                if (_out_reso_h > 1080 && !String.IsNullOrEmpty(_out_vcname) && String.Compare(_out_vcname, "libxvid") != 0 && String.Compare(_out_vcname, "mpeg4") != 0 &&
                    String.Compare(_out_vcname, "libx264") != 0 && String.Compare(_out_vcname, "libvpx") != 0 && String.Compare(_out_vcname, "h263") != 0)
                {
                    _out_reso_h = 1080;
                }
                // Zero means no height was requested, e.g. _out_reso_h 0 with in_reso_h 720 reads
                // as 720.
                if (_out_reso_h == 0)
                {
                    return _reso_h;
                }
                return _out_reso_h;
            }
            set
            {
                if (value > 1080 && !String.IsNullOrEmpty(_out_vcname) && String.Compare(_out_vcname, "libxvid") != 0 && String.Compare(_out_vcname, "mpeg4") != 0 &&
                    String.Compare(_out_vcname, "libx264") != 0 && String.Compare(_out_vcname, "libvpx") != 0 && String.Compare(_out_vcname, "h263") != 0)
                {
                    _out_reso_h = 1080;
                }
                // Heights are kept even like widths: 721 is stored as 720.
                _out_reso_h = value % 2 == 0 ? value : value - 1;
            }
        }

        /// <summary>
        /// 输入文件音频解码器名
        /// </summary>
        private String _in_acname;

        /// <summary>
        /// 输出文件音频编码器名
        /// </summary>
        private String _out_acname;

        /// <summary>
        /// 输入音频码率
        /// </summary>
        private int _in_abitrate;

        /// <summary>
        /// 输出音频码率
        /// </summary>
        private int _out_abitrate = 128000;

        /// <summary>
        /// 输入音频采样率
        /// </summary>
        private int _in_samplerate;

        /// <summary>
        /// 输出音频采样率
        /// </summary>
        private int _out_samplerate = 44100;

        /// <summary>
        /// 输入音频声道
        /// </summary>
        private string _in_channel_layout;

        /// <summary>
        /// 输出音频声道
        /// </summary>
        private string _out_channel_layout;

        /// <summary>
        /// 解码后输出帧格式
        /// </summary>
        private string _pix_format;

        /// <summary>
        /// 输入文件视频总时长
        /// </summary>
        private long _duration;

        /// <summary>
        /// 输入文件总码率
        /// </summary>
        private long _bitrate;

        /// <summary>
        /// 剪辑时长列表
        /// </summary>
        private List<ClipTime> _clip_time_list;

        /// <summary>
        /// 裁减区域
        /// </summary>
        private Rectangle _crop_rect;

        /// <summary>
        /// 饱和度
        /// </summary>
        private int _saturation;

        /// <summary>
        /// 亮度
        /// </summary>
        private int _brightness;

        /// <summary>
        /// 对比度
        /// </summary>
        private int _contrast;

        /// <summary>
        /// 音量大小
        /// </summary>
        private int _volume = 100;

        /// <summary>
        /// 音频转换器
        /// </summary>
        private bool _audio_par_change;

        /// <summary>
        /// 强制宽高比
        /// </summary>
        private string _aspect_ratio;

        /// <summary>
        /// 屏幕显示比例
        /// </summary>
        private string _display_aspect_ratio;

        /// <summary>
        /// 旋转
        /// </summary>
        private int _transpose = -1;

        /// <summary>
        /// 水平镜像
        /// </summary>
        private bool _hflip;

        /// <summary>
        /// 垂直镜像
        /// </summary>
        private bool _vflip;

        /// <summary>
        /// Remembers which subtitle_stream the current sub_temp_path was extracted for, so an
        /// embedded text subtitle is extracted again only when subtitle_stream changes. It is reset
        /// to -1 whenever an external subtitle file is prepared, which forces a fresh extraction
        /// the next time an embedded one is chosen.
        /// </summary>
        internal int last_stream = -1;

        /// <summary>
        /// Path of the temporary file from SubtitleInfo.GetTem_embeddedsubtitle for the current
        /// embedded text subtitle; when it is null after an extraction attempt, sub_info is
        /// cleared.
        /// </summary>
        internal string sub_temp_path = null;

        /// <summary>
        /// 字幕对象
        /// </summary>
        private SubtitleInfo _sub_info;

        /// <summary>
        /// 文本水印
        /// </summary>
        private List<VFDrawText> _list_water_text;

        /// <summary>
        /// 图片水印文件路径
        /// </summary>
        private string _warter_img_path;

        /// <summary>
        /// 水印位置及大小
        /// </summary>
        private Rectangle _water_rect = new Rectangle(0, 0, 1, 1);

        /// <summary>
        /// pts机率
        /// </summary>
        private double _pts_rate = 1.0;

        /// <summary>
        /// 视频流ID
        /// </summary>
        private int _video_stream = -1;

        /// <summary>
        /// 音频流ID
        /// </summary>
        private int _audio_stream = -1;

        /// <summary>
        /// 音频视频延时
        /// </summary>
        private long _adelay;

        /// <summary>
        /// Quality scale read by SetCommonParams. When a real encoder is named, normal quality
        /// replaces any value other than -1 with 3, and high quality replaces it with 10 for
        /// libtheora or 0.01 for others. A negative value turns off the crf, qmin/qmax and -qscale
        /// options and lets -b:v carry out_vbitrate instead.
        /// </summary>
        private double _qscale = 6;

        /// <summary>
        /// 内嵌字幕流
        /// </summary>
        private int _subtitle_stream = -1;

        /// <summary>
        /// Embedded subtitle streams of the input. SubtitleInfo.ISImageSubtitle returns a position
        /// in this list, which is then used both to index it and as the subtitle number in filter
        /// labels such as [0:s:N].
        /// </summary>
        private List<StreamInfo> _subList;
        public List<StreamInfo> subList
        {
            get { return _subList; }
            set { _subList = value; }
        }

        /// <summary>
        /// Audio streams of the input. The entry whose stream_index equals audio_stream supplies
        /// its index, the position among audio streams, which the builders put into specifiers like
        /// 0:a:N.
        /// </summary>
        private List<StreamInfo> _audioList;
        public List<StreamInfo> audioList
        {
            get { return _audioList; }
            set { _audioList = value; }
        }

        /// <summary>
        /// Separate audio file merged with the video by SetExternalAudioParam; GetPlayCmdargv also
        /// uses it for a merged preview when no input audio stream is selected.
        /// </summary>
        private ExternalAudioInfo _external_audioinfo;
        public ExternalAudioInfo external_audioinfo
        {
            get { return _external_audioinfo; }
            set { _external_audioinfo = value; }
        }

        private VideoStreamInfo _video_info;
        public VideoStreamInfo video_info
        {
            get { return _video_info; }
            set { _video_info = value; }
        }

        private bool _change;
        /// <summary>
        /// 更改设置
        /// </summary>
        public bool change
        {
            get { return _change; }
            set { _change = value; }
        }

        /// <summary>
        /// Chooses which streams the output must have. In SetConvertParam, Audio drops the video
        /// stream and Video drops the audio stream before anything else runs, and a required stream
        /// the input lacks is replaced by generated black video or silence.
        /// </summary>
        ConcatType _concat_type = ConcatType.none;

        public ConcatType concat_type
        {
            get { return _concat_type; }
            set { _concat_type = value; }
        }

        /// <summary>
        /// Selects the argument builder in GetCmdargv; Normal and VideotoGIF share SetConvertParam.
        /// </summary>
        public ConvertType convert_type = ConvertType.Normal;

        /// <summary>
        /// 3D转换对象
        /// </summary>
        private Info3D _info_3D;
        /// <summary>
        /// Source of the 3D filter. Convert3D requires it, and in preview a non-null value puts its
        /// filter first in the -vf chain.
        /// </summary>
        public Info3D info_3D
        {
            get { return _info_3D; }
            set { _info_3D = value; }
        }

        private InfoImagesToVideo _info_ImagesToVideo;
        public InfoImagesToVideo info_ImagesToVideo
        {
            get { return _info_ImagesToVideo; }
            set { _info_ImagesToVideo = value; }
        }

        /// <summary>
        /// 是否转换成vob
        /// </summary>
        public bool bvob;

        /// <summary>
        /// Sets only the input path; every other setting keeps its field default, such as 800000
        /// bit/s video, 128000 bit/s audio, 44100 Hz and thread count "auto".
        /// </summary>
        public ConvertTask(String media_path)
        {
            _in_file = media_path;
        }

        /// <summary>
        /// Leaves in_file null, so it must be assigned before any command is built.
        /// </summary>
        public ConvertTask()
        {
        }
        #region 访问器
        public String in_file
        {
            get { return _in_file; }
            set { _in_file = value; }
        }

        public String out_file
        {
            get { return _out_file; }
            set { _out_file = value; }
        }
        public string Threads
        {
            get { return _threads; }
            set { _threads = value; }
        }

        public String in_fname
        {
            get { return _in_fname; }
            set { _in_fname = value; }
        }
        public String out_fname
        {
            get { return _out_fname; }
            set { _out_fname = value; }
        }

        public String in_vcname
        {
            get { return _in_vcname; }
            set { _in_vcname = value; }
        }

        public String out_vcname
        {
            get { return _out_vcname; }
            set { _out_vcname = value; }
        }

        public bool highquality
        {
            get { return _highquality; }
            set { _highquality = value; }
        }

        public string h264_profile
        {
            get { return _h264_profile; }
            set { _h264_profile = value; }
        }

        public string h264_profile_level
        {
            get { return _h264_profile_level; }
            set { _h264_profile_level = value; }
        }

        public int in_vbitrate
        {
            get { return _in_vbitrate; }
            set { _in_vbitrate = value; }
        }

        public int out_vbitrate
        {
            get { return _out_vbitrate; }
            set { _out_vbitrate = value; }
        }

        public double in_framerate
        {
            get { return _in_framerate; }
            set { _in_framerate = value; }
        }

        public double in_display_aspect_ratio
        {
            get
            {
                return _in_display_aspect_ratio;
            }
            set { _in_display_aspect_ratio = value; }
        }

        /// <summary>
        /// Output frame rate. 0 means SetCommonParams writes no -r, and the black-video generator
        /// then falls back to in_framerate and then to 25.
        /// </summary>
        public double out_framerate
        {
            get { return _out_framerate; }
            set
            {
                // Rates above 60 are not clamped but replaced by 25, e.g. setting 120 stores 25,
                // while 60 itself is kept.
                if (value > 60d)
                {
                    _out_framerate = 25d;
                }
                else
                {
                    _out_framerate = value;
                }
            }
        }

        /// <summary>
        /// Probed source width. out_reso_w falls back to it, and the aspect-ratio code compares
        /// crop and scale sizes against it.
        /// </summary>
        public int in_reso_w
        {
            get { return _reso_w; }
            set { _reso_w = value; }
        }

        public int in_reso_h
        {
            get { return _reso_h; }
            set { _reso_h = value; }
        }

        public String in_acname
        {
            get { return _in_acname; }
            set { _in_acname = value; }
        }


        public String out_acname
        {
            get { return _out_acname; }
            set { _out_acname = value; }
        }

        public int in_abitrate
        {
            get { return _in_abitrate; }
            set { _in_abitrate = value; }
        }

        public int out_abitrate
        {
            get { return _out_abitrate; }
            set { _out_abitrate = value; }
        }

        public int in_samplerate
        {
            get { return _in_samplerate; }
            set { _in_samplerate = value; }
        }

        public int out_samplerate
        {
            get { return _out_samplerate; }
            set { _out_samplerate = value; }
        }

        public string in_channel_layout
        {
            get { return _in_channel_layout; }
            set { _in_channel_layout = value; }
        }

        public string out_channel_layout
        {
            get { return _out_channel_layout; }
            set { _out_channel_layout = value; }
        }

        public string pix_format
        {
            get { return _pix_format; }
            set { _pix_format = value; }
        }

        /// <summary>
        /// Source length. The trim filters treat it as microseconds by dividing by 1,000,000, and
        /// SetConvertParam uses it as the output length when there are no clips.
        /// </summary>
        public long duration
        {
            get { return _duration; }
            set { _duration = value; }
        }

        public long bitrate
        {
            get { return _bitrate; }
            set { _bitrate = value; }
        }

        /// <summary>
        /// Clip ranges cut from the input. Each entry becomes a separate -i of the same file with
        /// its own -ss and -t, and SetConvertParam joins those inputs with the concat filter in
        /// list order.
        /// </summary>
        public List<ClipTime> clip_time_list
        {
            get { return _clip_time_list; }
            set { _clip_time_list = value; }
        }

        /// <summary>
        /// Area to keep from each frame. Cropping applies only when both Width and Height are
        /// nonzero, and odd sizes are trimmed to even on the task itself when filters are built.
        /// </summary>
        public Rectangle crop_rect
        {
            get { return _crop_rect; }
            set { _crop_rect = value; }
        }

        /// <summary>
        /// Saturation in percent around 0. For eq2, -50 maps to 0.5 and +50 to 2.0, so negative
        /// values scale toward 0 and +100 reaches 3.
        /// </summary>
        public int saturation
        {
            get { return _saturation; }
            set { _saturation = value; }
        }

        /// <summary>
        /// Brightness offset, divided by 100 for eq2, so 10 gives 0.1.
        /// </summary>
        public int brightness
        {
            get { return _brightness; }
            set { _brightness = value; }
        }

        /// <summary>
        /// Contrast, turned into the eq2 factor contrast/100+1, so 20 gives 1.2.
        /// </summary>
        public int contrast
        {
            get { return _contrast; }
            set { _contrast = value; }
        }

        /// <summary>
        /// Volume in percent: 100 adds no filter, 150 gives volume=1.5 and 50 gives volume=0.5.
        /// </summary>
        public int volume
        {
            get { return _volume; }
            set { _volume = value; }
        }

        public bool audio_par_change
        {
            get { return _audio_par_change; }
            set { _audio_par_change = value; }
        }

        /// <summary>
        /// Forced aspect ratio as text, parsed as a plain number with the invariant culture:
        /// "1.7778" works, while "16:9" fails to parse, is logged and falls back to the source
        /// ratio.
        /// </summary>
        public string aspect_ratio
        {
            get { return _aspect_ratio; }
            set { _aspect_ratio = value; }
        }
        /// <summary>
        /// Written by the filter builders as out_reso_w / out_reso_h in invariant text; in preview
        /// a non-empty value adds a setdar filter.
        /// </summary>
        public string display_aspect_ratio
        {
            get { return _display_aspect_ratio; }
            set { _display_aspect_ratio = value; }
        }

        /// <summary>
        /// Quarter turns. -1, the default, or any value outside 0..3 adds no rotation; 1 and 3 swap
        /// output width and height and invert the aspect ratio used for fitting.
        /// </summary>
        public int transpose
        {
            get { return _transpose; }
            set { _transpose = value; }
        }

        public bool hflip
        {
            get
            {
                return _hflip;
            }
            set
            {
                _hflip = value;
            }
        }

        public bool vflip
        {
            get { return _vflip; }
            set { _vflip = value; }
        }
        public SubtitleInfo sub_info
        {
            get { return _sub_info; }
            set { _sub_info = value; }
        }

        public List<VFDrawText> list_water_text
        {
            get { return _list_water_text; }
            set { _list_water_text = value; }
        }

        public String warter_img_path
        {
            get { return _warter_img_path; }
            set { _warter_img_path = value; }
        }

        public Rectangle Water_rect
        {
            get { return _water_rect; }
            set { _water_rect = value; }
        }

        /// <summary>
        /// Playback speed factor, passed through EnsureRange with bounds 0.5 and 2.0. Video gets
        /// setpts with 1/pts_rate, so 2.0 gives setpts=0.5*PTS. Audio gets asetrate with
        /// in_samplerate times pts_rate, so 44100 becomes 88200.
        /// </summary>
        public double pts_rate
        {
            get { return _pts_rate; }
            set { _pts_rate = value.EnsureRange(0.5, 2.0); }
        }

        public int video_stream
        {
            get { return _video_stream; }
            set { _video_stream = value; }
        }

        public int audio_stream
        {
            get { return _audio_stream; }
            set { _audio_stream = value; }
        }

        /// <summary>
        /// Audio-to-video offset in the same microsecond units as duration. In conversion its sign
        /// decides whether the start of the video or the start of the audio is trimmed; in preview
        /// it shifts the audio timestamps.
        /// </summary>
        public long adelay
        {
            get { return _adelay; }
            set { _adelay = value; }
        }

        public double qscale
        {
            get { return _qscale; }
            set { _qscale = value; }
        }

        /// <summary>
        /// Position of the chosen embedded subtitle in the input, or -1 for none. -1 together with
        /// no external subtitle file makes the converters add -sn.
        /// </summary>
        public int subtitle_stream
        {
            get { return _subtitle_stream; }
            set { _subtitle_stream = value; }
        }

        #endregion

        
        #region 方法实现


        /// <summary>
        /// Returns the ffmpeg arguments with the program name first and out_file last, or null when
        /// the 3D or convert builder reports failure. A convert_type matched by no branch yields
        /// only those two entries.
        /// </summary>
        internal List<string> GetCmdargv()
        {
            List<string> cmdargv = new List<string>();
            //路径
            string s_param = "ffmpeg.exe";
            cmdargv.Add(s_param);

            // For a capture, the seek, duration and input options come first, so the options from
            // SetCaptureParams follow every -i and act on the output.
            if (this.convert_type == ConvertType.CaptureImage)
            {
                //任务时间参数
                SetTaskTimes(cmdargv);

                SetCaptureParams(cmdargv);
            }
            else if (this.convert_type == ConvertType.ExtracSubtitle)
            {
                SetExtractSubtitleParam(this, cmdargv);
            }
            else if (this.convert_type == ConvertType.ContactFiles)
            {
                SetContactFilesParam(this, cmdargv);
            }
            else if (this.convert_type == ConvertType.ContactVideoandAudio)
            {
                SetExternalAudioParam(this, cmdargv);
            }
            else if (this.convert_type == ConvertType.Convert3D)
            {
                if (Set3DParam(this, cmdargv) < 0)
                {
                    return null;
                }
            }
            else if (this.convert_type == ConvertType.Normal || this.convert_type == ConvertType.VideotoGIF)
            {
                if (SetConvertParam(this, cmdargv) < 0)
                {
                    return null;
                }
            }

            // The output path goes last because ffmpeg treats a trailing argument that is not an
            // option value as the output file, and every output option above applies to it.
            cmdargv.Add(_out_file);
            return cmdargv;
        }

        /// <summary>
        /// 提取外挂字幕
        /// </summary>
        /// <param name="task"></param>
        /// <param name="cmdargv"></param>
        private void SetExtractSubtitleParam(ConvertTask task, List<string> cmdargv)
        {
            // Selects one subtitle stream by its position among subtitle streams, e.g.
            // subtitle_stream 1 gives -map 0:s:1. No codec is given, so ffmpeg picks one for the
            // output file's format.
            string s_param = null;
            //输出输入文件
            s_param = "-i";
            cmdargv.Add(s_param);
            s_param = task.in_file;
            cmdargv.Add(s_param);
            s_param = "-map";
            cmdargv.Add(s_param);
            s_param = string.Format("0:s:{0}", task.subtitle_stream);
            cmdargv.Add(s_param);
        }

        /// <summary>
        /// 合并文件
        /// </summary>
        /// <param name="task"></param>
        /// <param name="cmdargv"></param>
        private void SetContactFilesParam(ConvertTask task, List<string> cmdargv)
        {
            // Reads in_file as a concat demuxer list unless the output extension is .ts, checked
            // case-insensitively, in which case in_file goes to -i without a forced format. -safe
            // 0 lets the list name absolute or otherwise unrestricted paths.
            string s_param = null;

            if (string.Compare(Path.GetExtension(task.out_file), ".ts", true) != 0)
            {
                s_param = "-f";
                cmdargv.Add(s_param);
                s_param = "concat";
                cmdargv.Add(s_param);
                s_param = "-safe";
                cmdargv.Add(s_param);
                s_param = "0";
                cmdargv.Add(s_param);
            }

            //输出输入文件
            s_param = "-i";
            cmdargv.Add(s_param);
            s_param = task.in_file;
            cmdargv.Add(s_param);

            // Stream copy is requested except for .flac outputs, which are re-encoded. This
            // extension test is case-sensitive, so ".FLAC" still gets -c copy.
            if (string.Compare(Path.GetExtension(task.out_file), ".flac") != 0)
            {
                s_param = "-c";
                cmdargv.Add(s_param);
                s_param = "copy";
                cmdargv.Add(s_param);
            }
        }

        /// <summary>
        /// 合并外部音频
        /// </summary>
        /// <param name="task"></param>
        /// <param name="cmdargv"></param>
        private void SetExternalAudioParam(ConvertTask task, List<string> cmdargv)
        {
            // Merges the task's video, input 0 added by SetTaskTimes, with the external audio file
            // as input 1. Audio longer than the video is cut to the video length through input
            // options. Shorter audio is padded with silence when it is re-encoded. Encoder
            // settings then come from SetCommonParams.
            string s_param = null;
            string complex_filter = null;

            //任务时间参数
            SetTaskTimes(cmdargv);

            // These -ss and -t come before the second -i, so they limit how much of the audio file
            // is read, e.g. a 60-unit audio file against a 45-unit video is read from 0 for 45.
            if (task.external_audioinfo.duration > task.duration)
            {
                s_param = "-ss";
                cmdargv.Add(s_param);
                s_param = "0";
                cmdargv.Add(s_param);

                s_param = "-t";
                cmdargv.Add(s_param);
                s_param = task.duration.ToString(CultureInfo.InvariantCulture);
                cmdargv.Add(s_param);
            }

            //输出音频文件流
            s_param = "-i";
            cmdargv.Add(s_param);
            s_param = task.external_audioinfo.audio_path;
            cmdargv.Add(s_param);

            // apad needs decoded audio, so it is skipped when the audio codec is copy; the plain
            // 1:a:0 mapping is used then.
            if (task.duration > task.external_audioinfo.duration && string.Compare(task._out_acname, "copy") != 0)//视频长于音频时间
            {
                complex_filter = "[1:a:0]apad[a0]";
            }

            //流映射
            if (!string.IsNullOrEmpty(complex_filter))
            {
                // The padded audio is referenced by its graph label [a0] instead of by a stream
                // specifier.
                s_param = "-filter_complex";
                cmdargv.Add(s_param);
                cmdargv.Add(complex_filter);

                s_param = "-map";
                cmdargv.Add(s_param);
                s_param = "0:v:0";
                cmdargv.Add(s_param);
                s_param = "-map";
                cmdargv.Add(s_param);
                s_param = "[a0]";
                cmdargv.Add(s_param);
            }
            else
            {
                s_param = "-map";
                cmdargv.Add(s_param);
                s_param = "0:v:0";
                cmdargv.Add(s_param);
                s_param = "-map";
                cmdargv.Add(s_param);
                s_param = "1:a:0";
                cmdargv.Add(s_param);
            }

            SetCommonParams(task, cmdargv);

            // && binds tighter than ||, so subtitles are dropped when no embedded stream is chosen
            // and there is no external file, or whenever sub_info marks the subtitle as embedded
            // text.
            if (task.subtitle_stream == -1 && ((task.sub_info == null) || string.IsNullOrEmpty(task.sub_info.subtitles_path))
                || (task.sub_info != null && task.sub_info.sub_embedded_text))
            {
                s_param = "-sn";
                cmdargv.Add(s_param);
            }

            // apad makes the audio endless, so -shortest is what ends the output at the end of the
            // video.
            if (!string.IsNullOrEmpty(complex_filter))
                {
                    s_param = "-shortest";
                    cmdargv.Add(s_param);
                }
        }

        /// <summary>
        /// 3D转换
        /// </summary>
        /// <param name="task"></param>
        /// <param name="cmdargv"></param>
        /// <returns></returns>
        private int Set3DParam(ConvertTask task, List<string> cmdargv)
        {
            // Needs a video stream. Returns -1 after logging when there is none or when
            // info_3D.VideoTo3DParam returns null; an empty string from it means no filter, and
            // the output is still encoded through SetCommonParams and sized with -s.
            if (task.video_stream != -1)
            {
                string s_param = null;
                cmdargv.Add("-i");
                cmdargv.Add(task.in_file);

                //filter
                string param_3d = task.info_3D.VideoTo3DParam(task);
                if (param_3d == null)
                {
                    Log.E("{0} set filter 3d error:srctype={1},dsttype={2}", task.in_file, task.info_3D.src_type, task.info_3D.dst_type);
                    return -1;
                }
                if (string.Compare("", param_3d) != 0)
                {
                    s_param = "-filter_complex";
                    cmdargv.Add(s_param);
                    s_param = param_3d;
                    cmdargv.Add(s_param);
                }

                SetCommonParams(task, cmdargv);

                s_param = "-s";
                cmdargv.Add(s_param);
                s_param = string.Format("{0}*{1}", task.out_reso_w, task.out_reso_h);
                cmdargv.Add(s_param);
            }
            else
            {
                Log.E("3D converter erro: videostream=-1");
                return -1;
            }
            return 0;
        }

        /// <summary>
        /// 屏幕截图
        /// </summary>
        /// <param name="cmdargv"></param>
        /// <returns></returns>
        private int SetCaptureParams(List<string> cmdargv)
        {
            // Options for a single still frame: -y overwrites, image2 writes an image file, and
            // -vframes 1 stops after one frame. GetCmdargv does not check the returned 0.
            string s_param = null;
            //覆盖输出
            s_param = "-y";
            cmdargv.Add(s_param);

            //强制转换
            s_param = "-f";
            cmdargv.Add(s_param);
            s_param = "image2";
            cmdargv.Add(s_param);
            s_param = "-vframes";
            cmdargv.Add(s_param);
            s_param = "1";
            cmdargv.Add(s_param);

            return 0;
        }

        /// <summary>
        /// 格式转换命令
        /// </summary>
        /// <param name="task"></param>
        /// <param name="cmdargv"></param>
        /// <returns></returns>
        private int SetConvertParam(ConvertTask task, List<string> cmdargv)
        {
            #region 设置任务参数

            // Builds a full conversion: input options, a filter chain per input, concat when clips
            // give more than one input, generated black or silent inputs for missing streams, -map
            // choices, encoder options and -sn. Returns -1 only when SetTaskComplexFilter does,
            // and leaves stream ids changed on the task.
            string s_param = null;
            string complex_filter = null;
            // end_flag collects each input's final stream labels, space-separated, in filtering
            // order; concat takes them as its inputs, and mapping reads them to tell filtered from
            // raw streams.
            string end_flag = "";
            // Counts the inputs filtered, which equals the number of -i entries SetTaskTimes added
            // for in_file, so it is also the input number of a generated lavfi source.
            int index = 0;

            // This runs before SetTaskTimes and the filters, so an Audio concat builds no video
            // filters and a Video concat no audio filters; the cleared id stays on the task after
            // the call.
            switch (task._concat_type)
            {
                case ConcatType.Audio:
                    task.video_stream = -1;
                    break;
                case ConcatType.Video:
                    task.audio_stream = -1;
                    break;
            }

            //任务时间参数
            SetTaskTimes(cmdargv);

            // One filter segment per clip, with input_index equal to the clip's position, matching
            // the order in which SetTaskTimes added the -i entries. apad is not requested for
            // clips.
            if (task.clip_time_list != null && task.clip_time_list.Count > 0)
            {
                for (int i = 0; i < task.clip_time_list.Count; i++)
                {

                    if (SetTaskComplexFilter(task, ref complex_filter, ref end_flag, index, false) < 0)
                    {
                        return -1;
                    }
                    index += 1;
                }
            }
            else
            {
                // With a single input, apad is requested only for a VideoAndAudio concat that has
                // video, so the audio can run on to the video's length.
                if (SetTaskComplexFilter(task, ref complex_filter, ref end_flag, index, (task.video_stream >= 0 && task._concat_type == ConcatType.VideoAndAudio)) < 0)
                {
                    return -1;
                }
                index += 1;
            }


            //设置字幕显示分辨率
            if (task.sub_info != null)
            {
                // Sizes the subtitle renderer to the output frame. The in_reso fallback is taken
                // only when out_reso_* still reads 0 after its own fallback, which needs the input
                // size to be 0 as well.
                task.sub_info.subtitle_params.pPlayResX = (task.out_reso_w == 0) ? task.in_reso_w.ToString(CultureInfo.InvariantCulture) : task.out_reso_w.ToString(CultureInfo.InvariantCulture);
                task.sub_info.subtitle_params.pPlayResY = (task.out_reso_h == 0) ? task.in_reso_h.ToString(CultureInfo.InvariantCulture) : task.out_reso_h.ToString(CultureInfo.InvariantCulture);
            }
            // A graph is written when any filter was built or clips must be joined. With two
            // clips, video_stream 0, audio_stream 1 and no other filters, the graph reads "[0:v:0]
            // [0:1] [1:v:0] [1:1]  concat=n=2:v=1:a=1 [v] [a]".
            if (!string.IsNullOrEmpty(complex_filter) || index > 1)
            {
                s_param = "-filter_complex";
                cmdargv.Add(s_param);
                if (index > 1)
                {
                    complex_filter = complex_filter + end_flag + string.Format(" concat=n={0}{1}{2} {3} {4}", index, (task.video_stream != -1) ? ":v=1" : ":v=0", (task.audio_stream != -1) ? ":a=1" : ":a=0", (task.video_stream != -1) ? "[v]" : "", (task.audio_stream != -1) ? "[a]" : "");
                    cmdargv.Add(complex_filter);
                }
            }

            //是否带视频流
            int audio_index = -1;
            // Translates audio_stream, an id over all streams, into its position among audio
            // streams. audio_index stays -1 when no audio is selected or the lookup fails, and the
            // maps below then use 0.
            if (task.audio_stream != -1)
            {
                GetAudioIndex(task, out audio_index);
            }
            // output_duration is the total output length: the whole duration without clips, or the sum of clip
            // durations. It is used in the same units for -t and the generated sources.
            long output_duration = 0;
            if (task.clip_time_list == null || task.clip_time_list.Count == 0)
            {
                output_duration = task.duration;
            }
            else
            {
                foreach (ClipTime item in task.clip_time_list)
                {
                    output_duration += item.clip_duration;
                }
            }

            // Set to "v" or "a" when a VideoAndAudio task lacks that stream and a lavfi source is
            // generated for it; it drives the extra -map and the stream-id reset below.
            string generated_stream = null;

            // In the single-input case each chain ends in a label plus a comma such as "[v0],".
            // The last character is cut so ffmpeg does not expect another filter, e.g.
            // "[0:v:0]hflip[v0]," becomes "[0:v:0]hflip[v0]".
            if (!string.IsNullOrEmpty(complex_filter) && index == 1)
            {
                complex_filter = complex_filter.Substring(0, complex_filter.Length - 1);
                cmdargv.Add(complex_filter);

                // Adds -t with output_duration for VideoAndAudio, the case whose audio chain may
                // contain apad.
                if (task._concat_type == ConcatType.VideoAndAudio)
                {
                    s_param = "-t";
                    cmdargv.Add(s_param);
                    cmdargv.Add(output_duration.ToString(CultureInfo.InvariantCulture));
                }
            }

            // Supplies a lavfi input for each stream the output needs but the input lacks. Black
            // video takes the output size and out_framerate, else in_framerate, else 25, e.g. 0
            // and 29.97 give r=29.97.
            switch (task._concat_type)
            {
                case ConcatType.VideoAndAudio:
                    // For VideoAndAudio the generated input is only recorded in generated_stream
                    // here; its -map and the reset of the stream id to 0 come further down.
                    if (task.video_stream == -1 || task.audio_stream == -1)
                    {
                        s_param = "-f";
                        cmdargv.Add(s_param);
                        cmdargv.Add("lavfi");

                        s_param = "-i";
                        cmdargv.Add(s_param);
                        if (task.video_stream == -1)
                        {
                            // The generated length is divided by pts_rate to match the retimed
                            // source, e.g. 10,000,000 at rate 2.0 becomes 5,000,000 before
                            // ConvertToSeconds.
                            s_param = string.Format("color=c=black:s={0}x{1}:r={2}:sar={0}/{1}:duration={3}", task.out_reso_w, task.out_reso_h, (Math.Abs(task.out_framerate - 0.0) > 0.000001) ? task.out_framerate : (Math.Abs(task.in_framerate - 0.0) > 0.000001) ? task.in_framerate : 25d, ((long)(output_duration / pts_rate)).ConvertToSeconds());
                            cmdargv.Add(s_param);
                            generated_stream = "v";
                        }
                        if (task.audio_stream == -1)
                        {
                            // Generates silent audio for a video-only input. Its length is the
                            // same output_duration / pts_rate value used for the black video.
                            s_param = string.Format("aevalsrc=0:duration={0}", ((long)(output_duration / pts_rate)).ConvertToSeconds());
                            cmdargv.Add(s_param);
                            generated_stream = "a";
                        }
                    }
                    break;
                // Without clips, a Video concat missing video has both ids at -1, so SetTaskTimes
                // added no input and the black source becomes input 0. Setting video_stream to 0
                // lets the plain mapping below pick 0:v:0 from it; the Audio case does the same
                // with silence and 0:a:0.
                case ConcatType.Video:
                    if (task.video_stream == -1)
                    {
                        s_param = "-f";
                        cmdargv.Add(s_param);
                        cmdargv.Add("lavfi");

                        s_param = "-i";
                        cmdargv.Add(s_param);
                        s_param = string.Format("color=c=black:s={0}x{1}:r={2}:sar={0}/{1}:duration={3}", task.out_reso_w, task.out_reso_h, (Math.Abs(task.out_framerate - 0.0) > 0.000001) ? task.out_framerate : (Math.Abs(task.in_framerate - 0.0) > 0.000001) ? task.in_framerate : 25d, output_duration.ConvertToSeconds());
                        cmdargv.Add(s_param);
                        task.video_stream = 0;
                    }
                    break;
                case ConcatType.Audio:
                    if (task.audio_stream == -1)
                    {
                        s_param = "-f";
                        cmdargv.Add(s_param);
                        cmdargv.Add("lavfi");

                        s_param = "-i";
                        cmdargv.Add(s_param);
                        s_param = string.Format("aevalsrc=0:duration={0}", output_duration.ConvertToSeconds());
                        cmdargv.Add(s_param);
                        task.audio_stream = 0;
                    }
                    break;
            }

            //流自动映射
            if (generated_stream != null && string.Compare(generated_stream, "v") == 0)
            {
                s_param = "-map";
                cmdargv.Add(s_param);
                if (index > 1)
                {
                    s_param = index + ":v:0";
                }
                else
                {
                    s_param = "1:v:0";
                }

                cmdargv.Add(s_param);
            }

            // With concat, index above 1, the graph's [v] and [a] outputs are mapped.
            if (!string.IsNullOrEmpty(complex_filter))
            {
                if (index > 1)
                {
                    if (task.video_stream != -1)
                    {
                        s_param = "-map";
                        cmdargv.Add(s_param);
                        s_param = "[v]";
                        cmdargv.Add(s_param);
                    }
                    if (task.audio_stream != -1)
                    {
                        s_param = "-map";
                        cmdargv.Add(s_param);
                        s_param = "[a]";
                        cmdargv.Add(s_param);
                    }
                }
                else
                {
                    // For a single input, ":v:" in end_flag means the video passed through no
                    // filter, so the raw stream is mapped; otherwise the chain output [v0] is.
                    if (task.video_stream != -1)
                    {
                        s_param = "-map";
                        cmdargv.Add(s_param);
                        if (!string.IsNullOrEmpty(end_flag) && end_flag.Contains(":v:"))
                        {
                            s_param = "0:v:" + task.video_stream;
                            cmdargv.Add(s_param);
                        }
                        else
                        {
                            s_param = "[v0]";
                            cmdargv.Add(s_param);
                        }
                    }

                    if (task.audio_stream != -1)
                    {
                        s_param = "-map";
                        cmdargv.Add(s_param);
                        // generated_stream is only ever set to "v", "a" or null, so this branch is not
                        // reached by the shown code.
                        if (generated_stream != null && string.Compare(generated_stream, "[a0]") == 0)
                        {
                            cmdargv.Add("[a0]");
                            cmdargv.Add("-shortest");
                        }
                        else if (string.IsNullOrEmpty(end_flag) || !end_flag.Contains("a"))
                        {
                            // No letter a in end_flag means no audio chain was built, since an
                            // unfiltered audio label looks like "[0:1] ", so the raw audio at
                            // audio_index, or 0, is mapped; otherwise the chain output [a0].
                            cmdargv.Add(string.Format(CultureInfo.InvariantCulture, "0:a:{0}", audio_index >= 0 ? audio_index : 0));
                        }
                        else
                        {
                            cmdargv.Add("[a0]");
                        }
                    }
                }
            }
            else
            {
                // Without a graph, streams are mapped straight from input 0: video by using
                // video_stream as its position among video streams, audio by the translated
                // audio_index.
                if (task.video_stream != -1)
                {
                    s_param = "-map";
                    cmdargv.Add(s_param);
                    s_param = "0:v:" + task.video_stream;
                    cmdargv.Add(s_param);
                }

                if (task.audio_stream != -1)
                {
                    s_param = "-map";
                    cmdargv.Add(s_param);
                    if (audio_index >= 0)
                    {
                        s_param = string.Format(CultureInfo.InvariantCulture, "0:a:{0}", audio_index);
                    }
                    else
                    {
                        s_param = "0:a:0";
                    }
                    cmdargv.Add(s_param);
                }
            }
            // Generated silence is mapped like generated video, from input index. audio_stream
            // becomes 0 before SetCommonParams so audio encoder options are written instead of
            // -an.
            if (generated_stream != null && string.Compare(generated_stream, "a") == 0)
            {
                s_param = "-map";
                cmdargv.Add(s_param);
                if (index > 1)
                {
                    s_param = index + ":a:0";
                }
                else
                {
                    s_param = "1:a:0";
                }
                task.audio_stream = 0;
                cmdargv.Add(s_param);
            }
            // The same for generated video; with video_stream still -1, SetCommonParams would
            // write -vn.
            if (generated_stream != null && string.Compare(generated_stream, "v") == 0)
            {
                task.video_stream = 0;
            }
            if (task != null)
            {
                SetCommonParams(task, cmdargv);
            }
            // Same subtitle rule as in SetExternalAudioParam: with no chosen embedded stream and
            // no external file, or with an embedded text subtitle, -sn turns off subtitle output.
            if (task.subtitle_stream == -1 && ((task.sub_info == null) || string.IsNullOrEmpty(task.sub_info.subtitles_path))
                || (task.sub_info != null && task.sub_info.sub_embedded_text))
            {
                s_param = "-sn";
                cmdargv.Add(s_param);
            }

            return 0;
            #endregion
        }

        /// <summary>
        /// 添加剪辑任务时间
        /// </summary>
        /// <param name="cmdargv"></param>
        /// <returns></returns>
        private int SetTaskTimes(List<string> cmdargv)
        {
            // Works on this object's own fields rather than a task parameter, and returns 0 on
            // every path.
            string s_param = null;
            //将剪辑时间列表添加到命令
            if (_clip_time_list != null && _clip_time_list.Count > 0)
            {
                // Each clip adds "-ss start -t length -i in_file", so two clips give two inputs of
                // the same file. A negative start_time leaves out -ss, and a clip_duration of 0 or
                // less leaves out -t, so that clip reads to the end.
                for (int i = 0; i < _clip_time_list.Count; i++)
                {

                    if (_clip_time_list[i].start_time >= 0)
                    {
                        s_param = "-ss";
                        cmdargv.Add(s_param);
                        s_param = _clip_time_list[i].start_time.ToString(CultureInfo.InvariantCulture);
                        cmdargv.Add(s_param);
                    }

                    if (_clip_time_list[i].clip_duration > 0)
                    {
                        s_param = "-t";
                        cmdargv.Add(s_param);
                        s_param = _clip_time_list[i].clip_duration.ToString(CultureInfo.InvariantCulture);
                        cmdargv.Add(s_param);
                    }

                    s_param = "-i";
                    cmdargv.Add(s_param);
                    s_param = _in_file;
                    cmdargv.Add(s_param);
                }
            }
            else
            {
                // Without clips the input is added only when at least one stream is selected; with
                // neither, the Video and Audio concat cases in SetConvertParam supply a lavfi
                // input instead.
                if (_audio_stream != -1 || _video_stream != -1)
                {
                    // A VideoAndAudio task missing one stream bounds the real input with -t
                    // duration, since the missing stream is generated to that length.
                    if (concat_type == ConcatType.VideoAndAudio)
                    {
                        //如果其中一个不存在则需要选择任务时长
                        if (_audio_stream == -1 || _video_stream == -1)
                        {
                            s_param = "-t";
                            cmdargv.Add(s_param);
                            cmdargv.Add("" + _duration);
                        }
                    }
                    s_param = "-i";
                    cmdargv.Add(s_param);
                    s_param = _in_file;
                    cmdargv.Add(s_param);
                }
            }
            return 0;
        }

        /// <summary>
        /// Finds the audioList entry whose stream_index equals audio_stream and returns its index
        /// through index, e.g. entries (stream_index 1, index 0) and (2, 1) with audio_stream 2
        /// give 1. index is -1 for a null or empty list, the only case that returns -1 and logs;
        /// for no match; or for a found index not below the list count.
        /// </summary>
        internal static int GetAudioIndex(ConvertTask task, out int index)
        {
            index = -1;
            if (task.audioList == null || task.audioList.Count == 0)
            {
                index = -1;
                Log.E(string.Format(CultureInfo.InvariantCulture, "{0} GetAudioIndex error", task.in_file));
                return -1;
            }
            foreach (StreamInfo audio_item in task.audioList)
            {
                if (audio_item.stream_index == task.audio_stream)
                {
                    index = audio_item.index;
                    break;
                }
            }

            if (index >= task.audioList.Count)
            {
                index = -1;
            }
            return 0;
        }

        /// <summary>
        /// Writes encoder options after inputs and mapping. A selected video stream gets codec,
        /// quality, threads, pixel format, bitrate, rate and size unless the codec is copy; no
        /// video stream gives -vn. Audio gets codec, bitrate, sample rate and layout unless copy;
        /// no audio gives -an. It changes qscale, pix_format, output size, out_abitrate and
        /// out_samplerate on the task, and returns 0.
        /// </summary>
        private int SetCommonParams(ConvertTask task, List<string> cmdargv)
        {
            string s_param = null;
            if (task.video_stream != -1)
            {
                //画质
                if (!string.IsNullOrEmpty(task.out_vcname) && string.Compare(task.out_vcname, "copy") != 0)//修复拷贝时pix_format等参数问题
                {
                    // qscale is set here before the encoder branches read it: high quality gives
                    // 10 for libtheora and 0.01 for others; normal quality gives 3 unless it is
                    // -1, which keeps bitrate mode.
                    if (task.highquality == true)
                    {
                        if (string.Compare(task.out_vcname, "libtheora") == 0)
                        {
                            task.qscale = 10d;
                        }
                        else
                        {
                            task.qscale = 0.01d;
                        }
                    }
                    else
                    {
                        if (task.qscale != -1)
                        {
                            task.qscale = 3d;
                        }
                    }
                    // Starts from Threads, "auto" by default. Frames over 1920 wide or 1080 high
                    // on either side, or an .avs input, use half the logical processors instead,
                    // e.g. 8 gives "4"; one processor keeps the Threads value.
                    string s_threads = task.Threads;
                    if (task.in_reso_h > 1080 || task.in_reso_w > 1920 || task.out_reso_h > 1080 || task.out_reso_w > 1920 ||
                        string.Compare(Path.GetExtension(task.in_file), ".avs", true) == 0)
                    {
                        int processor_count = Environment.ProcessorCount;

                        //CPU核心不少于两个
                        if (processor_count >= 2)
                        {
                            // 设置线程数
                            s_threads = (processor_count / 2).ToString();
                        }
                    }

                    // The gif encoder skips codec, pixel-format and quality options here, but
                    // still gets threads, frame rate and size below.
                    if (string.Compare(task.out_vcname, "gif") != 0)
                    {
                        // yuv420p is the default pixel format for every non-gif encoder; dvvideo
                        // may replace it below.
                        task.pix_format = "yuv420p";

                        //输出视频编/解码器
                        if (!string.IsNullOrEmpty(task.out_vcname))
                        {
                            s_param = "-vcodec";
                            cmdargv.Add(s_param);

                            // divx5 is written as the mpeg4 encoder with the DX50 fourcc tag.
                            if (string.Compare(task.out_vcname, "divx5") == 0)
                            {
                                s_param = "mpeg4";
                                cmdargv.Add(s_param);
                                cmdargv.Add("-vtag");
                                cmdargv.Add("DX50");
                            }
                            else
                            {
                                s_param = task.out_vcname;
                                cmdargv.Add(s_param);
                            }
                            // libx264 gets preset veryfast plus the profile and level fields, then
                            // crf 1.0 for high quality, crf 23 otherwise, and no crf when qscale
                            // is negative so -b:v applies.
                            if (string.Compare(task.out_vcname, "libx264") == 0)
                            {
                                //设置快速编码 -preset -pre-宽高率
                                s_param = "-preset";
                                cmdargv.Add(s_param);
                                s_param = "veryfast";
                                cmdargv.Add(s_param);
                                s_param = "-profile:v";
                                cmdargv.Add(s_param);
                                s_param = task.h264_profile;
                                cmdargv.Add(s_param);
                                s_param = "-level";
                                cmdargv.Add(s_param);
                                s_param = task.h264_profile_level;
                                cmdargv.Add(s_param);

                                if (task.highquality)
                                {
                                    s_param = "-crf";
                                    cmdargv.Add(s_param);
                                    s_param = "1.0";
                                    cmdargv.Add(s_param);
                                }
                                else if (task.qscale >= 0d)
                                {
                                    s_param = "-crf";
                                    cmdargv.Add(s_param);
                                    s_param = "23";
                                    cmdargv.Add(s_param);
                                }
                            }
                            else if (string.Compare(task.out_vcname, "libx265") == 0)
                            {
                                //设置快速编码 -preset -pre-宽高率
                                s_param = "-preset";
                                cmdargv.Add(s_param);
                                s_param = "ultrafast";
                                cmdargv.Add(s_param);

                                // After preset ultrafast, libx265 gets its crf through
                                // -x265-params: 4 for high quality, 28 otherwise, none in bitrate
                                // mode.
                                if (task.highquality)
                                {
                                    s_param = "-x265-params";
                                    cmdargv.Add(s_param);
                                    s_param = "crf=4";
                                    cmdargv.Add(s_param);
                                }
                                else if (task.qscale >= 0d)
                                {
                                    s_param = "-x265-params";
                                    cmdargv.Add(s_param);
                                    s_param = "crf=28";
                                    cmdargv.Add(s_param);
                                }
                            }
                            else if (string.Compare(task.out_vcname, "libvpx") == 0)
                            {
                                // libvpx gets a quantizer range of 1 to 6 for high quality and 6
                                // to 15 otherwise. s_threads then becomes "16", which the next
                                // block writes as -cpu-used 16, not as a thread count.
                                if (task.highquality)
                                {
                                    s_param = "-qmax";
                                    cmdargv.Add(s_param);
                                    s_param = "6";
                                    cmdargv.Add(s_param);
                                    s_param = "-qmin";
                                    cmdargv.Add(s_param);
                                    s_param = "1";
                                    cmdargv.Add(s_param);
                                }
                                else if (task.qscale >= 0d)
                                {
                                    s_param = "-qmax";
                                    cmdargv.Add(s_param);
                                    s_param = "15";
                                    cmdargv.Add(s_param);
                                    s_param = "-qmin";
                                    cmdargv.Add(s_param);
                                    s_param = "6";
                                    cmdargv.Add(s_param);
                                }
                                //vpx编码器非实时编码，如果以多线程方式编码，仅对转码速度有一点提高，但是对视频质量有一定影响，对于高分辨率的视频转码效果很明显，但是效果不好；此设置用于转换成webm高清视频
                                s_threads = "16";
                            }
                            else if (task.qscale >= 0d)
                            {
                                // Every other encoder gets the numeric qscale, e.g. 3 in normal
                                // quality or 0.01 in high quality.
                                s_param = "-qscale";
                                cmdargv.Add(s_param);
                                s_param = task.qscale.ToString(CultureInfo.InvariantCulture);
                                cmdargv.Add(s_param);
                            }

                        }
                    }
                    // libvpx receives the value as -cpu-used; every other encoder, gif included,
                    // gets -threads with the chosen count.
                    if (!string.IsNullOrEmpty(s_threads))
                    {
                        if (string.Compare(task.out_vcname, "libvpx") == 0)
                        {
                            s_param = "-cpu-used";
                            cmdargv.Add(s_param);
                            s_param = s_threads;
                            cmdargv.Add(s_param);
                        }
                        else
                        {
                            s_param = "-threads";
                            cmdargv.Add(s_param);
                            s_param = s_threads;
                            cmdargv.Add(s_param);
                        }
                    }
                    // dvvideo at any rate other than 25, including an unset rate of 0, switches to
                    // yuv411p.
                    if (string.Compare(task.out_vcname, "dvvideo") == 0 && task.out_framerate != 25)
                    {
                        task.pix_format = "yuv411p";
                    }

                    if (task.out_reso_h == 0 || task.out_reso_w == 0)
                    {
                        task.out_reso_w = task.in_reso_w;
                        task.out_reso_h = task.in_reso_h;
                    }
                    //输出编码帧格式
                    if (!string.IsNullOrEmpty(task.pix_format))
                    {
                        s_param = "-pix_fmt";
                        cmdargv.Add(s_param);
                        s_param = task.pix_format;
                        cmdargv.Add(s_param);
                    }

                    //输出文件设置视频码率bit/s
                    if (task.out_vbitrate != 0 && task.qscale < 0)
                    {
                        // -b:v is written only when qscale is negative, which after the step above
                        // means it was -1 with high quality off.
                        s_param = "-b:v";
                        cmdargv.Add(s_param);
                        s_param = task.out_vbitrate.ToString(CultureInfo.InvariantCulture);
                        cmdargv.Add(s_param);
                    }

                    //输出视频帧率
                    if (Math.Abs(task.out_framerate - 0.0f) > 0.000001f)
                    {
                        s_param = "-r";
                        cmdargv.Add(s_param);
                        // Any rate at or below 1, e.g. 0.5, is written as "1.0"; a rate of 0
                        // writes no -r at all.
                        s_param = task.out_framerate > 1 ? task.out_framerate.ToString(CultureInfo.InvariantCulture) : "1.0";
                        cmdargv.Add(s_param);
                    }

                    //输出宽高
                    if (task.out_reso_h != 0 && task.out_reso_w != 0)
                    {
                        // The same size goes to -s and -aspect, so 1280x720 gives "-s 1280x720
                        // -aspect 1280:720", a display ratio equal to the frame's own.
                        s_param = "-s";
                        cmdargv.Add(s_param);
                        s_param = string.Format(CultureInfo.InvariantCulture, "{0}x{1}", task.out_reso_w, task.out_reso_h);
                        cmdargv.Add(s_param);

                        s_param = "-aspect";
                        cmdargv.Add(s_param);
                        s_param = string.Format(CultureInfo.InvariantCulture, "{0}:{1}", task.out_reso_w, task.out_reso_h);
                        cmdargv.Add(s_param);
                    }
                }
                else if (!string.IsNullOrEmpty(task.out_vcname) && string.Compare(task.out_vcname, "copy") == 0)
                {
                    s_param = "-vcodec";
                    cmdargv.Add(s_param);//修复拷贝时pix_format等参数问题
                    s_param = task.out_vcname;
                    cmdargv.Add(s_param);
                }
            }
            else
            {
                s_param = "-vn";
                cmdargv.Add(s_param);
            }
            if (task.audio_stream != -1)
            {
                // Audio is re-encoded when out_acname is empty or anything but copy. An empty name
                // writes no -acodec and leaves the choice to ffmpeg, but bitrate, sample rate and
                // layout are still written.
                if (string.IsNullOrEmpty(task.out_acname) || task.out_acname.CompareTo("copy") != 0)
                {
                    //输出音频设置，指定音频编码器
                    if (!string.IsNullOrEmpty(task.out_acname))
                    {
                        s_param = "-acodec";
                        cmdargv.Add(s_param);
                        s_param = task.out_acname;
                        cmdargv.Add(s_param);

                        // -strict -2 allows encoders that ffmpeg marks experimental; it is added
                        // for dca and aac only.
                        if (string.Compare(task.out_acname, "dca") == 0 || string.Compare(task.out_acname, "aac") == 0)
                        {
                            s_param = "-strict";
                            cmdargv.Add(s_param);
                            s_param = "-2";
                            cmdargv.Add(s_param);
                        }
                    }

                    // An .m4r output, matched case-sensitively, forces the mp4 muxer.
                    if (string.Compare(Path.GetExtension(task.out_file), ".m4r") == 0)
                    {
                        s_param = "-f";
                        cmdargv.Add(s_param);
                        s_param = "mp4";
                        cmdargv.Add(s_param);
                    }

                    //输出音频文件设置音频码率bit/s
                    if (task.out_abitrate <= 0)
                    {
                        // A bitrate of 0 or less becomes 128000 and a sample rate of 0 becomes
                        // 44100, both stored on the task; an empty channel layout writes stereo
                        // without changing the field.
                        task.out_abitrate = 128000;
                    }
                    s_param = "-b:a";
                    cmdargv.Add(s_param);
                    s_param = task.out_abitrate.ToString(CultureInfo.InvariantCulture);
                    cmdargv.Add(s_param);

                    //输出音频声道的采样率
                    if (task.out_samplerate == 0)
                    {
                        task.out_samplerate = 44100;
                    }
                    s_param = "-ar";
                    cmdargv.Add(s_param);
                    s_param = task.out_samplerate.ToString(CultureInfo.InvariantCulture);
                    cmdargv.Add(s_param);

                    //输出音频声道数
                    s_param = "-channel_layout";
                    cmdargv.Add(s_param);
                    if (string.IsNullOrEmpty(task.out_channel_layout))
                    {
                        s_param = "stereo";
                    }
                    else
                    {
                        s_param = task.out_channel_layout;
                    }
                    cmdargv.Add(s_param);
                }
                else if (!string.IsNullOrEmpty(task.out_acname))
                {
                    s_param = "-acodec";
                    cmdargv.Add(s_param);
                    s_param = task.out_acname;
                    cmdargv.Add(s_param);
                }
            }
            else
            {
                s_param = "-an";
                cmdargv.Add(s_param);
            }
            return 0;
        }

        /// <summary>
        /// 设置
        /// </summary>
        /// <param name="task"></param>
        /// <param name="complex_filter"></param>
        /// <param name="bapad">如果下一个视频为空,bapad置完后不能再置true</param>
        private int SetTaskComplexFilter(ConvertTask task, ref string complex_filter, ref string end_flag, int input_index, bool bapad = false)
        {
            #region 音视频滤镜
            // Appends one input's video and audio chains to complex_filter and that input's final
            // labels to end_flag. Each chain's first filter is prefixed by an input label such as
            // [0:v:0]. sep1 for video and sep for audio stay empty until a filter is added, then
            // hold "," to continue the chain or "[x],[x]" to close and reopen it under a label.
            // For example, hflip and vflip alone give "[0:v:0]hflip,vflip[v0],". Returns 0 on
            // every path.
            string complex_filter_v = "";
            string complex_filter_a = "";
            string sep = "";
            string sep1 = "";
            int in_subtitle_stream = 0;

            // gif returns before touching end_flag or complex_filter, so gif outputs get no
            // filters.
            if (string.Compare(task.out_vcname, "gif") == 0)
            {
                return 0;
            }

            if (task.video_stream != -1)
            {

                // Filters need decoded frames, so a copy video encoder skips them all and only the
                // raw label reaches end_flag.
                if (task.out_vcname == null || string.Compare(task.out_vcname, "copy") != 0)//修复拷贝时pix_format等参数问题
                {
                    //裁剪快捷操作
                    if (task.adelay != 0)
                    {
                        // With clips, the length trimmed against is the clip_duration at
                        // input_index; without clips it is the whole source.
                        long duration = _duration;
                        if (task.clip_time_list != null && task.clip_time_list.Count > 0)
                        {
                            duration = task.clip_time_list[input_index].clip_duration;
                        }

                        if (string.IsNullOrEmpty(sep1))
                        {
                            complex_filter_v = string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}]", input_index, task.video_stream);
                        }

                        // Trim bounds are in seconds; adelay and duration are divided by
                        // 1,000,000. With adelay 2,000,000 and duration 10,000,000 the filter is
                        // trim=2:10; with adelay -1,500,000 it is trim=0:8.5.
                        complex_filter_v = complex_filter_v + sep1 + string.Format(CultureInfo.InvariantCulture, "trim={0}:{1},setpts=PTS-STARTPTS", task.adelay > 0 ? task.adelay / 1000000.0 : 0, task.adelay > 0 ? duration / 1000000.0 : (duration + adelay) / 1000000.0);
                        // The trimmed stream is closed under [trim{input}] and reopened, so the
                        // next filter, or the final [v{input}] label, continues from it.
                        sep1 = string.Format(CultureInfo.InvariantCulture, "[trim{0}],[trim{0}]",input_index);
                    }

                    //内嵌图片字幕处理
                    bool b_image_subtitle = SubtitleInfo.ISImageSubtitle(_subtitle_stream, _subList, out in_subtitle_stream);
                    if (in_subtitle_stream >= 0)
                    {
                        if (!b_image_subtitle)
                        {
                            if (_subList[in_subtitle_stream].codec_id != AVCodecID.AV_CODEC_ID_NONE)
                            {
                                if (task.sub_info == null)
                                {
                                    task.sub_info = new SubtitleInfo();
                                }
                                // The temporary subtitle file is extracted only when
                                // subtitle_stream differs from the one last extracted, so repeated
                                // builds reuse sub_temp_path.
                                if (task.last_stream != task.subtitle_stream)
                                {
                                    task.sub_temp_path = SubtitleInfo.GetTem_embeddedsubtitle(task.in_file, in_subtitle_stream);
                                }

                                // On success sub_info describes the extracted file as an ass
                                // subtitle; on failure sub_info is dropped, so later steps in this
                                // build skip it.
                                if (task.sub_temp_path != null)
                                {
                                    task.sub_info.sub_temp_path = task.sub_temp_path;
                                    task.sub_info.sub_index = in_subtitle_stream;
                                    task.sub_info.sub_embedded_text = true;
                                    task.sub_info.subtitles_type = "ass";
                                    task.last_stream = task.subtitle_stream;
                                }
                                else
                                {
                                    task.sub_info = null;
                                }
                            }
                            else
                            {
                                Log.W(string.Format("subtitle subtitle_stream:{0} codec_id == AVCodecID.AV_CODEC_ID_NONE", _subtitle_stream));
                            }
                        }
                        else//覆盖字幕
                        {
                            // Image subtitles are drawn over the frames at the top-left corner,
                            // e.g. input 0 and subtitle 1 give "[0:v:0][0:s:1]overlay=0:0", and
                            // the chain continues under [sb0].
                            if (string.IsNullOrEmpty(sep1))
                            {
                                complex_filter_v = string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}]", input_index, task.video_stream);
                            }
                            complex_filter_v = complex_filter_v + sep1 + string.Format(CultureInfo.InvariantCulture, "[{1}:s:{0}]overlay=0:0", in_subtitle_stream, input_index);
                            sep1 = string.Format("[sb{0}],[sb{0}]",input_index);
                        }
                    }

                    //删除制定区域
                    if (task.crop_rect.Width != 0)
                    {
                        if (task.crop_rect.Height != 0)
                        {
                            if (string.IsNullOrEmpty(sep1))
                            {
                                complex_filter_v = string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}]", input_index, task.video_stream);
                            }

                            // Odd crop sizes are rounded down to even on the task itself, e.g.
                            // 641x361 becomes 640x360, before crop=W:H:X:Y is written.
                            if (task.crop_rect.Width % 2 != 0 || task.crop_rect.Height % 2 != 0)
                            {
                                task.crop_rect = new Rectangle(task.crop_rect.X, task.crop_rect.Y, task.crop_rect.Width % 2 == 0 ? task.crop_rect.Width : task.crop_rect.Width - 1, task.crop_rect.Height % 2 == 0 ? task.crop_rect.Height : task.crop_rect.Height - 1);
                            }
                            complex_filter_v = complex_filter_v + sep1 + string.Format(CultureInfo.InvariantCulture, "crop={0}:{1}:{2}:{3}", task.crop_rect.Width, task.crop_rect.Height, task.crop_rect.X, task.crop_rect.Y);
                            sep1 = ",";
                        }
                    }
                    // An external subtitle file counts only when no embedded stream is chosen.
                    // This block adds no filter text; it prepares sub_info. A changed subtitle is
                    // rewritten as UTF-8 when not shifted in time, or retimed otherwise. The type
                    // becomes "ass" for a .ass temp file and "subtitles" for any other extension,
                    // and a failure is logged and leaves the type as it was.
                    if (task.subtitle_stream == -1 && task.sub_info != null && File.Exists(task.sub_info.subtitles_path))
                    {
                        //字幕预处理处理
                        task.sub_info.sub_embedded_text = false;
                        bool b_error = false;
                        if (task.sub_info.change == true)
                        {
                            if (task.sub_info.forward_backward_time == 0)
                            {
                                task.sub_info.sub_temp_path = task.sub_info.CreateUTF8Subtitle();
                            }
                            else
                            {
                                task.sub_info.SetSubtitleTime();
                            }

                            task.sub_info.change = false;
                            if (!File.Exists(task.sub_info.sub_temp_path))
                            {
                                Log.E("create temp subtitles error!");
                                b_error = true;
                            }
                        }
                        string file_ext = Path.GetExtension(task.sub_info.sub_temp_path);

                        if (string.IsNullOrEmpty(file_ext))
                        {
                            Log.E("error subtitles format!");
                            b_error = true;
                        }
                        
                        if(!b_error)
                        {
                            if (string.Compare(file_ext, ".ass") != 0)
                            {
                                task.sub_info.subtitles_type = "subtitles";
                            }
                            else
                            {
                                task.sub_info.subtitles_type = "ass";
                            }
                            task.last_stream = -1;
                        }
                    }

                    //视频色彩校正滤镜
                    if (task.contrast != 0 || task.brightness != 0 || task.saturation != 0)
                    {
                        // Any nonzero contrast, brightness or saturation adds eq2, e.g. contrast
                        // 20, brightness -10 and saturation -50 give
                        // mp=eq2=1.0:1.2:-0.1:0.5:1.0:1.0:1.0.
                        if (string.IsNullOrEmpty(sep1))
                        {
                            complex_filter_v = string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}]", input_index, task.video_stream);
                        }
                        complex_filter_v = complex_filter_v + sep1 + string.Format(CultureInfo.InvariantCulture, "mp=eq2=1.0:{0}:{1}:{2}:1.0:1.0:1.0", task.contrast / 100d + 1, task.brightness / 100d, task.saturation < 0 ? 1d - task.saturation / -100d : task.saturation / 50d + 1);
                        sep1 = ",";
                    }

                    //视频旋转滤镜
                    if (task.transpose >= 0 && task.transpose <= 3)
                    {
                        if (string.IsNullOrEmpty(sep1))
                        {
                            complex_filter_v = string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}]", input_index, task.video_stream);
                        }
                        // transpose 1 gives rotate=1*PI/2.0:ow=ih:oh=iw, a quarter turn with
                        // swapped frame size; 2 keeps the size; 0 still adds a zero-angle rotate.
                        if (task.transpose == 1 || task.transpose == 3)
                        {
                            complex_filter_v = complex_filter_v + sep1 + string.Format(CultureInfo.InvariantCulture, "rotate={0}*PI/2.0:ow=ih:oh=iw", task.transpose);
                        }
                        else
                        {
                            complex_filter_v = complex_filter_v + sep1 + string.Format(CultureInfo.InvariantCulture, "rotate={0}*PI/2.0", task.transpose);
                        }
                        sep1 = ",";
                    }
                    if (task.hflip)
                    {
                        if (string.IsNullOrEmpty(sep1))
                        {
                            complex_filter_v = string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}]", input_index, task.video_stream);
                        }
                        complex_filter_v = complex_filter_v + sep1 + "hflip";
                        sep1 = ",";
                    }
                    if (task.vflip)
                    {
                        if (string.IsNullOrEmpty(sep1))
                        {
                            complex_filter_v = string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}]", input_index, task.video_stream);
                        }
                        complex_filter_v = complex_filter_v + sep1 + "vflip";
                        sep1 = ",";
                    }

                    // A speed change rescales timestamps by 1/pts_rate, e.g. 0.5 gives
                    // setpts=2*PTS. It also clears bapad, so no apad is added for this input.
                    if (task.pts_rate.CompareDouble(1.0) != 0)
                    {
                        if (string.IsNullOrEmpty(sep1))
                        {
                            complex_filter_v = string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}]", input_index, task.video_stream);
                        }
                        complex_filter_v = complex_filter_v + sep1 + string.Format(CultureInfo.InvariantCulture, "setpts={0}*PTS", 1.0 / task.pts_rate);
                        sep1 = ",";
                        bapad = false;
                    }

                    //宽高比处理
                    double aspect_ratio = 0;
                    // Target ratio, in order: a parsable aspect_ratio; else, when aspect_ratio is
                    // empty, the crop's own ratio if the crop differs from the input size; else
                    // the probed display ratio; else width / height. A non-empty but unparsable
                    // aspect_ratio skips the crop step and falls through to the input ratio.
                    if (!string.IsNullOrEmpty(task.aspect_ratio))
                    {
                        if (!double.TryParse(task.aspect_ratio, NumberStyles.Number, CultureInfo.InvariantCulture, out aspect_ratio))
                        {
                            aspect_ratio = 0;
                            Log.E("Parse aspect_ratio error!");
                        }
                    }
                    if (string.IsNullOrEmpty(task.aspect_ratio))
                    {
                        if (task.crop_rect.Width > 0)
                        {
                            if (task.crop_rect.Height > 0)
                            {
                                if (task.crop_rect.Width != task.in_reso_w || task.crop_rect.Height != task.in_reso_h)
                                {
                                    aspect_ratio = (double)task.crop_rect.Width / task.crop_rect.Height;
                                }
                            }
                        }
                    }
                    
                    // A ratio still at 0 or below uses the probed display ratio, then the pixel
                    // ratio, e.g. 1920x1080 with no display ratio gives about 1.7778.
                    if (aspect_ratio <= 0)
                    {
                        if (task.in_display_aspect_ratio > 0)
                        {
                            aspect_ratio = task.in_display_aspect_ratio;
                        }
                        else
                        {
                            aspect_ratio = (double)task.in_reso_w / task.in_reso_h;
                        }
                    }
                    if (aspect_ratio > 0)
                    {
                        // A quarter turn inverts the ratio, so 16:9 content is fitted as 9:16.
                        if (task.transpose == 1 || task.transpose == 3)
                        {
                            aspect_ratio = 1 / aspect_ratio;
                        }
                        Rectangle rect_r = new Rectangle();
                        // CommonClass.GetCropRect fills rect_r with an area of the given ratio
                        // inside the output size; when it fails, the whole output frame is used.
                        if (CommonClass.GetCropRect(ref  rect_r, task.out_reso_w, task.out_reso_h, aspect_ratio) < 0)
                        {
                            Log.E("get aspect rect error!");
                            rect_r = new Rectangle(0, 0, task.out_reso_w, task.out_reso_h);
                        }
                        // scale and pad are added when the fitted area is offset, differs from the
                        // input size, or a crop was made, e.g. rect_r (0,90,1280,540) in a
                        // 1280x720 output gives scale=1280:540,pad=1280:720:0:90.
                        if (rect_r.X != 0 || rect_r.Y != 0 || rect_r.Width != task.in_reso_w || rect_r.Height != task.in_reso_h || !task.crop_rect.IsEmpty)
                        {

                            if (string.IsNullOrEmpty(sep1))
                            {
                                complex_filter_v = string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}]", input_index, task.video_stream);
                            }
                            task.display_aspect_ratio = ((double)task.out_reso_w / task.out_reso_h).ToString(CultureInfo.InvariantCulture);
                            complex_filter_v = complex_filter_v + sep1 + string.Format(CultureInfo.InvariantCulture, "scale={0}:{1},pad={2}:{3}:{4}:{5}", rect_r.Width, rect_r.Height, task.out_reso_w, task.out_reso_h, rect_r.X, rect_r.Y);
                            sep1 = string.Format("[sp{0}],[sp{0}]",input_index);
                        }
                    }

                    //视频水印处理
                    if (!string.IsNullOrEmpty(task.warter_img_path))
                    {
                        // An open chain is closed under [sp{input}] and reused as the overlay
                        // base. The path is escaped for filter syntax and quoted, e.g. C:\a.png
                        // becomes 'C\:\\a.png', and the image is scaled to Water_rect's size and
                        // placed at its X,Y.
                        if (!string.IsNullOrEmpty(sep1))
                        {
                            sep1 = string.Format("[sp{0}]", input_index);
                        }
                        string warter_img_path = task.warter_img_path.Replace("\\", "\\\\");
                        warter_img_path = "'" + warter_img_path.Replace(":", "\\:") + "'";
                        if (string.IsNullOrEmpty(sep1))
                        {
                            // With no chain open, the graph starts from the image source:
                            // "movie=...,scale=W:H[wm],[0:v:0][wm]overlay=X:Y" for input 0.
                            complex_filter_v = complex_filter_v + sep1 + string.Format(CultureInfo.InvariantCulture, "movie={0},scale={1}:{2}[wm],[{5}:v:{6}][wm]overlay={3}:{4}", warter_img_path, task.Water_rect.Width, task.Water_rect.Height, task.Water_rect.X, task.Water_rect.Y, input_index, task.video_stream);
                        }
                        else
                        {
                            // With a chain open, e.g. input 0, this appends
                            // "[sp0],movie=...,scale=W:H[wm0],[sp0][wm0]overlay=X:Y".
                            complex_filter_v += string.Format(CultureInfo.InvariantCulture, "{5},movie={0},scale={1}:{2}[wm{6}],{5}[wm{6}]overlay={3}:{4}", warter_img_path, task.Water_rect.Width, task.Water_rect.Height, task.Water_rect.X, task.Water_rect.Y, sep1, input_index);
                        }
                        sep1 = string.Format("[ov{0}],[ov{0}]",input_index);
                    }
                    // CommonClass.SetDrawTextCMD turns the text watermarks into a value for
                    // sendcmd's f= option, or null to skip them. Backslashes and colons are
                    // escaped as for the image path, and drawtext starts with empty text.
                    if (task.list_water_text != null && task.list_water_text.Count > 0)
                    {
                        string s_commands = CommonClass.SetDrawTextCMD(task.list_water_text);
                        if (s_commands != null)
                        {
                            if (string.IsNullOrEmpty(sep1))
                            {
                                complex_filter_v = string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}]", input_index, task.video_stream);
                            }
                            complex_filter_v = complex_filter_v + sep1 + string.Format(CultureInfo.InvariantCulture, "sendcmd=f='{0}',drawtext=text=", s_commands.Replace("\\", "\\\\").Replace(":", "\\:"));
                            sep1 = string.Format("[dt{0}],[dt{0}]",input_index);
                        }
                    }
                }


                // Closes the video chain under [v{input}] and records that label in end_flag. With
                // no filter, the raw "[input:v:stream] " label is recorded instead, which
                // SetConvertParam recognises by its ":v:".
                if (!string.IsNullOrEmpty(sep1))
                {
                    sep1 = string.Format(CultureInfo.InvariantCulture, "[v{0}],", input_index);
                    complex_filter_v += sep1;
                    end_flag = end_flag + string.Format(CultureInfo.InvariantCulture, "[v{0}] ", input_index);
                }
                else
                {
                    end_flag = end_flag + string.Format(CultureInfo.InvariantCulture, "[{0}:v:{1}] ", input_index, task.video_stream);
                }
            }

            if (task.audio_stream != -1)
            {
                // As with video, a copy audio encoder skips every audio filter, and only the raw
                // label is recorded.
                if (task.out_acname == null || string.Compare(task.out_acname, "copy") != 0)//修复拷贝时pix_format等参数问题
                {
                    // Unlike GetAudioIndex this defaults to 0, so an audio_stream missing from
                    // audioList reads the first audio stream.
                    int audio_index = 0;
                    foreach (StreamInfo audio_item in task.audioList)
                    {
                        if (audio_item.stream_index == task.audio_stream)
                        {
                            audio_index = audio_item.index;
                            break;
                        }
                    }

                    //变速
                    if (task.pts_rate.CompareDouble(1) != 0)
                    {
                        if (string.IsNullOrEmpty(sep))
                        {
                            complex_filter_a = complex_filter_a + sep + string.Format(CultureInfo.InvariantCulture, "[{0}:a:{1}]", input_index, audio_index);
                        }
                        // asetrate relabels the sample rate as in_samplerate times pts_rate, e.g.
                        // 44100 at 1.5 gives asetrate=66150, which changes speed and pitch
                        // together.
                        complex_filter_a = complex_filter_a + sep + string.Format(CultureInfo.InvariantCulture, "asetrate={0}", task.in_samplerate * task.pts_rate);
                        sep = string.Format("[asetrate{0}],[asetrate{0}]",input_index);
                    }
                    // volume is a factor, so 80 percent gives volume=0.8.
                    if (task.volume != 100)
                    {
                        if (string.IsNullOrEmpty(sep))
                        {
                            complex_filter_a = complex_filter_a + sep + string.Format(CultureInfo.InvariantCulture, "[{0}:a:{1}]", input_index, audio_index);
                        }
                        complex_filter_a = complex_filter_a + sep + string.Format(CultureInfo.InvariantCulture, "volume={0}", task.volume / 100d);
                        sep = string.Format("[volume{0}],[volume{0}]",input_index);
                    }
                    if (task.adelay != 0)
                    {
                        // Uses the same per-clip length as the video trim, held as a double here.
                        double duration = _duration;
                        if (task.clip_time_list != null && task.clip_time_list.Count > 0)
                        {
                            duration = task.clip_time_list[input_index].clip_duration;
                        }

                        if (string.IsNullOrEmpty(sep))
                        {
                            complex_filter_a = complex_filter_a + sep + string.Format(CultureInfo.InvariantCulture, "[{0}:a:{1}]", input_index, audio_index);
                        }

                        // The audio trim mirrors the video trim. A positive adelay keeps audio
                        // from 0 and ends it early. A negative adelay starts audio at -adelay
                        // seconds. With adelay -1,500,000 and duration 10,000,000 this gives
                        // atrim=1.5:10, the same length as the video's trim=0:8.5.
                        complex_filter_a = complex_filter_a + sep + string.Format(CultureInfo.InvariantCulture, "atrim={0}:{1},asetpts=PTS-STARTPTS", task.adelay > 0 ? 0 : -_adelay / 1000000.0, task.adelay > 0 ? (duration - task.adelay) / 1000000 : duration / 1000000, input_index);
                        sep = string.Format("[adelay{0}],[adelay{0}]",input_index);
                    }
                    // apad appends endless silence; SetConvertParam adds -t for the VideoAndAudio
                    // case that requests it.
                    if (bapad)
                    {
                        if (string.IsNullOrEmpty(sep))
                        {
                            complex_filter_a = complex_filter_a + sep + string.Format(CultureInfo.InvariantCulture, "[{0}:a:{1}]", input_index, audio_index);
                        }
                        complex_filter_a = complex_filter_a + sep + "apad";
                        sep = string.Format("[apad{0}],[apad{0}]",input_index);
                    }
                }

                // Unfiltered audio is labelled by its id over all streams, e.g. audio_stream 1
                // gives "[0:1] ", while filtered chains start from the per-type "[0:a:N]" and end
                // as "[a{input}] ".
                if (string.IsNullOrEmpty(sep))
                {
                    end_flag = end_flag + string.Format(CultureInfo.InvariantCulture, "[{0}:{1}] ", input_index, task.audio_stream);
                }
                else
                {
                    sep = string.Format(CultureInfo.InvariantCulture, "[a{0}],", input_index);
                    complex_filter_a += sep;
                    end_flag = end_flag + string.Format(CultureInfo.InvariantCulture, "[a{0}] ", input_index);
                }
            }


            // Video chain first, then audio; each ends with a comma, so the next input's chains
            // follow directly.
            complex_filter = complex_filter + complex_filter_v + complex_filter_a;

            return 0;
            #endregion
        }
        #endregion

        #region ffplay
        /// <summary>
        /// Builds ffplay arguments. Filters are joined into one -vf string and one -af string: the
        /// first filter in each adds the option name and resets s_param, and the collected string
        /// is added once at the end of its block. Returns null only when the 3D filter fails. It
        /// shares sub_info, last_stream and the crop rectangle with the converters and changes them
        /// the same way.
        /// </summary>
        internal List<string> GetPlayCmdargv()
        {
            List<string> cmdargv = new List<string>();

            //路径
            string s_param = "ffplay.exe";
            cmdargv.Add(s_param);

            //preview merge
            if (_external_audioinfo != null && _audio_stream == -1)
            {
                // A merge preview opens the video and the external audio through a lavfi graph
                // whose outputs are labelled out0 and out1, the names the lavfi device reads as
                // its streams; both paths are escaped for filter syntax.
                s_param = "-f";
                cmdargv.Add(s_param);
                cmdargv.Add("lavfi");
                cmdargv.Add(string.Format(CultureInfo.InvariantCulture, "movie='{0}'[out0];amovie='{1}'[out1]", _in_file.Replace("\\", "\\\\").Replace(":", "\\:"), _external_audioinfo.audio_path.Replace("\\", "\\\\").Replace(":", "\\:")));
            }

            if (_video_stream != -1)
            {
                string sep = "";
                //3d
                if (_info_3D != null)
                {
                    // A null 3D parameter aborts the preview and an empty one adds nothing; the 3D
                    // chain joins the next filter through a [3d] label.
                    string param_3d = _info_3D.VideoTo3DParam(this);
                    if (param_3d == null)
                    {
                        Log.E("{0} set filter 3d error:srctype={1},dsttype={2}", _in_file, _info_3D.src_type, _info_3D.dst_type);
                        return null;
                    }
                    if (string.Compare("", param_3d) != 0)
                    {
                        if (string.IsNullOrEmpty(sep))
                        {
                            s_param = "-vf";
                            cmdargv.Add(s_param);
                            s_param = "";
                        }
                        s_param = s_param + sep + param_3d;
                        sep = "[3d],[3d]";
                    }
                }
                //裁剪快捷操作
                if (_crop_rect.Width != 0 && _crop_rect.Height != 0)
                {
                    if (string.IsNullOrEmpty(sep))
                    {
                        s_param = "-vf";
                        cmdargv.Add(s_param);
                        s_param = "";
                    }
                    // Odd crop sizes are rounded down to even on the field itself, as in
                    // conversion, e.g. 641x361 to 640x360.
                    if (_crop_rect.Width % 2 != 0 || _crop_rect.Height % 2 != 0)
                    {
                        _crop_rect = new Rectangle(_crop_rect.X, _crop_rect.Y, _crop_rect.Width % 2 == 0 ? _crop_rect.Width : _crop_rect.Width - 1, _crop_rect.Height % 2 == 0 ? _crop_rect.Height : _crop_rect.Height - 1);
                    }

                    s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "crop={0}:{1}:{2}:{3}", _crop_rect.Width, _crop_rect.Height, _crop_rect.X, _crop_rect.Y);
                    sep = ",";
                }

                //内嵌图片字幕处理
                int in_subtitle_stream;
                // Only text subtitles are handled here. They are extracted to the same
                // sub_temp_path as in conversion and reused while subtitle_stream equals
                // last_stream; image subtitles add nothing to the preview.
                bool b_image_subtitle = SubtitleInfo.ISImageSubtitle(_subtitle_stream, _subList, out in_subtitle_stream);
                if (in_subtitle_stream >= 0 && !b_image_subtitle)
                {
                    if (_subList[in_subtitle_stream].codec_id != AVCodecID.AV_CODEC_ID_NONE)
                    {
                        if (_sub_info == null)
                        {
                            _sub_info = new SubtitleInfo();
                        }
                        if (last_stream != _subtitle_stream)
                        {
                            sub_temp_path = SubtitleInfo.GetTem_embeddedsubtitle(_in_file, in_subtitle_stream);
                        }
                        if (sub_temp_path != null)
                        {
                            _sub_info.sub_temp_path = sub_temp_path;
                            _sub_info.sub_embedded_text = true;
                            _sub_info.subtitles_type = "ass";
                            last_stream = _subtitle_stream;
                        }
                        else
                        {
                            sub_info = null;
                        }
                    }
                    else
                    {
                        Log.W(string.Format("subtitle subtitle_stream:{0} codec_id == AVCodecID.AV_CODEC_ID_NONE", _subtitle_stream));
                    }
                }
                // Same external subtitle preparation as in SetTaskComplexFilter: rewrite or retime
                // on change, choose "ass" or "subtitles" from the temp file's extension, and reset
                // last_stream.
                if (_subtitle_stream == -1 && _sub_info != null && File.Exists(_sub_info.subtitles_path))
                {
                    _sub_info.sub_embedded_text = false;
                    bool b_error = false;
                    //字幕预处理
                    if (_sub_info.change == true)
                    {
                        if (_sub_info.forward_backward_time == 0)
                        {
                            _sub_info.sub_temp_path = _sub_info.CreateUTF8Subtitle();
                        }
                        else
                        {
                            _sub_info.SetSubtitleTime();
                        }

                        _sub_info.change = false;
                        if (!File.Exists(_sub_info.sub_temp_path))
                        {
                            Log.E("create temp subtitles error!");
                            b_error = true;
                        }
                    }
                    string file_ext = Path.GetExtension(_sub_info.sub_temp_path);

                    if (string.IsNullOrEmpty(file_ext))
                    {
                        Log.E("error subtitles format!");
                        b_error = true;
                    }
                    
                    if(!b_error)
                    {
                        if (string.Compare(file_ext, ".ass") != 0)
                        {
                            _sub_info.subtitles_type = "subtitles";
                        }
                        else
                        {
                            _sub_info.subtitles_type = "ass";
                        }
                        last_stream = -1;
                    }
                }
                //视频色彩校正滤镜

                if (_contrast != 0 || _brightness != 0 || _saturation != 0)
                {
                    if (string.IsNullOrEmpty(sep))
                    {
                        s_param = "-vf";
                        cmdargv.Add(s_param);
                        s_param = "";
                    }
                    // Same eq2 mapping as in conversion, e.g. saturation 50 gives a factor of 2.
                    s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "mp=eq2=1.0:{0}:{1}:{2}:1.0:1.0:1.0", _contrast / 100d + 1, _brightness / 100d, _saturation < 0 ? 1d - _saturation / -100d : _saturation / 50d + 1);
                    sep = ",";
                }

                //视频旋转滤镜
                if (_transpose >= 0 && _transpose <= 3)
                {
                    if (string.IsNullOrEmpty(sep))
                    {
                        s_param = "-vf";
                        cmdargv.Add(s_param);
                        s_param = "";
                    }
                    // Same rotation as in conversion; 1 and 3 also swap width and height.
                    if (_transpose == 1 || _transpose == 3)
                    {
                        s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "rotate={0}*PI/2.0:ow=ih:oh=iw", _transpose);
                    }
                    else
                    {
                        s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "rotate={0}*PI/2.0", _transpose);
                    }
                    sep = ",";
                }
                if (_hflip)
                {
                    if (string.IsNullOrEmpty(sep))
                    {
                        s_param = "-vf";
                        cmdargv.Add(s_param);
                        s_param = "";
                    }
                    s_param = s_param + sep + "hflip";
                    sep = ",";
                }
                if (_vflip)
                {
                    if (string.IsNullOrEmpty(sep))
                    {
                        s_param = "-vf";
                        cmdargv.Add(s_param);
                        s_param = "";
                    }
                    s_param = s_param + sep + "vflip";
                    sep = ",";
                }
                // e.g. pts_rate 2.0 gives setpts=0.5*PTS.
                if (_pts_rate.CompareDouble(1.0) != 0)
                {
                    if (string.IsNullOrEmpty(sep))
                    {
                        s_param = "-vf";
                        cmdargv.Add(s_param);
                        s_param = "";
                    }
                    s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "setpts={0}*PTS", 1.0 / _pts_rate);
                    sep = ",";
                }

                //宽高比处理
                double aspect_ratio = 0;
                // Picks the target ratio in the same order as SetTaskComplexFilter.
                if (!string.IsNullOrEmpty(_aspect_ratio))
                {
                    if (!double.TryParse(_aspect_ratio, NumberStyles.Number, CultureInfo.InvariantCulture, out aspect_ratio))
                    {
                        aspect_ratio = 0;
                        Log.E("Parse aspect_ratio error!");
                    }
                }
                if (string.IsNullOrEmpty(_aspect_ratio))
                {
                    if (_crop_rect.Width > 0 && _crop_rect.Height > 0)
                    {
                        if (_crop_rect.Width != _reso_w || _crop_rect.Height != _reso_h)
                        {
                            aspect_ratio = (double)_crop_rect.Width / _crop_rect.Height;
                        }
                    }
                }
                if (aspect_ratio <= 0)
                {
                    if (in_display_aspect_ratio > 0)
                    {
                        aspect_ratio = in_display_aspect_ratio;
                    }
                    else
                    {
                        aspect_ratio = (double)in_reso_w / in_reso_h;
                    }
                }
                if (aspect_ratio > 0)
                {
                    if (_transpose == 1 || _transpose == 3)
                    {
                        aspect_ratio = 1 / aspect_ratio;
                    }
                    Rectangle rect_r = new Rectangle();
                    if (CommonClass.GetCropRect(ref  rect_r, out_reso_w, out_reso_h, aspect_ratio) < 0)
                    {
                        Log.E("get aspect rect error!");
                        rect_r = new Rectangle(0, 0, out_reso_w, out_reso_h);
                    }
                    // Set whenever a ratio was found, so the setdar filter below follows in that
                    // case.
                    _display_aspect_ratio = ((double)out_reso_w / out_reso_h).ToString(CultureInfo.InvariantCulture);
                    // Preview adds scale and pad only when the fitted area is offset. Otherwise,
                    // if its size differs from the input, it scales straight to the output size,
                    // e.g. rect_r (0,0,1280,720) for a 1920x1080 source gives scale=1280:720.
                    if (rect_r.X != 0 || rect_r.Y != 0)
                    {
                        if (string.IsNullOrEmpty(sep))
                        {
                            s_param = "-vf";
                            cmdargv.Add(s_param);
                            s_param = "";
                        }
                        s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "scale={0}:{1},pad={2}:{3}:{4}:{5}", rect_r.Width, rect_r.Height, out_reso_w, out_reso_h, rect_r.X, rect_r.Y);
                        sep = "[sp],[sp]";
                    }
                    else if (rect_r.Width != in_reso_w || rect_r.Height != in_reso_h)
                    {
                        if (string.IsNullOrEmpty(sep))
                        {
                            s_param = "-vf";
                            cmdargv.Add(s_param);
                            s_param = "";
                        }
                        s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "scale={0}:{1}", out_reso_w, out_reso_h);
                        sep = "[sp],[sp]";
                    }
                }

                // Same text watermark filter as in conversion.
                if (_list_water_text != null && _list_water_text.Count > 0)
                {
                    string s_commands = CommonClass.SetDrawTextCMD(_list_water_text);
                    if (s_commands != null)
                    {
                        if (string.IsNullOrEmpty(sep))
                        {
                            s_param = "-vf";
                            cmdargv.Add(s_param);
                            s_param = "";
                        }
                        s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "sendcmd=f='{0}',drawtext=text=", s_commands.Replace("\\", "\\\\").Replace(":", "\\:"));
                        sep = ",";
                    }
                }

                //显示比例失真处理
                if (!string.IsNullOrEmpty(_display_aspect_ratio))
                {
                    if (string.IsNullOrEmpty(sep))
                    {
                        s_param = "-vf";
                        cmdargv.Add(s_param);
                        s_param = "";
                    }
                    // Fixes the display ratio to the output size, e.g. setdar=dar=1280:720.
                    s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "setdar=dar={0}:{1}", out_reso_w, out_reso_h);
                    sep = ",";
                }

                // The whole chain goes in as one argument after the -vf added by its first filter.
                if (!string.IsNullOrEmpty(sep))
                {
                    cmdargv.Add(s_param);
                }
            }
            else
            {
                s_param = "-vn";
                cmdargv.Add(s_param);
            }
            // Audio filters apply when the input has an audio stream or an external file supplies
            // one; the condition equals _audio_stream != -1 || _external_audioinfo != null.
            if (_audio_stream != -1 || (_audio_stream == -1 && _external_audioinfo != null))
            {
                string sep = "";

                //变速
                if (_pts_rate.CompareDouble(1.0) != 0)
                {
                    // A sample rate of 0 or less cannot be scaled, so for audio the speed change
                    // is logged and skipped; rates below 8000 only log a warning.
                    if (_in_samplerate <= 0)
                    {
                        Log.E("_in_samplerate = " + _in_samplerate);
                    }
                    else
                    {
                        if (_in_samplerate < 8000)
                        {
                            Log.W("_in_samplerate = " + _in_samplerate);
                        }

                        if (string.IsNullOrEmpty(sep))
                        {
                            s_param = "-af";
                            cmdargv.Add(s_param);
                            s_param = "";
                        }
                        if (!string.IsNullOrEmpty(_in_acname))
                        {
                            // wmav1 or wmav2 audio, or any .avs input, is first converted to a
                            // stereo layout, e.g. "aformat=channel_layouts=stereo,asetrate=88200".
                            if (string.Compare(_in_acname, "wmav1", true) == 0 || string.Compare(_in_acname, "wmav2", true) == 0 || string.Compare(Path.GetExtension(_in_file), ".avs", true) == 0)
                            {
                                s_param = s_param + sep + "aformat=channel_layouts=stereo,";
                            }
                        }
                        s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "asetrate={0}", _in_samplerate * _pts_rate);
                        sep = ",";
                    }
                }
                //音量大小调节
                if (_volume != 100)
                {
                    if (string.IsNullOrEmpty(sep))
                    {
                        s_param = "-af";
                        cmdargv.Add(s_param);
                        s_param = "";
                    }
                    s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "volume={0}", _volume / 100d);
                    sep = ",";
                }
                //音视频延迟
                if (_adelay != 0)
                {
                    if (string.IsNullOrEmpty(sep))
                    {
                        s_param = "-af";
                        cmdargv.Add(s_param);
                        s_param = "";
                    }
                    // Shifts audio timestamps by adelay seconds, with /TB turning seconds into
                    // time-base units: 2,000,000 gives asetpts=PTS+2/TB and -1,500,000 gives
                    // PTS-1.5/TB, the minus coming from the number itself.
                    s_param = s_param + sep + string.Format(CultureInfo.InvariantCulture, "asetpts=PTS{0}{1}/TB", _adelay > 0 ? "+" : "", _adelay / 1000000.0);
                    sep = ",";
                }
                if (!string.IsNullOrEmpty(sep))
                {
                    cmdargv.Add(s_param);
                }
            }
            else
            {
                s_param = "-an";
                cmdargv.Add(s_param);
            }

            //设置字幕显示分辨率
            if (_sub_info != null)
            {
                // Sizes the subtitle renderer from the output size getters, which fall back to the
                // input size when no output size is set.
                _sub_info.subtitle_params.pPlayResX = out_reso_w.ToString(CultureInfo.InvariantCulture);
                _sub_info.subtitle_params.pPlayResY = out_reso_h.ToString(CultureInfo.InvariantCulture);
            }

            // Preview turns off subtitles whenever no embedded stream is chosen, even if an
            // external file is set, or when an embedded text subtitle was extracted.
            if (_subtitle_stream == -1 || (_sub_info != null && _sub_info.sub_embedded_text))
            {
                s_param = "-sn";
                cmdargv.Add(s_param);
            }

            return cmdargv;
        }
        #endregion

    }
}
