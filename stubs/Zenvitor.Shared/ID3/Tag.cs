// Stand-in for the maker's Zenvitor.Utils.ID3 library: reads the tag (and, when asked, the audio
// properties) of a media file and writes it to another one, through the TagLibSharp package.
using System;
using Zenvitor.Infrastructure.Utility;

namespace Zenvitor.Utils.ID3
{
    public static class Tag
    {
        /// <summary>
        /// The file's tag, with its audio properties when readProperties is set; null when the
        /// file can't be read.
        /// </summary>
        public static ID3Tag GetTag(string path, bool readProperties)
        {
            try
            {
                using (TagLib.File file = TagLib.File.Create(path, readProperties ? TagLib.ReadStyle.Average : TagLib.ReadStyle.None))
                {
                    TagLib.Tag t = file.Tag;
                    ID3Tag tag = new ID3Tag() { Title = t.Title, Artists = t.Performers, Album = t.Album, Comment = t.Comment, Genres = t.Genres, Year = t.Year, Track = t.Track, Pictures = t.Pictures };
                    if (readProperties && file.Properties != null)
                    {
                        tag.AudioBitrate = file.Properties.AudioBitrate;
                        tag.AudioChannels = file.Properties.AudioChannels;
                        tag.AudioSampleRate = file.Properties.AudioSampleRate;
                        tag.AudioDuration = file.Properties.Duration.TotalSeconds;
                    }
                    return tag;
                }
            }
            catch (Exception ex)
            {
                Log.E(ex);
                return null;
            }
        }

        /// <summary>
        /// Writes the tag into the file (ID3v2 for mp3). The duration goes into the TLEN frame;
        /// bitrate, channels and sample rate belong to the audio stream and are not written.
        /// </summary>
        public static bool SaveTag(string path, ID3Tag tag)
        {
            try
            {
                using (TagLib.File file = TagLib.File.Create(path))
                {
                    TagLib.Tag t = file.Tag;
                    t.Title = tag.Title;
                    t.Performers = tag.Artists;
                    t.Album = tag.Album;
                    t.Comment = tag.Comment;
                    t.Genres = tag.Genres;
                    t.Year = tag.Year;
                    t.Track = tag.Track;
                    if (tag.Pictures != null)
                        t.Pictures = tag.Pictures;
                    TagLib.Id3v2.Tag id3 = file.GetTag(TagLib.TagTypes.Id3v2, false) as TagLib.Id3v2.Tag;
                    if (id3 != null && tag.AudioDuration > 0)
                        id3.SetTextFrame("TLEN", ((long)(tag.AudioDuration * 1000)).ToString());
                    file.Save();
                }
                return true;
            }
            catch (Exception ex)
            {
                Log.E(ex);
                return false;
            }
        }
    }
}
