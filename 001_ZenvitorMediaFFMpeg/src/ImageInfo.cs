/*
 * Plain serializable holder of per-image settings (source path, size, rotation or flip,
 * pan-and-zoom, transition effect, keep-original flag), with public fields filled directly by
 * callers.
 */
using System.Drawing;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// Image Info for generate video with image
    /// </summary>
    [global::System.Serializable]
    public class ImageInfo
    {
        public string Img_Path=null;
        public int Width = 0;
        public int Height = 0;
        public RotateFlipType RotateFlip = RotateFlipType.RotateNoneFlipNone;
        public LenPanZoom PanAndZoom = null;
        public ImageEffect Trans_Effect;
        public bool KeepOrigin = false;
    }
}
