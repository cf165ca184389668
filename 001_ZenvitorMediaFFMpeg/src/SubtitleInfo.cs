using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Zenvitor.Infrastructure.Utility;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// Size the subtitles are laid out for (the output size), as text.
    /// </summary>
    [Serializable]
    public struct SubtitleParams
    {
        public string pPlayResX;
        public string pPlayResY;
    }

    /// <summary>
    /// Subtitles burnt into the video: an external file (subtitles_path) or an embedded text
    /// stream extracted to a temporary file. sub_temp_path is the file the filter reads,
    /// subtitles_type the filter ("subtitles" or "ass").
    /// </summary>
    [Serializable]
    public class SubtitleInfo
    {
        public string subtitles_path;
        public string sub_temp_path;
        public string subtitles_type;
        /// <summary>index of the embedded stream in ConvertTask.subList</summary>
        public int sub_index = -1;
        public bool sub_embedded_text;
        /// <summary>set when subtitles_path or forward_backward_time changed and sub_temp_path must be made again</summary>
        public bool change = true;
        /// <summary>milliseconds the subtitles are moved by (negative: earlier)</summary>
        public long forward_backward_time;
        public SubtitleParams subtitle_params;

        private static string TempDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "Zenvitor", "Subtitles");
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Writes a UTF-8 copy of subtitles_path (read by its byte order mark, else in the
        /// system's encoding) and returns its path; null on failure.
        /// </summary>
        public string CreateUTF8Subtitle()
        {
            try
            {
                string text;
                using (StreamReader sr = new StreamReader(subtitles_path, Encoding.Default, true))
                    text = sr.ReadToEnd();
                string path = Path.Combine(TempDir(), Guid.NewGuid().ToString("N") + Path.GetExtension(subtitles_path));
                File.WriteAllText(path, text, new UTF8Encoding(false));
                return path;
            }
            catch (Exception ex)
            {
                Log.E(ex);
                return null;
            }
        }

        /// <summary>
        /// Makes the UTF-8 copy with every time (00:00:01,000 in srt, 0:00:01.00 in ass) moved by
        /// forward_backward_time, no earlier than 0, and sets sub_temp_path to it.
        /// </summary>
        public void SetSubtitleTime()
        {
            sub_temp_path = CreateUTF8Subtitle();
            if (sub_temp_path == null)
                return;
            string text = Regex.Replace(File.ReadAllText(sub_temp_path), @"\b(\d{1,2}):(\d{2}):(\d{2})([,.])(\d{2,3})\b", m =>
            {
                int frac = m.Groups[5].Length;
                long ms = ((long.Parse(m.Groups[1].Value) * 60 + long.Parse(m.Groups[2].Value)) * 60 + long.Parse(m.Groups[3].Value)) * 1000
                    + long.Parse(m.Groups[5].Value) * (frac == 2 ? 10 : 1) + forward_backward_time;
                ms = Math.Max(ms, 0);
                return string.Format(CultureInfo.InvariantCulture, "{0}:{1:D2}:{2:D2}{3}{4}", (ms / 3600000).ToString(new string('0', m.Groups[1].Length)), ms / 60000 % 60, ms / 1000 % 60, m.Groups[4].Value,
                    frac == 2 ? (ms % 1000 / 10).ToString("D2") : (ms % 1000).ToString("D3"));
            });
            File.WriteAllText(sub_temp_path, text, new UTF8Encoding(false));
        }

        /// <summary>
        /// Finds the embedded subtitle stream (file index subtitle_stream) in subList: in_sub is
        /// its list index or -1. True when that stream is a picture (bitmap) subtitle.
        /// </summary>
        public static bool ISImageSubtitle(int subtitle_stream, List<StreamInfo> subList, out int in_sub)
        {
            in_sub = subList == null ? -1 : subList.FindIndex(s => s.stream_index == subtitle_stream);
            return in_sub >= 0 && CommonClass.IS_SUBTITLE_BITMAP(subList[in_sub].codec_id);
        }

        /// <summary>
        /// Extracts the in_sub-th subtitle stream of in_file to a temporary .ass file and returns
        /// its path; null on failure.
        /// </summary>
        public static string GetTem_embeddedsubtitle(string in_file, int in_sub)
        {
            string path = Path.Combine(TempDir(), Guid.NewGuid().ToString("N") + ".ass");
            ConvertTask task = new ConvertTask() { in_file = in_file, out_file = path, subtitle_stream = in_sub, convert_type = ConvertType.ExtracSubtitle };
            VideoConvert vc = new VideoConvert();
            vc.ResourceCleanupRegister(task);
            return vc.VideoConvertInit(task) >= 0 ? path : null;
        }
    }
}
