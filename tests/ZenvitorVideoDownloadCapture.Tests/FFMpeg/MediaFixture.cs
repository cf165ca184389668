/*
 * Shared by the "FFMpeg" collection, so the media is made once for all its test classes. The
 * constructor makes a unique temporary folder and writes the media there with the ffmpeg command
 * line. It adds a text file that is not media and then sets up the library. Dispose deletes the
 * folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;
using Zenvitor.Media.FFMpeg;

namespace Zenvitor.Tests.FFMpeg
{
    /// <summary>
    /// Media made with ffmpeg -f lavfi into a temporary folder, and the library initialised.
    /// </summary>
    public class MediaFixture : IDisposable
    {
        /// <summary>
        /// The GUID keeps parallel or repeated runs from sharing files.
        /// </summary>
        public readonly string Dir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "zv-ffmpeg-" + Guid.NewGuid().ToString("N"));

        /// <summary>2 s, h264 320x240 25 fps + aac 44.1 kHz</summary>
        public string Video { get { return Path("a.mp4"); } }
        /// <summary>3 s tone, mp3</summary>
        public string Tone { get { return Path("tone.mp3"); } }
        /// <summary>30 s video, for stopping a run</summary>
        public string Long { get { return Path("long.mp4"); } }

        public MediaFixture()
        {
            Directory.CreateDirectory(Dir);
            Make("-f lavfi -i testsrc=size=320x240:rate=25:duration=2 -f lavfi -i sine=frequency=440:duration=2 -c:v libx264 -pix_fmt yuv420p -c:a aac a.mp4");
            // Stream copies of a.mp4 give the concatenation tests two inputs of the same 2 s
            // length in each container.
            Make("-i a.mp4 -c copy b.mp4");
            Make("-i a.mp4 -c copy a.ts");
            Make("-i a.mp4 -c copy b.ts");
            Make("-f lavfi -i sine=frequency=880:duration=3 -c:a libmp3lame tone.mp3");
            // The ultrafast preset keeps making the 30 s file quick.
            Make("-f lavfi -i testsrc=size=320x240:rate=25:duration=30 -c:v libx264 -preset ultrafast long.mp4");
            File.WriteAllText(Path("notmedia.txt"), "not a media file");
            // The library is set up only after every file exists.
            CommonClass.InitFFMpegDll(false);
        }

        public string Path(string name)
        {
            return System.IO.Path.Combine(Dir, name);
        }

        public void Make(string args)
        {
            // Runs in Dir, so bare file names resolve there; -y overwrites and -nostdin keeps
            // ffmpeg from reading input.
            ProcessStartInfo psi = new ProcessStartInfo("ffmpeg", "-hide_banner -loglevel error -nostdin -y " + args) { WorkingDirectory = Dir, UseShellExecute = false };
            using (Process p = Process.Start(psi))
            {
                p.WaitForExit();
                // A nonzero exit fails the test or the fixture at once.
                Assert.Equal(0, p.ExitCode);
            }
        }

        /// <summary>
        /// A probed task for file.
        /// </summary>
        public static ConvertTask Probe(string file, bool bmi = true)
        {
            ConvertTask task = new ConvertTask() { in_file = file };
            // bmi is passed through unchanged; anything but 0 fails the test.
            Assert.Equal(0, CommonClass.CheckInputMedia(task, bmi));
            return task;
        }

        public void Dispose()
        {
            // Errors while deleting are swallowed, so cleanup cannot fail the run.
            try { Directory.Delete(Dir, true); } catch (Exception) { }
        }
    }

    /// <summary>
    /// The name must match the Collection attributes on the test classes for them to share one
    /// MediaFixture.
    /// </summary>
    [CollectionDefinition("FFMpeg")]
    public class FFMpegCollection : ICollectionFixture<MediaFixture>
    {
    }
}
