// Stand-in for the maker's Zenvitor.Utils.ID3 library (tag data of an audio file); read and
// written through the TagLibSharp package, see Tag.cs.
namespace Zenvitor.Utils.ID3
{
    public class ID3Tag
    {
        public string Title;
        public string[] Artists;
        public string Album;
        public string Comment;
        public string[] Genres;
        public uint Year;
        public uint Track;
        public TagLib.IPicture[] Pictures;
        /// <summary>kbps</summary>
        public int AudioBitrate;
        public int AudioChannels;
        public int AudioSampleRate;
        /// <summary>seconds</summary>
        public double AudioDuration;
    }
}
