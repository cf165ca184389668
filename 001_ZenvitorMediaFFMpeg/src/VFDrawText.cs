using System;
using System.Globalization;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// A text watermark shown from StartTime to EndTime (seconds; EndTime 0: to the end).
    /// </summary>
    [Serializable]
    public class VFDrawText
    {
        public string Text;
        public int X;
        public int Y;
        public int FontSize = 24;
        public string FontColor = "white";
        public double StartTime;
        public double EndTime;

        /// <summary>
        /// The drawtext options for this text, e.g. "text=Hello:x=10:y=20:fontsize=24:fontcolor=white".
        /// </summary>
        public string GetDrawText()
        {
            if (string.IsNullOrEmpty(Text))
                return null;
            string text = Text.Replace("\\", "\\\\").Replace(":", "\\:").Replace("'", "\u2019");
            return string.Format(CultureInfo.InvariantCulture, "text={0}:x={1}:y={2}:fontsize={3}:fontcolor={4}", text, X, Y, FontSize, FontColor);
        }
    }
}
