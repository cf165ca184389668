using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Zenvitor.Infrastructure.Utility;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// A slideshow: each image shown DurationPerImage seconds on a Back_Width x Back_Height
    /// picture, with Audio_Path as sound. It is given to FFmpeg as an AviSynth script.
    /// </summary>
    [Serializable]
    public class InfoImagesToVideo
    {
        public int Back_Width = 1280;
        public int Back_Height = 720;
        /// <summary>only the first image, without sound (a preview)</summary>
        public bool PresentOneImage;
        public string Audio_Path;
        public List<ImageInfo> ListImages = new List<ImageInfo>();
        /// <summary>seconds</summary>
        public int DurationPerImage = 3;

        /// <summary>
        /// Writes the AviSynth script (25 fps) and returns its path; null when there is no image.
        /// bconvert: a script for the conversion, else for a preview (another file).
        /// </summary>
        public string ImagesToVideoAVS(bool bconvert)
        {
            if (ListImages == null || ListImages.Count == 0)
            {
                Log.E("ImagesToVideoAVS error: no image");
                return null;
            }
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("LoadPlugin(\"{0}{1}\")", System.Windows.Forms.Application.StartupPath, "\\avs\\plugins\\LSMASHSource.dll");
            sb.AppendLine();
            int count = PresentOneImage ? 1 : ListImages.Count;
            for (int i = 0; i < count; i++)
            {
                sb.AppendFormat("v{0}=ImageSource(\"{1}\",end={2},fps=25).ConvertToRGB32().LanczosResize({3},{4})", i, ListImages[i].Img_Path, DurationPerImage * 25 - 1, Back_Width, Back_Height);
                sb.AppendLine();
            }
            sb.Append("v=v0");
            for (int i = 1; i < count; i++)
                sb.Append("++v" + i);
            sb.AppendLine();
            if (!PresentOneImage && !string.IsNullOrEmpty(Audio_Path))
                sb.AppendLine(string.Format("v=AudioDub(v,LWLibavAudioSource(source=\"{0}\",layout=\"stereo\",rate=44100))", Audio_Path));
            sb.Append("v.ConvertToYV12()");
            string dir = Path.Combine(Path.GetTempPath(), "Zenvitor", "Video Converter Studio");
            Directory.CreateDirectory(dir);
            string path = Path.Combine(dir, bconvert ? "images.avs" : "images_preview.avs");
            File.WriteAllText(path, sb.ToString(), Encoding.Default);
            return path;
        }
    }
}
