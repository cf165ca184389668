/*
 * Runs one media file through the FFMpeg wrapper's operations in turn and reports how each step
 * went. Main checks its arguments, makes the output folder and sets up the library. It then probes
 * the file, captures a frame, joins the file to itself, converts its sound to mp3, merges that mp3
 * back into the video and makes a GIF. Every step's return value goes through Report, which counts
 * the failures that decide the exit code. The library is set up first and quit last, and the mp3
 * step must come before the merge that reads its output.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Zenvitor.Media.FFMpeg;

namespace Zenvitor.Media.FFMpeg.Example
{
    /// <summary>
    /// mono FFMpegExample.exe &lt;media file&gt; [output folder]
    /// Probes the file, shows its duration and media information, then writes into the output
    /// folder (default: "ffmpeg-example" beside the file) a picture of a frame, the file joined to
    /// itself, its sound as mp3, the video with that mp3 as its sound, and a GIF of its start.
    /// </summary>
    internal static class Program
    {
        private static int failures = 0;

        /// <summary>
        /// A negative ret counts as a failure. The output path is printed only on success and only
        /// when it is not null, so the probe passes null and prints just "ok".
        /// </summary>
        private static void Report(string purpose, int ret, string output)
        {
            Console.WriteLine("{0}: {1}{2}", purpose, ret < 0 ? "failed" : "ok", ret < 0 || output == null ? "" : " -> " + output);
            if (ret < 0)
                failures++;
        }

        private static int Main(string[] args)
        {
            if (args.Length < 1 || !File.Exists(args[0]))
            {
                Console.Error.WriteLine("usage: FFMpegExample.exe <media file> [output folder]");
                // Exit code 2 marks bad arguments, which keeps it apart from 1 for failed steps.
                return 2;
            }
            string input = Path.GetFullPath(args[0]);
            // With input /media/a.mp4 and no second argument, the output folder is
            // /media/ffmpeg-example.
            string dir = Path.GetFullPath(args.Length > 1 ? args[1] : Path.Combine(Path.GetDirectoryName(input), "ffmpeg-example"));
            string ext = Path.GetExtension(input);
            Directory.CreateDirectory(dir);
            CommonClass.InitFFMpegDll(false);

            ConvertTask probe = new ConvertTask() { in_file = input };
            Report("probe", CommonClass.CheckInputMedia(probe), null);
            Console.WriteLine("  format {0}; video stream {1}: {2} {3}x{4} {5} fps; audio stream {6}: {7} {8} Hz {9}",
                probe.in_fname, probe.video_stream, probe.in_vcname, probe.in_reso_w, probe.in_reso_h, probe.in_framerate,
                probe.audio_stream, probe.in_acname, probe.in_samplerate, probe.in_channel_layout);
            long duration = CommonClass.GetMediaDuration(input);
            Console.WriteLine("duration: {0}", CommonClass.ConvertMicrosecondsToTime(duration));
            Console.WriteLine(CommonClass.GetMediaInformation(input));

            string picture = Path.Combine(dir, "frame.jpg");
            // The frame is taken at half the duration, the middle of the file.
            Report("capture picture", CommonClass.CapturePicture(input, picture, duration / 2), picture);

            string joined = Path.Combine(dir, "joined" + ext);
            Report("join", CommonClass.ContactFiles(joined, new List<string>() { input, input }), joined);

            // Set up as the program's VideoFileHelper.ConvertVideoToAudio does.
            string mp3 = Path.Combine(dir, "sound.mp3");
            ConvertTask audio = new ConvertTask() { in_file = input, out_file = mp3 };
            CommonClass.CheckInputMedia(audio);
            // This is set after CheckInputMedia, which fills the stream fields, so the probe
            // cannot overwrite it.
            audio.video_stream = -1;
            audio.out_fname = ".mp3";
            audio.out_acname = "mp3";
            audio.out_channel_layout = "stereo";
            audio.out_abitrate = 192000;
            audio.out_samplerate = 44100;
            VideoConvert vc = new VideoConvert();
            vc.ResourceCleanupRegister(audio);
            vc.VideoConvertProgressEvent += (data, e) =>
            {
                // Progress is shown only while converting, and "\r" rewrites the same line. A
                // ratio of 0.5 prints as 50 %.
                if (data.taskstate == Taskstate.Converting)
                    Console.Write("\r  {0:P0}", data.currentTime / data.duration);
            };
            int ret = vc.VideoConvertInit(audio);
            // This ends the progress line before the result is printed.
            Console.WriteLine();
            Report("convert to mp3", ret, mp3);

            string merged = Path.Combine(dir, "merged" + ext);
            ConvertTask merge = new ConvertTask() { in_file = input, out_file = merged };
            CommonClass.CheckInputMedia(merge);
            // This reads the mp3 written above, so this step depends on the conversion having run.
            merge.external_audioinfo = new ExternalAudioInfo() { audio_path = mp3, duration = CommonClass.GetMediaDuration(mp3) };
            VideoConvert mvc = null;
            Report("merge video and audio", CommonClass.ContactVideoAndAudio(merge, (data, e) => { }, ref mvc, false), merged);

            string gif = Path.Combine(dir, "clip.gif");
            // The duration is in microseconds, as ConvertMicrosecondsToTime shows, so the GIF is
            // capped at 3 s. A 1.5 s file keeps its own 1,500,000.
            InfoVideoToGIF info = new InfoVideoToGIF() { Video_path = input, Gif_path = gif, Duration = Math.Min(duration, 3000000) };
            Report("make GIF", CommonClass.VideoToGIF(info, new VideoConvert()), gif);

            CommonClass.FFMpegQuit();
            // The exit code is 0 only if no reported step returned a negative value.
            return failures == 0 ? 0 : 1;
        }
    }
}
