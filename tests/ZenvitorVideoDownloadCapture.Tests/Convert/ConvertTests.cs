/*
 * Drives the Convert page of the program shared through the ProgramSession fixture, on media that
 * ffmpeg builds once per test class in a new temporary folder, and then checks the rules under
 * that page directly. The static constructor makes a 2-second video with sound, a 2-second tone
 * and a text file that is not media. The instance constructor waits for the trial windows shown at
 * start before any control is touched. Tests run in name order (Job1, Job2, Rule1, Rule2), and
 * Job2 adds files itself only when Job1 left the list empty. Controls are reached by name on the
 * UI thread through p.Ui, and ConvertAll returns only the files a conversion added to its folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Xunit;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Tests.Start;
using Zenvitor.Utils.VideoConverter.UserControlConvert;
using Zenvitor.VideoDownloadCapture.Controls;

namespace Zenvitor.Tests.Convert
{
    /// <summary>
    /// Converting through the running program's Convert page (media made with ffmpeg -f lavfi),
    /// then the rules it rests on: the output task of each format and the trial hooks' answer.
    /// </summary>
    [TestCaseOrderer("Zenvitor.Tests.Start.ByNameOrderer", "ZenvitorVideoDownloadCapture.Tests")]
    public class ConvertTests : IClassFixture<ProgramSession>
    {
        /// <summary>
        /// A GUID-named folder per run keeps earlier outputs from changing the names the tests
        /// expect, such as "clip (1).mp4" in Rule1.
        /// </summary>
        private static readonly string Dir = Path.Combine(Path.GetTempPath(), "vdc-conv-" + Guid.NewGuid().ToString("N"));
        private static readonly string Video = Path.Combine(Dir, "clip.mp4");
        private static readonly string Tone = Path.Combine(Dir, "tone.mp3");
        private static readonly string Text = Path.Combine(Dir, "notes.txt");
        private readonly ProgramSession p;

        static ConvertTests()
        {
            Directory.CreateDirectory(Dir);
            // Two lavfi sources, each 2 s long: a 320x240 test pattern at 25 fps and a 440 Hz
            // sine, encoded as H.264 and AAC. The 1.9–2.2 s and 0.5–0.75 s ranges below are
            // measured against this length.
            Run("-f lavfi -i testsrc=size=320x240:rate=25:duration=2 -f lavfi -i sine=frequency=440:duration=2 -c:v libx264 -pix_fmt yuv420p -c:a aac " + Video);
            // The output format comes from the .mp3 extension; Job1 expects it listed as "MPEG
            // Audio".
            Run("-f lavfi -i sine=frequency=880:duration=2 " + Tone);
            // A file that is not media, which Job1 expects the page to refuse with one message
            // box.
            File.WriteAllText(Text, "not media");
        }

        /// <summary>
        /// xUnit builds a new instance for each test, so both waits run before every test: first
        /// for at least two LimitedWindow forms, then for the main form to be enabled again.
        /// </summary>
        public ConvertTests(ProgramSession session)
        {
            p = session;
            // The trial windows after start are answered before the page is used.
            ProgramSession.Wait(() => p.Count("LimitedWindow") >= 2, "trial windows after start");
            ProgramSession.Wait(() => p.Ui(() => p.Form.Enabled), "trial windows closed");
        }

        /// <summary>
        /// Runs ffmpeg; returns what it wrote to stderr (errors only).
        /// </summary>
        private static string Run(string args)
        {
            // -y overwrites outputs, -nostdin keeps ffmpeg off the test's input, and -v error
            // keeps stderr empty unless something failed, which Plays relies on.
            var psi = new ProcessStartInfo("ffmpeg", "-hide_banner -v error -nostdin -y " + args) { UseShellExecute = false, RedirectStandardError = true };
            using (var ff = Process.Start(psi))
            {
                // stderr is read to the end before WaitForExit, so a full pipe cannot stall ffmpeg
                // while the test waits for it.
                var err = ff.StandardError.ReadToEnd();
                ff.WaitForExit();
                // A non-zero exit fails the test, with ffmpeg's error text as the message.
                Assert.True(ff.ExitCode == 0, err);
                return err;
            }
        }

        /// <summary>
        /// Duration in seconds, after the whole file decoded without an error.
        /// </summary>
        private static double Plays(string file)
        {
            // Decoding to the null muxer reads every packet without writing a file; any decode
            // error shows up on stderr and fails the equality with "".
            Assert.Equal("", Run("-i '" + file + "' -f null -"));
            var task = new ConvertTask(file);
            // CheckInputMedia returns 0 on success and fills duration, which is divided by 1e6
            // below, so 2 000 000 becomes 2.0 s.
            Assert.Equal(0, CommonClass.CheckInputMedia(task));
            return task.duration / 1e6;
        }

        private ConvertTabPage Page { get { return p.Field<ConvertTabPage>("convertTabPage"); } }
        /// <summary>
        /// Searches the whole control tree and takes the first match; a name that is not found
        /// throws inside the UI call.
        /// </summary>
        private T Find<T>(Control parent, string name) where T : Control { return p.Ui(() => (T)parent.Controls.Find(name, true)[0]); }
        /// <summary>
        /// Column 0 is the file name, 1 the duration, 2 the format and 3 the status, as the Job
        /// tests read them.
        /// </summary>
        private string[] Rows(int column) { var lv = Find<ListView>(Page, "lvFiles"); return p.Ui(() => lv.Items.Cast<ListViewItem>().Select(i => i.SubItems[column].Text).ToArray()); }

        /// <summary>
        /// Presses Convert with the folder set, waits for the end; the new files.
        /// </summary>
        private string[] ConvertAll(string folder)
        {
            Directory.CreateDirectory(folder);
            // The snapshot taken before converting lets repeated conversions into one folder still
            // return only the new file.
            var before = Directory.GetFiles(folder);
            p.Ui(() => Find<TextBox>(Page, "tbFolder").Text = folder);
            p.Ui(() => Find<Button>(Page, "btnConvert").PerformClick());
            // The end of a conversion is seen as the Convert button being enabled again, so this
            // depends on the page disabling it for the whole run.
            ProgramSession.Wait(() => p.Ui(() => Find<Button>(Page, "btnConvert").Enabled), "conversion end");
            return Directory.GetFiles(folder).Except(before).ToArray();
        }

        [Fact]
        public void Job1_FilesAddedByMainWindowAndPageButtonAreListedNonMediaRefused()
        {
            // Message boxes are counted as a difference, so windows left by earlier tests do not
            // matter.
            int messages = p.Count("MessageBoxForm");
            // Both files go in through the main window; only clip.mp4 may be listed, and the text
            // file costs exactly one message box.
            p.Ui(() => p.Form.AddFilesToConvert(new[] { Video, Text }));
            Assert.True(p.Ui(() => Page.Visible));
            Assert.Equal(new[] { "clip.mp4" }, Rows(0));
            Assert.Equal(messages + 1, p.Count("MessageBoxForm"));

            // The page's own button: its file dialog gets the path typed in and Open pressed.
            p.Form.BeginInvoke((MethodInvoker)(() => Find<Button>(Page, "btnAddFiles").PerformClick()));
            Form dialog = null;
            // The file dialog is found by a type name containing "DialogForm" that is visible,
            // since it is opened with BeginInvoke and appears later.
            ProgramSession.Wait(() => (dialog = p.Ui(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().FullName.Contains("DialogForm") && f.Visible))) != null, "file dialog");
            // (after the session's dialog watcher has pressed Open on the empty dialog)
            Thread.Sleep(1000);
            p.Ui(() =>
            {
                // The recursive lambda is declared null first so that its body can call itself; it
                // lists every descendant of the dialog.
                Func<Control, Control[]> all = null;
                all = c => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(all(x))).ToArray();
                // The topmost editable (DropDown-style) combo box takes the path, and the dialog's
                // AcceptButton then opens it.
                all(dialog).OfType<ComboBox>().Where(c => c.DropDownStyle == ComboBoxStyle.DropDown).OrderBy(c => c.Top).First().Text = Tone;
                ((Button)dialog.AcceptButton).PerformClick();
            });
            // Waits for the second row, because the dialog adds its file asynchronously.
            ProgramSession.Wait(() => Rows(0).Length == 2, "file from the dialog listed");

            Assert.Equal(new[] { "clip.mp4", "tone.mp3" }, Rows(0));
            // Both inputs are 2 s long, so each duration cell starts with "00:00:02.0".
            Assert.All(Rows(1), d => Assert.StartsWith("00:00:02.0", d));
            Assert.Equal(new[] { "MPEG-4", "MPEG Audio" }, Rows(2));
        }

        [Fact]
        public void Job2_ConvertingUnregisteredGoesThroughTrialHooksAndTheFilePlays()
        {
            int windows = p.Count("LimitedWindow");
            // Refills the list only when Job1 did not run or left it empty.
            if (Rows(0).Length == 0)
                p.Ui(() => Page.AddFiles(new[] { Video, Tone }));
            var outputs = ConvertAll(Path.Combine(Dir, "job2"));

            // WarnTrial3 refuses whole files (its window), WarnTrialWithComm lets the trial part
            // of each (30% of 2 s) go (its window).
            Assert.Equal(windows + 2, p.Count("LimitedWindow"));
            // Both outputs get the .mp4 extension, so tone.mp3 becomes tone.mp4.
            Assert.Equal(new[] { "clip.mp4", "tone.mp4" }, outputs.Select(Path.GetFileName).OrderBy(n => n));
            // The trial lets 30% of each file go: 30% of 2 s is 0.6 s, and the range leaves room
            // for frame and packet boundaries.
            Assert.All(outputs, f => Assert.InRange(Plays(f), 0.5, 0.75));
            Assert.All(Rows(3), s => Assert.Equal("Done", s));
            // The status bar label must show one of the output paths.
            Assert.Contains(p.Ui(() => Find<Label>(p.Field<ConvertStatusBar>("convertStatusBar"), "lblStatus").Text), outputs);
        }

        [Fact]
        public void Rule1_EachFormatsOutputTaskGivesItsCodecs()
        {
            var folder = Path.Combine(Dir, "formats");
            Directory.CreateDirectory(folder);
            // For every format, the output name is the folder plus the input's base name plus the
            // format's extension.
            foreach (var format in UserControlConvert.Formats)
            {
                var task = UserControlConvert.CreateTask(Video, format, folder, false);
                Assert.Equal(Path.Combine(folder, "clip" + format.Extension), task.out_file);
                using (var convert = new VideoConvert())
                    Assert.True(convert.VideoConvertInit(task) == 0, format.Name);
                Assert.InRange(Plays(task.out_file), 1.9, 2.2);

                var result = new ConvertTask(task.out_file);
                CommonClass.CheckInputMedia(result);
                // Codec ids are compared through GetCodecIDbyName, so a format's codec name must
                // resolve to the id ffmpeg reports for the file.
                Assert.Equal(CommonClass.GetCodecIDbyName(format.AudioCodec), result.audioList[0].codec_id);
                // A format without a video codec must produce a file with no video stream
                // (video_stream -1).
                if (format.VideoCodec == null)
                    Assert.Equal(-1, result.video_stream);
                else
                    Assert.Equal(CommonClass.GetCodecIDbyName(format.VideoCodec), result.video_info.codec_id);
            }
            // A name already taken is not overwritten.
            Assert.EndsWith("clip (1).mp4", UserControlConvert.CreateTask(Video, UserControlConvert.Formats[0], folder, false).out_file);
        }

        [Fact]
        public void Rule2_TheTrialHooksAnswerDecides()
        {
            // The hooks are static and shared with the running program, so they are swapped for
            // counting stubs and put back in finally.
            Func<bool> warnTrial = UserControlConvert.WarnTrialT, warnTrialWithComm = UserControlConvert.WarnTrialWithCommT;
            int asked = 0, askedWithComm = 0;
            bool answer = false, answerWithComm = false;
            UserControlConvert.WarnTrialT = () => { asked++; return answer; };
            UserControlConvert.WarnTrialWithCommT = () => { askedWithComm++; return answerWithComm; };
            try
            {
                // Each run adds the clip again and converts into the same folder; later outputs
                // get new names, and ConvertAll's difference still finds them, or null when
                // nothing is written.
                Func<string> convert = () =>
                {
                    p.Ui(() => Page.AddFiles(new[] { Video }));
                    return ConvertAll(Path.Combine(Dir, "hooks")).SingleOrDefault();
                };

                // Registered: no hook asked, the whole file.
                UserControlConvert.Registered = true;
                // Registered: neither hook is asked, and the whole 2 s is converted.
                Assert.InRange(Plays(convert()), 1.9, 2.2);
                Assert.Equal(new[] { 0, 0 }, new[] { asked, askedWithComm });
                UserControlConvert.Registered = false;

                answer = true;
                // Unregistered, with WarnTrialT answering true: it is asked once (counts 1,0), and
                // the whole file is converted.
                Assert.InRange(Plays(convert()), 1.9, 2.2);
                Assert.Equal(new[] { 1, 0 }, new[] { asked, askedWithComm });

                answer = false;
                answerWithComm = true;
                // WarnTrialT false, then WarnTrialWithCommT true: both are asked (counts 2,1), and
                // only 30% of 2 s, about 0.6 s, is written.
                Assert.InRange(Plays(convert()), 0.5, 0.75);
                Assert.Equal(new[] { 2, 1 }, new[] { asked, askedWithComm });

                answerWithComm = false;
                // Both hooks refuse: no file is written, and the cumulative counts reach 3 and 2.
                Assert.Null(convert());
                Assert.Equal(new[] { 3, 2 }, new[] { asked, askedWithComm });
            }
            finally
            {
                UserControlConvert.WarnTrialT = warnTrial;
                UserControlConvert.WarnTrialWithCommT = warnTrialWithComm;
            }
        }
    }
}
