/*
 * Calls the CommonClass and VideoConvert operations on real files made by MediaFixture. The files
 * are shared through the "FFMpeg" collection, so they are made once, and tests in that collection
 * do not run in parallel. Each test probes or converts a file and then checks the result by
 * probing it again with CheckInputMedia. Times are in microseconds and are compared with a
 * tolerance.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Xunit;
using Zenvitor.Media.FFMpeg;

namespace Zenvitor.Tests.FFMpeg
{
    /// <summary>
    /// The library's purposes as the program (VideoFileHelper) calls them, on Debian's FFmpeg.
    /// </summary>
    [Collection("FFMpeg")]
    public class CommonClassJobTests
    {
        /// <summary>
        /// Injected by xUnit from the collection fixture, one instance for every class in the
        /// "FFMpeg" collection.
        /// </summary>
        private readonly MediaFixture media;

        public CommonClassJobTests(MediaFixture media)
        {
            this.media = media;
        }

        /// <summary>
        /// The tolerance is 150000 µs: an expected 2000000 accepts anything from 1850000 to
        /// 2150000.
        /// </summary>
        private static void AssertNear(long expected_us, long actual_us)
        {
            Assert.InRange(actual_us, expected_us - 150000, expected_us + 150000);
        }

        [Fact]
        public void CheckInputMedia_FillsStreamsCodecsSizeRateAndDuration()
        {
            // Probe fails the test unless CheckInputMedia returns 0.
            ConvertTask task = MediaFixture.Probe(media.Video);

            // The indices follow the fixture's stream order: video first, then audio, and -1 where
            // there is no subtitle stream.
            Assert.Equal(0, task.video_stream);
            Assert.Equal(1, task.audio_stream);
            Assert.Equal(-1, task.subtitle_stream);
            Assert.Equal("h264", task.in_vcname);
            Assert.Equal("aac", task.in_acname);
            Assert.Equal(AVCodecID.AV_CODEC_ID_H264, task.video_info.codec_id);
            Assert.Equal(new[] { 320, 240 }, new[] { task.in_reso_w, task.in_reso_h });
            // The last argument compares to 3 decimal places.
            Assert.Equal(25, task.in_framerate, 3);
            Assert.Equal(44100, task.in_samplerate);
            // The lavfi sine source is mono, so the input layout is mono.
            Assert.Equal("mono", task.in_channel_layout);
            Assert.Equal("MPEG-4", task.in_fname);
            AssertNear(2000000, task.duration);
        }

        [Theory]
        [InlineData("missing.mp4")]
        [InlineData("notmedia.txt")]
        public void CheckInputMedia_MissingOrNonMediaFile_ReturnsBelowZero(string name)
        {
            // A missing file and a text file both give a negative result rather than an exception.
            Assert.True(CommonClass.CheckInputMedia(new ConvertTask() { in_file = media.Path(name) }) < 0);
        }

        [Fact]
        public void GetMediaDurationAndInformation()
        {
            AssertNear(2000000, CommonClass.GetMediaDuration(media.Video));
            // Both call forms give the same duration for this file.
            AssertNear(2000000, CommonClass.GetMediaDuration(media.Video, false));
            Assert.True(CommonClass.GetMediaDuration(media.Path("notmedia.txt")) < 0);

            string info = CommonClass.GetMediaInformation(media.Video);
            Assert.Contains("AVC", info);
            Assert.Contains("AAC", info);
        }

        [Fact]
        public void CapturePicture_WritesTheFrameAskedFor()
        {
            string pic = media.Path("frame.png");
            // Asks for the frame at 1000000 µs, 1 s into the 2 s clip.
            Assert.Equal(0, CommonClass.CapturePicture(media.Video, pic, 1000000));
            int w = 0, h = 0;
            // The picture is read back to check it has the source's 320x240 size.
            Assert.Equal(0, CommonClass.GetImageSize(pic, ref w, ref h));
            Assert.Equal(new[] { 320, 240 }, new[] { w, h });

            // Past the end no frame is written: that is a failure, though ffmpeg exits with 0.
            Assert.True(CommonClass.CapturePicture(media.Video, media.Path("none.png"), 10000000) < 0);
        }

        [Theory]
        [InlineData(".mp4")]
        [InlineData(".ts")]
        public void ContactFiles_JoinsFilesIntoOneOfTheSummedDuration(string ext)
        {
            // The extension picks two inputs in the same container, either mp4 or ts.
            string output = media.Path("joined" + ext);
            List<string> inputs = new List<string>() { media.Path("a" + ext), media.Path("b" + ext) };

            Assert.Equal(0, CommonClass.ContactFiles(output, inputs));

            // The expected value is the sum of the inputs, about 2 s + 2 s = 4 s.
            AssertNear(CommonClass.GetMediaDuration(inputs[0], false) + CommonClass.GetMediaDuration(inputs[1], false), CommonClass.GetMediaDuration(output, false));
        }

        [Fact]
        public void ContactFiles_NeedsTwoExistingInputs()
        {
            string output = media.Path("never.mp4");
            // Each bad call returns -1: a null list, a single input, a missing input, then a null
            // output path.
            Assert.Equal(-1, CommonClass.ContactFiles(output, null));
            Assert.Equal(-1, CommonClass.ContactFiles(output, new List<string>() { media.Video }));
            Assert.Equal(-1, CommonClass.ContactFiles(output, new List<string>() { media.Video, media.Path("missing.mp4") }));
            Assert.Equal(-1, CommonClass.ContactFiles(null, new List<string>() { media.Video, media.Video }));
            // None of the failed calls leaves an output file behind.
            Assert.False(File.Exists(output));
        }

        [Fact]
        public void ContactVideoAndAudio_PutsTheExternalAudioOnTheVideo()
        {
            // As VideoFileHelper.ConcatVideoAndAudio: stream copy; the longer audio is cut to the video.
            ConvertTask task = MediaFixture.Probe(media.Video);
            task.out_file = media.Path("merged.mp4");
            // tone.mp3 lasts 3 s, longer than the 2 s video, so the merged result should last
            // about 2 s.
            task.external_audioinfo = new ExternalAudioInfo() { audio_path = media.Tone, duration = CommonClass.GetMediaDuration(media.Tone) };
            VideoConvert vc = null;
            List<Taskstate> states = new List<Taskstate>();

            // The callback records every state; the last one must be Finish.
            Assert.Equal(0, CommonClass.ContactVideoAndAudio(task, (data, e) => states.Add(data.taskstate), ref vc, false));

            ConvertTask merged = MediaFixture.Probe(task.out_file);
            Assert.Equal("h264", merged.in_vcname);
            // The mp3 audio is carried over unchanged, so the merged file reports mp3 and not aac.
            Assert.Equal("mp3", merged.in_acname);
            AssertNear(2000000, merged.duration);
            Assert.Equal(Taskstate.Finish, states[states.Count - 1]);
        }

        [Fact]
        public void ConvertToMp3_AsVideoFileHelperSetsItUp_GivesAPlayableFile()
        {
            string mp3 = media.Path("sound.mp3");
            ConvertTask task = MediaFixture.Probe(media.Video);
            task.out_file = mp3;
            // -1 drops the video, so only audio is written.
            task.video_stream = -1;
            task.out_fname = ".mp3";
            task.out_acname = "mp3";
            task.out_channel_layout = "stereo";
            task.out_abitrate = 192000;
            task.out_samplerate = 44100;
            VideoConvert vc = new VideoConvert();
            // The task is registered for cleanup before the conversion starts.
            vc.ResourceCleanupRegister(task);
            List<Progress_EventData> events = new List<Progress_EventData>();
            vc.VideoConvertProgressEvent += (data, e) => events.Add(data);

            // The file is probed right after this returns, so the conversion has finished by then.
            Assert.Equal(0, vc.VideoConvertInit(task));

            ConvertTask result = MediaFixture.Probe(mp3);
            Assert.Equal(-1, result.video_stream);
            Assert.Equal("mp3", result.in_acname);
            Assert.Equal("stereo", result.in_channel_layout);
            AssertNear(2000000, result.duration);
            Assert.Equal(Taskstate.TASK_FINISH, vc.ConvertState);
            Assert.Equal(Taskstate.Finish, events[events.Count - 1].taskstate);
            // Every Converting event reports a currentTime between 0 and its duration.
            Assert.All(events.FindAll(d => d.taskstate == Taskstate.Converting), d => Assert.InRange(d.currentTime, 0, d.duration));
        }

        [Fact]
        public void VideoToGIF_GivesAnAnimatedGif()
        {
            // Cuts 1 s starting at 0.5 s and halves the 320x240 source to 160x120.
            InfoVideoToGIF info = new InfoVideoToGIF() { Video_path = media.Video, Gif_path = media.Path("clip.gif"), Start_time = 500000, Duration = 1000000, Width = 160, Height = 120 };

            Assert.Equal(0, CommonClass.VideoToGIF(info, new VideoConvert()));

            // The GIF is probed with the second argument false.
            ConvertTask gif = MediaFixture.Probe(info.Gif_path, false);
            Assert.Equal("gif", gif.in_vcname);
            Assert.Equal(new[] { 160, 120 }, new[] { gif.in_reso_w, gif.in_reso_h });
            AssertNear(1000000, gif.duration);
        }
    }
}
