// Stand-in for the maker's converter module UI, Zenvitor.Utils.VideoConverter.UserControlConvert:
// the files added (name, duration and format read by CommonClass.CheckInputMedia), an output
// format and folder, and the conversion of each file through ConvertTask + VideoConvert (001) with
// its progress. While the product is unregistered the trial hooks it was handed are asked before
// converting: WarnTrialT true converts whole files; otherwise WarnTrialWithCommT true converts the
// trial part (the first TrialPercent of each file) and false converts nothing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Zenvitor.CommUtilities;
using Zenvitor.Media.FFMpeg;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
    /// <summary>
    /// An output format: the file extension and the encoders ConvertTask is given (no video
    /// encoder = audio only).
    /// </summary>
    public class OutputFormat
    {
        public string Name { get; private set; }
        public string Extension { get; private set; }
        public string VideoCodec { get; private set; }
        public string AudioCodec { get; private set; }

        public OutputFormat(string name, string extension, string videoCodec, string audioCodec)
        {
            Name = name;
            Extension = extension;
            VideoCodec = videoCodec;
            AudioCodec = audioCodec;
        }

        public override string ToString()
        {
            return Name;
        }
    }

    public class UserControlConvert : UserControl
    {
        /// <summary>
        /// Trial hook: true lets an unregistered user go on.
        /// </summary>
        public static Func<bool> WarnTrialT { get; set; }

        /// <summary>
        /// Trial hook that shows the trial-limits window.
        /// </summary>
        public static Func<bool> WarnTrialWithCommT { get; set; }

        internal static bool IsGemsoft { get; private set; }

        /// <summary>
        /// Tells the module which edition runs it.
        /// </summary>
        public static void GetProduct(bool isGemsoft)
        {
            IsGemsoft = isGemsoft;
        }

        /// <summary>
        /// Whether the product is registered (the product tells; until then it is not). While it is
        /// not, the page shows the trial reminder and conversions ask the trial hooks.
        /// </summary>
        public static bool Registered { get; set; }

        /// <summary>
        /// The share of each file an unregistered user converts, in percent.
        /// </summary>
        public const int TrialPercent = 30;

        public static readonly OutputFormat[] Formats =
        {
            new OutputFormat("MP4 (H.264)", ".mp4", "libx264", "aac"),
            new OutputFormat("MKV (H.265)", ".mkv", "libx265", "aac"),
            new OutputFormat("AVI (Xvid)", ".avi", "libxvid", "mp3"),
            new OutputFormat("MOV", ".mov", "libx264", "aac"),
            new OutputFormat("WMV", ".wmv", "wmv2", "wmav2"),
            new OutputFormat("FLV", ".flv", "flv", "mp3"),
            new OutputFormat("WEBM", ".webm", "libvpx", "libvorbis"),
            new OutputFormat("MPG (MPEG-2)", ".mpg", "mpeg2video", "mp2"),
            new OutputFormat("OGV (Theora)", ".ogv", "libtheora", "libvorbis"),
            new OutputFormat("MP3", ".mp3", null, "mp3"),
            new OutputFormat("AAC", ".aac", null, "aac"),
            new OutputFormat("M4A", ".m4a", null, "aac"),
            new OutputFormat("M4R (ringtone)", ".m4r", null, "aac"),
            new OutputFormat("WAV", ".wav", null, "pcm_s16le"),
            new OutputFormat("AIFF", ".aiff", null, "pcm_s16be"),
            new OutputFormat("WMA", ".wma", null, "wmav2"),
            new OutputFormat("OGG", ".ogg", null, "libvorbis"),
            new OutputFormat("FLAC", ".flac", null, "flac"),
            new OutputFormat("AC3", ".ac3", null, "ac3"),
        };

        /// <summary>
        /// Folder the converted files are written to.
        /// </summary>
        public static string OutputFolder { get; set; } = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyVideos), "Converted");

        /// <summary>
        /// Raised on the UI thread with a one-line status of the conversion.
        /// </summary>
        public event Action<string> StatusChanged;

        private readonly ListView lvFiles = new ListView { Name = "lvFiles", Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true };
        private readonly ComboBox cbFormat = new ComboBox { Name = "cbFormat", DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly TextBox tbFolder = new TextBox { Name = "tbFolder" };
        private readonly Button btnConvert = new Button { Name = "btnConvert" };
        private readonly ProgressBar progress = new ProgressBar { Name = "progress" };
        private readonly Label lblFormat = new Label { TextAlign = ContentAlignment.MiddleLeft };
        private readonly Label lblFolder = new Label { TextAlign = ContentAlignment.MiddleLeft };
        private readonly Label lblReminder = new Label { Name = "lblReminder", ForeColor = Color.FromArgb(230, 80, 40), TextAlign = ContentAlignment.MiddleLeft };
        private Thread worker;

        public UserControlConvert()
        {
            lvFiles.Columns.Add("", 360);
            lvFiles.Columns.Add("", 110);
            lvFiles.Columns.Add("", 160);
            lvFiles.Columns.Add("", 200);
            cbFormat.Items.AddRange(Formats);
            cbFormat.SelectedIndex = 0;
            tbFolder.Text = OutputFolder;
            btnConvert.Click += (s, e) => Convert();

            var bottom = new Panel { Dock = DockStyle.Bottom, Height = 110 };
            lblFormat.SetBounds(10, 10, 130, 26);
            cbFormat.SetBounds(140, 10, 220, 26);
            lblFolder.SetBounds(10, 44, 130, 26);
            tbFolder.SetBounds(140, 44, 500, 26);
            btnConvert.SetBounds(660, 10, 150, 60);
            progress.SetBounds(10, 80, 800, 20);
            lblReminder.SetBounds(380, 10, 270, 26);
            bottom.Controls.AddRange(new Control[] { lblFormat, cbFormat, lblFolder, tbFolder, btnConvert, progress, lblReminder });
            Controls.Add(lvFiles);
            Controls.Add(bottom);
            LoadTexts();
        }

        /// <summary>
        /// Texts from the program's language file.
        /// </summary>
        public void LoadTexts()
        {
            lvFiles.Columns[0].Text = Lang.Get("conv_col_name");
            lvFiles.Columns[1].Text = Lang.Get("conv_col_duration");
            lvFiles.Columns[2].Text = Lang.Get("conv_col_format");
            lvFiles.Columns[3].Text = Lang.Get("conv_col_status");
            lblFormat.Text = Lang.Get("conv_output_format");
            lblFolder.Text = Lang.Get("conv_output_folder");
            btnConvert.Text = Lang.Get("conv_convert");
            lblReminder.Text = Lang.Get("evaluate_limit10");
        }

        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            lblReminder.Visible = !Registered;
        }

        /// <summary>
        /// Lists the files with their duration and format; a file that is no video or audio is
        /// refused with a message.
        /// </summary>
        public void AddFiles(string[] filePaths)
        {
            var refused = new List<string>();
            foreach (var path in filePaths ?? new string[0])
            {
                var task = new ConvertTask(path);
                if (CommonClass.CheckInputMedia(task, true) < 0)
                {
                    refused.Add(Path.GetFileName(path));
                    continue;
                }
                var item = new ListViewItem(new[] { Path.GetFileName(path), CommonClass.ConvertMicrosecondsToTime(task.duration), task.in_fname, Lang.Get("conv_waiting") }) { Tag = path };
                lvFiles.Items.Add(item);
            }
            if (refused.Count > 0)
            {
                MessageBoxForm.Show(string.Format(Lang.Get("conv_not_media"), string.Join(", ", refused)), "", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// The task that converts a media file to the format in the folder (under a new name when
        /// one is taken); trial converts only the first TrialPercent of it.
        /// </summary>
        public static ConvertTask CreateTask(string file, OutputFormat format, string folder, bool trial)
        {
            var task = new ConvertTask(file);
            CommonClass.CheckInputMedia(task, true);
            var name = Path.GetFileNameWithoutExtension(task.in_file);
            task.out_file = Path.Combine(folder, name + format.Extension);
            for (int i = 1; File.Exists(task.out_file); i++)
            {
                task.out_file = Path.Combine(folder, name + " (" + i + ")" + format.Extension);
            }
            task.out_fname = format.Extension;
            task.out_vcname = format.VideoCodec;
            task.out_acname = format.AudioCodec;
            task.out_channel_layout = "stereo";
            if (format.VideoCodec == null)
            {
                task.video_stream = -1;
            }
            if (trial)
            {
                task.clip_time_list = new List<ClipTime> { new ClipTime { start_time = 0, clip_duration = task.duration * TrialPercent / 100 } };
            }
            return task;
        }

        /// <summary>
        /// Converts the files not converted yet, one after another on a worker thread.
        /// </summary>
        private void Convert()
        {
            if (worker != null && worker.IsAlive)
            {
                return;
            }
            var items = lvFiles.Items.Cast<ListViewItem>().Where(i => i.SubItems[3].Text != Lang.Get("conv_done")).ToList();
            if (items.Count == 0)
            {
                return;
            }
            bool trial = false;
            if (!Registered && (WarnTrialT == null || !WarnTrialT()))
            {
                if (WarnTrialWithCommT == null || !WarnTrialWithCommT())
                {
                    return;
                }
                trial = true;
            }
            var format = (OutputFormat)cbFormat.SelectedItem;
            var folder = OutputFolder = tbFolder.Text;
            Directory.CreateDirectory(folder);
            btnConvert.Enabled = false;
            var jobs = items.Select(i => new { Item = i, Task = CreateTask((string)i.Tag, format, folder, trial) }).ToList();
            worker = new Thread(() =>
            {
                foreach (var job in jobs)
                {
                    var item = job.Item;
                    using (var convert = new VideoConvert())
                    {
                        convert.VideoConvertProgressEvent += (data, e) =>
                        {
                            if (data.taskstate == Taskstate.TASK_PROCESS && data.duration > 0)
                            {
                                var percent = (int)Math.Min(100, data.currentTime * 100 / data.duration);
                                Post(() => Report(item, percent + "%", percent, string.Format(Lang.Get("conv_converting"), item.Text, percent)));
                            }
                        };
                        convert.ResourceCleanupRegister(job.Task);
                        var ok = convert.VideoConvertInit(job.Task) == 0;
                        Post(() => Report(item, Lang.Get(ok ? "conv_done" : "conv_failed"), ok ? 100 : 0, ok ? job.Task.out_file : Lang.Get("conv_failed") + " " + item.Text));
                    }
                }
                Post(() => btnConvert.Enabled = true);
            }) { IsBackground = true };
            worker.Start();
        }

        private void Report(ListViewItem item, string status, int percent, string statusLine)
        {
            item.SubItems[3].Text = status;
            progress.Value = percent;
            StatusChanged?.Invoke(statusLine);
        }

        private void Post(MethodInvoker action)
        {
            if (IsHandleCreated && !IsDisposed)
            {
                BeginInvoke(action);
            }
        }
    }
}
