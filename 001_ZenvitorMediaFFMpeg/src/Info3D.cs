using System;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// A 2D/3D conversion. src_type and dst_type are FFmpeg stereo3d layouts (e.g. "sbsl" side by
    /// side, "abl" above-below, "arcg" red/cyan anaglyph); null or "2d" is a flat picture.
    /// </summary>
    [Serializable]
    public class Info3D
    {
        public string src_type;
        public string dst_type;

        private static bool Is2D(string type)
        {
            return string.IsNullOrEmpty(type) || string.Compare(type, "2d", true) == 0;
        }

        /// <summary>
        /// The -filter_complex graph for the conversion: "" when nothing changes, null when the
        /// target is flat but the source is not.
        /// </summary>
        public string VideoTo3DParam(ConvertTask task)
        {
            if (string.Compare(src_type ?? "", dst_type ?? "", true) == 0 || (Is2D(src_type) && Is2D(dst_type)))
                return "";
            string input = string.Format("[0:v:{0}]", task.video_stream < 0 ? 0 : task.video_stream);
            if (Is2D(dst_type))
                return null;
            // A flat picture is shown to both eyes.
            if (Is2D(src_type))
                return input + "split[l][r];[l][r]hstack,stereo3d=sbsl:" + dst_type;
            return input + "stereo3d=" + src_type + ":" + dst_type;
        }
    }
}
