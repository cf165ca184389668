/*
 * Checks the command lines that GetCmdargv builds for each ConvertType, and how VideoConvert.Adapt
 * rewrites an argument list. It also covers stream selection in CheckInputMedia, stopping a run
 * from another thread, and the time, number and crop helpers. Cmd joins the arguments with spaces,
 * so expected commands are compared as whole strings or as substrings. Probed tasks come from the
 * shared MediaFixture.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using Xunit;
using Zenvitor.Media.FFMpeg;

namespace Zenvitor.Tests.FFMpeg
{
    /// <summary>
    /// The rules the purposes rest on: the command line of each conversion kind, its adaptation to
    /// FFmpeg 5.1, stream selection, stopping a run, and the time and number helpers.
    /// </summary>
    [Collection("FFMpeg")]
    public class ConvertRulesTests
    {
        private readonly MediaFixture media;

        public ConvertRulesTests(MediaFixture media)
        {
            this.media = media;
        }

        /// <summary>
        /// Joins with single spaces, so an argument that itself contains spaces cannot be told
        /// apart in the result.
        /// </summary>
        private static string Cmd(ConvertTask task)
        {
            return string.Join(" ", task.GetCmdargv());
        }

        [Fact]
        public void GetCmdargv_BuildsTheCommandOfEachConvertType()
        {
            List<ClipTime> at2s = new List<ClipTime>() { new ClipTime() { start_time = 2000000 } };
            // For image capture, -ss comes before -i and takes the first clip's start_time
            // unchanged, and a single image2 frame is written.
            Assert.Equal("ffmpeg.exe -ss 2000000 -i in.mp4 -y -f image2 -vframes 1 out.jpg",
                Cmd(new ConvertTask() { in_file = "in.mp4", out_file = "out.jpg", clip_time_list = at2s, convert_type = ConvertType.CaptureImage }));
            // subtitle_stream is an index among subtitle streams only, so 1 becomes "-map 0:s:1".
            Assert.Equal("ffmpeg.exe -i in.mkv -map 0:s:1 out.ass",
                Cmd(new ConvertTask() { in_file = "in.mkv", out_file = "out.ass", subtitle_stream = 1, convert_type = ConvertType.ExtracSubtitle }));
            // A list file goes through the concat demuxer with -safe 0; a "concat:" input is
            // passed on as it is; both copy the streams.
            Assert.Equal("ffmpeg.exe -f concat -safe 0 -i list.txt -c copy out.mp4",
                Cmd(new ConvertTask() { in_file = "list.txt", out_file = "out.mp4", convert_type = ConvertType.ContactFiles }));
            Assert.Equal("ffmpeg.exe -i concat:a.ts|b.ts -c copy out.ts",
                Cmd(new ConvertTask() { in_file = "concat:a.ts|b.ts", out_file = "out.ts", convert_type = ConvertType.ContactFiles }));

            // External audio longer than the video is cut to it; shorter audio is padded when encoded.
            ConvertTask merge = new ConvertTask() { in_file = "v.mp4", out_file = "out.mp4", video_stream = 0, audio_stream = 0, duration = 2000000, out_vcname = "copy", out_acname = "copy", convert_type = ConvertType.ContactVideoandAudio };
            merge.external_audioinfo = new ExternalAudioInfo() { audio_path = "a.mp3", duration = 3000000 };
            // The audio lasts 3000000 µs and the video 2000000 µs, so the audio input gets -ss 0
            // -t 2000000.
            Assert.Equal("ffmpeg.exe -i v.mp4 -ss 0 -t 2000000 -i a.mp3 -map 0:v:0 -map 1:a:0 -vcodec copy -acodec copy -sn out.mp4", Cmd(merge));
            merge.external_audioinfo.duration = 1000000;
            merge.out_acname = "aac";
            // The audio now lasts 1 s and is encoded to aac, so it is padded with apad, and
            // -shortest ends the output with the video.
            Assert.Contains("-filter_complex [1:a:0]apad[a0] -map 0:v:0 -map [a0]", Cmd(merge));
            Assert.EndsWith("-shortest out.mp4", Cmd(merge));

            ConvertTask task = MediaFixture.Probe(media.Video);
            task.out_file = "out.mp3";
            task.video_stream = -1;
            task.out_acname = "mp3";
            // With only out_acname set, the command still carries bitrate 128000, rate 44100 and a
            // stereo layout, and -vn because video_stream is -1.
            Assert.EndsWith("-i " + media.Video + " -map 0:a:0 -vn -acodec mp3 -b:a 128000 -ar 44100 -channel_layout stereo -sn out.mp3", Cmd(task));

            task = MediaFixture.Probe(media.Video);
            task.out_file = "out.mp4";
            task.out_vcname = "libx264";
            task.out_acname = "aac";
            task.brightness = 20;
            // Two ranges, 0–1 s and 1–1.5 s, each become their own -ss/-t input of the same file
            // and are joined with concat n=2.
            task.clip_time_list = new List<ClipTime>() { new ClipTime() { start_time = 0, clip_duration = 1000000 }, new ClipTime() { start_time = 1000000, clip_duration = 500000 } };
            string cmd = Cmd(task);
            Assert.Contains("-ss 0 -t 1000000 -i " + media.Video + " -ss 1000000 -t 500000 -i " + media.Video, cmd);
            Assert.Contains("concat=n=2:v=1:a=1 [v] [a] -map [v] -map [a]", cmd);

            task.convert_type = ConvertType.Convert3D;
            task.info_3D = new Info3D() { src_type = "2d", dst_type = "arcg" };
            // 2d to arcg: the frame is split and stacked side by side, then stereo3d turns sbsl
            // into arcg.
            Assert.Contains("-filter_complex [0:v:0]split[l][r];[l][r]hstack,stereo3d=sbsl:arcg", Cmd(task));
        }

        [Theory]
        [InlineData(500000, "[0:v:0]trim=0.5:2,", "atrim=0:1.5,")]
        [InlineData(-500000, "[0:v:0]trim=0:1.5,", "atrim=0.5:2,")]
        public void GetCmdargv_AudioDelay_TrimsVideoAndAudioToOneLength(long adelay, string trim, string atrim)
        {
            ConvertTask task = MediaFixture.Probe(media.Video);
            task.out_file = "out.mp4";
            task.out_vcname = "libx264";
            task.out_acname = "aac";
            task.duration = 2000000;
            task.adelay = adelay;
            string cmd = Cmd(task);
            Assert.Contains(trim, cmd);
            Assert.Contains(atrim, cmd);
        }

        [Fact]
        public void GetCodecIDbyName_Mjpeg_IsTheIdOfAnMjpegStream()
        {
            // Written into the fixture folder, next to the shared media.
            media.Make("-f lavfi -i testsrc=size=64x48:rate=5:duration=1 -c:v mjpeg mjpeg.avi");
            Assert.Equal(MediaFixture.Probe(media.Path("mjpeg.avi")).video_info.codec_id, CommonClass.GetCodecIDbyName("mjpeg"));
        }

        [Fact]
        public void Adapt_FitsTheCommandToFFmpeg51()
        {
            ConvertTask task = new ConvertTask() { out_vbitrate = 900000 };
            List<string> args = VideoConvert.Adapt(new List<string>() { "-ss", "2000000", "-t", "1.5", "-i", "in.mp4", "-filter_complex", "[0:v:0]mp=eq2=1.0:1.2:0.2:1:1.0:1.0:1.0[v0]", "-vcodec", "libvpx", "-acodec", "libvo_aacenc ", "out.webm" }, task);
            // Adapt adds the leading flags and puts a "us" unit on the -ss value but not on -t. It
            // rewrites mp=eq2 as eq with named options and turns libvo_aacenc, trailing space
            // included, into aac. It also adds -b:v from out_vbitrate before the output.
            Assert.Equal("-hide_banner -nostdin -y -nostats -progress pipe:1 -ss 2000000us -t 1.5 -i in.mp4 -filter_complex [0:v:0]eq=gamma=1.0:contrast=1.2:brightness=0.2:saturation=1:gamma_r=1.0:gamma_g=1.0:gamma_b=1.0[v0] -vcodec libvpx -acodec aac -b:v 900000 out.webm", string.Join(" ", args));

            args = VideoConvert.Adapt(new List<string>() { "-f", "concat", "-safe", "0", "-i", "concat:a.dv|b.dv", "-c", "copy", "out.dv" }, task);
            // GetRange skips the six added leading flags; "-f concat -safe 0" is dropped for a
            // "concat:" input.
            Assert.Equal("-i concat:a.dv|b.dv -c copy out.dv", string.Join(" ", args.GetRange(6, args.Count - 6)));

            // Subtitles are burnt in after the video chain.
            task.sub_info = new SubtitleInfo() { subtitles_type = "subtitles", sub_temp_path = media.Path("notmedia.txt") };
            args = VideoConvert.Adapt(new List<string>() { "-i", "in.mp4", "-map", "0:v:0", "-map", "0:a:0", "out.mp4" }, task);
            // A subtitles sub_info replaces the video map with a filter_complex whose [vsub]
            // output is mapped instead.
            Assert.Equal("-i in.mp4 -filter_complex [0:v:0]subtitles=filename='" + media.Path("notmedia.txt") + "'[vsub] -map [vsub] -map 0:a:0 out.mp4", string.Join(" ", args.GetRange(6, args.Count - 6)));
        }

        [Fact]
        public void CheckInputMedia_SelectsTheBestStreamsAndListsTheOthers()
        {
            // Streams in the result: video 0, then audio 1 = the aac tone, 2 = anullsrc stereo 48
            // kHz (made default and English), 3 = the 300 Hz sine.
            media.Make("-i a.mp4 -f lavfi -i sine=frequency=300:duration=2 -f lavfi -t 2 -i anullsrc=cl=stereo:r=48000 -map 0:v -map 0:a -map 2:a -map 1:a -c:v copy -c:a aac -disposition:a:0 0 -disposition:a:1 default -metadata:s:a:1 language=eng multi.mkv");
            ConvertTask task = MediaFixture.Probe(media.Path("multi.mkv"));

            // FFmpeg's best audio (the default one) is selected and listed first; the per-kind index is kept.
            Assert.Equal(2, task.audio_stream);
            Assert.Equal("stereo", task.in_channel_layout);
            Assert.Equal(48000, task.in_samplerate);
            // stream_index counts every stream in the file, while index counts audio streams only,
            // so stream 2 is audio 1.
            Assert.Equal(new[] { 2, 1, 3 }, task.audioList.ConvertAll(s => s.stream_index).ToArray());
            Assert.Equal(new[] { 1, 0, 2 }, task.audioList.ConvertAll(s => s.index).ToArray());
            // The "eng" tag is given as the name "English".
            Assert.Equal("English", task.audioList[0].language);
            Assert.True(task.audioList.TrueForAll(s => s is AudioStreamInfo));
            Assert.Equal(25, task.video_info.in_framerate_tbr, 3);
        }

        [Fact]
        public void StopConvert_FromAnotherThread_EndsTheRunAsStopped()
        {
            // A 30 s source with high quality takes long enough for the stop to land mid-run.
            ConvertTask task = MediaFixture.Probe(media.Long);
            task.out_file = media.Path("stopped.mp4");
            task.out_vcname = "libx264";
            task.highquality = true;
            VideoConvert vc = new VideoConvert();
            // Each Converting event starts a thread that calls StopConvert.
            vc.VideoConvertProgressEvent += (data, e) =>
            {
                if (data.taskstate == Taskstate.Converting)
                    new Thread(vc.StopConvert).Start();
            };

            // The stopped run returns a negative result, and ConvertState ends as TASK_STOP.
            Assert.True(vc.VideoConvertInit(task) < 0);
            Assert.Equal(Taskstate.TASK_STOP, vc.ConvertState);
        }

        [Fact]
        public void TimeAndNumberHelpers()
        {
            // 90061001000 µs is 90061.001 s, which is 25 h 1 min 1.001 s; hours past 24 are not
            // wrapped.
            Assert.Equal("25:01:01.001", CommonClass.ConvertMicrosecondsToTime(90061001000));
            Assert.Equal("00:00:23.568", CommonClass.ConvertMillisecondToTime(23568));
            Assert.Equal("", CommonClass.ConvertMicrosecondsToTime(-1));
            // Values this close compare as equal, 0; a smaller first value gives -1.
            Assert.Equal(0, CommonClass.CompareDouble(29.970001, 29.97));
            Assert.Equal(-1, CommonClass.CompareDouble(1, 2));
            // The remainder is kept non-negative: -1 mod 5 gives 4.
            Assert.Equal(4, CommonClass.compute_mod(-1, 5));
            // A halfway value rounds away from zero: -2.5 gives -3.
            Assert.Equal(-3, CommonClass.rint(-2.5));
            // 3.2 s at 25 fps is 80 frames.
            Assert.Equal(80, CommonClass.GetVideoFrameCount(new ConvertTask() { duration = 3200000, in_framerate = 25 }));

            Rectangle rect = new Rectangle();
            Assert.Equal(0, CommonClass.GetCropRect(ref rect, 1920, 1080, 4.0 / 3));
            // For a 4:3 crop the width becomes 1080 × 4/3 = 1440, centred at x = (1920 − 1440) / 2
            // = 240.
            Assert.Equal(new Rectangle(240, 0, 1440, 1080), rect);
            // A zero width gives -1.
            Assert.Equal(-1, CommonClass.GetCropRect(ref rect, 0, 1080, 1));

            int n = 0;
            // Leading digits are parsed and the rest is ignored: "12px" gives 12, while "-x" has
            // no digits and gives false.
            Assert.True(CommonClass.atoi("12px", ref n));
            Assert.Equal(12, n);
            Assert.False(CommonClass.atoi("-x", ref n));
            int index;
            // Reads a 0x hex prefix: "0xff" is 255.
            Assert.Equal(255, CommonClass.ConvertToLong("0xff", out index, 0));
        }
    }
}
