using System;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// Pan and zoom of an image in a slideshow (ImageInfo.PanAndZoom).
    /// </summary>
    [Serializable]
    public class LenPanZoom
    {
    }

    /// <summary>
    /// Transition effect of an image in a slideshow (ImageInfo.Trans_Effect).
    /// </summary>
    [Serializable]
    public class ImageEffect
    {
    }
}
