/*
 * A popup dialog that takes a pasted URL, checks its host against a short allow list, then fetches
 * the video's formats on a background task. It splits the formats into two grids, one for
 * audio-only entries and one for the rest, and each grid allows at most one selected row. On OK,
 * the selected rows' items are bundled with the fetched info into a VideoDownloaderActive, which
 * is exposed through Downloader. The click handler, its background task and the UI callback share
 * the url, videoInfo and analyzing fields.
 */
using Zenvitor.CommUtilities;
using Zenvitor.Net.Video;
using Zenvitor.VideoDownloadCapture.Controls;
using Zenvitor.VideoDownloadCapture.Download;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture
{
    public class VideoAnalyzeForm : PopupFrameForm
    {
        /// <summary>
        /// Static and shared by every instance; OnPaint uses it to frame the borderless text box
        /// and grids.
        /// </summary>
        private static readonly Pen textBoxBorderPen = new Pen(Color.FromArgb(214, 221, 229));
        private static readonly string[] supportedHosts = new string[] { "youtube.com" };

        /// <summary>
        /// Captured when Analyze is clicked and reused by btnOK_Click, so editing the text box
        /// afterwards does not change the URL that gets downloaded.
        /// </summary>
        private string url;
        /// <summary>
        /// Written by the background task; null while analysis runs or after it fails.
        /// </summary>
        private SpideredVideoInfo videoInfo;
        /// <summary>
        /// Stops txtText_TextChanged from re-enabling Analyze while a request is in flight.
        /// </summary>
        private bool analyzing;

        /// <summary>
        /// Stays null when OK is pressed without a finished analysis and a selected row, even
        /// though the dialog still returns OK.
        /// </summary>
        public VideoDownloaderActive Downloader { get; private set; }

        public VideoAnalyzeForm()
        {
            InitializeComponent();
            // Fonts must be set before OnLanguageChanged runs UpdateLayout, because the auto-sized
            // labels' Right edges depend on font and text.
            LoadVisualStyles();
            OnLanguageChanged();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            foreach (Control ctl in new Control[] { txtText, dgvVideo, dgvAudio })
            {
                // Both the text box and the grids have no border of their own, so inflating by 1
                // draws a frame just outside each control on the form surface.
                Rectangle rect = ctl.Bounds;
                rect.Inflate(1, 1);
                e.Graphics.DrawRectangle(textBoxBorderPen, rect);
            }
        }

        #region View Events

        private void btnAnalyze_RegionClick(object sender, EventArgs e)
        {
            url = txtText.Text;
            if (string.IsNullOrEmpty(url)) return;
            lblTip.Text = "";
            lblTip.Visible = false;
            dgvAudio.Rows.Clear();
            dgvVideo.Rows.Clear();

            if (!CheckUrlSupported(url))
            {
                lblTip.Text = Lang.Get("url_not_supported");
                lblTip.Visible = true;
                return;
            }

            lblTip.Text = Lang.Get("analyzing");
            lblTip.Visible = true;
            btnAnalyze.Enabled = false;
            analyzing = true;
            // Cleared so a failed run leaves no stale result behind.
            videoInfo = null;
            Task.Factory.StartNew(() =>
            {
                string error = "";
                // A thrown exception's message becomes the tip text. If GetInfo returns null
                // without throwing, the label is shown with an empty string.
                try { videoInfo = VideoSpider.GetInfo(url, AccountHelper.AuthenticationInfosDownloading, ""); }
                catch (Exception ex) { error = ex.Message; }
                // Everything that touches controls is done inside this callback, not on the task
                // thread.
                this.SafeInvokeCallback(delegate
                {
                    if (videoInfo != null)
                    {
                        ShowFormats(videoInfo.Formats);
                        lblTip.Visible = false;
                    }
                    else
                    {
                        lblTip.Text = error;
                        lblTip.Visible = true;
                    }
                    analyzing = false;
                    btnAnalyze.Enabled = true;
                });
            });
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            if (videoInfo != null)
            {
                var info = GetVideoQualityInfo();
                if (info != null)
                {
                    // The whole spidered info and the chosen rows are preset on the downloader, so
                    // the chosen formats travel with it rather than only a quality level.
                    Downloader = new VideoDownloaderActive(url, enumVideoQuality.格式, null) { PresetVideoInfo = videoInfo, PresetVideoQualityInfo = info };
                }
            }
            DialogResult = DialogResult.OK;
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
        }

        private void txtText_TextChanged(object sender, EventArgs e)
        {
            // Requires more than 8 characters; for example, "youtu.be" (8) keeps Analyze disabled.
            btnAnalyze.Enabled = !analyzing && !string.IsNullOrEmpty(txtText.Text) && txtText.Text.Length > 8;
        }

        #endregion

        private void dgvVideo_SelectionChanged(object sender, EventArgs e)
        {
            // OK is enabled when either grid has a selected row, so audio alone, video alone or
            // both are accepted.
            btnOK.Enabled = dgvVideo.SelectedRows.Count > 0 || dgvAudio.SelectedRows.Count > 0;
        }

        private void dgvAudio_SelectionChanged(object sender, EventArgs e)
        {
            btnOK.Enabled = dgvVideo.SelectedRows.Count > 0 || dgvAudio.SelectedRows.Count > 0;
        }

        private SpideredVideoQualityInfo GetVideoQualityInfo()
        {
            var list = new List<SpideredBasicVideoInfo>();
            foreach (var dgv in new DataGridView[] { dgvVideo, dgvAudio })
            {
                // Video is checked before audio, so Items holds the video entry first. A row whose
                // Tag is not a SpideredBasicVideoInfo is skipped.
                if (dgv.SelectedRows.Count > 0 && dgv.SelectedRows[0].Tag is SpideredBasicVideoInfo basic)
                    list.Add(basic);
            }
            if (list.Count > 0)
                return new SpideredVideoQualityInfo { Items = list.ToArray() };
            return null;
        }

        private bool CheckUrlSupported(string url)
        {
            try
            {
                // Uri throws on relative or malformed text; the empty catch turns that into false.
                var host = new Uri(url).Host.ToLower();
                return !string.IsNullOrEmpty(host) && supportedHosts.Any(item => host.Contains(item));
            }
            catch { }
            return false;
        }

        private void ShowFormats(SpideredVideoFormatItem[] formats)
        {
            // Walks backwards, so the grids show formats in reverse order: [a, b, c] produces rows
            // c, b, a. Null entries are skipped.
            for (int i = formats.Length - 1; i >= 0; --i)
            {
                var format = formats[i];
                if (format != null)
                {
                    // The split is a case-sensitive check for "audio" in FormatName. A name
                    // containing "Audio" in another case lands in the video grid.
                    if (format.FormatName.Contains("audio")) 
                        AddAudioFormat(format);
                    else 
                        AddVideoFormat(format);
                }
            }
            dgvVideo.ClearSelection();
            dgvAudio.ClearSelection();
        }

        private void AddVideoFormat(SpideredVideoFormatItem format)
        {
            var row = new DataGridViewRow { Tag = format, Height = DpiHelper.GetScaledValue(32, ScaleXY.Y) };
            row.CreateCells(dgvVideo);
            // Cell 0 is the check column and is left unset; FormatName fills the resolution
            // column.
            row.Cells[1].Value = format.FormatName;
            row.Cells[2].Value = format.ExtensionName;
            var cell = row.Cells[3] as DataGridViewTextImageCell;
            if (cell != null)
            {
                // A positive AudioBitrate counts as containing audio. Zero or negative shows "no",
                // a question icon and the no-audio tooltip.
                if (format.AudioBitrate > 0)
                    cell.TextShow = Lang.Get("yes");
                else
                {
                    cell.TextShow = Lang.Get("no");
                    cell.ImageShow = ResMgr.Table.Question;
                    row.Cells[3].ToolTipText = format.AudioBitrate > 0 ? string.Empty : Lang.Get("tip_no_audio");
                }
            }
            dgvVideo.Rows.Add(row);
        }

        private void AddAudioFormat(SpideredVideoFormatItem format)
        {
            var row = new DataGridViewRow { Tag = format, Height = DpiHelper.GetScaledValue(32, ScaleXY.Y) };
            row.CreateCells(dgvAudio);
            // The bitrate is printed as a bare number with no unit.
            row.Cells[1].Value = format.AudioBitrate.ToString();
            row.Cells[2].Value = format.ExtensionName;
            dgvAudio.Rows.Add(row);
        }

        private void LoadVisualStyles()
        {
            this.Font = Zenvitor.CommUtilities.Fonts.Font12;
            txtText.BorderStyle = BorderStyle.None;
            TitleLeftSpacing = DpiHelper.GetScaledValue(20, ScaleXY.X);
            lblVideo.Font = lblAudio.Font = Zenvitor.CommUtilities.Fonts.Font14;
            // Caps the auto-sized tip label; AutoEllipsis cuts longer error messages to fit.
            lblTip.MaximumSize = DpiHelper.GetScaledSize(636, 40);
        }

        private void UpdateLayout()
        {
            this.SuspendLayout();
            // Worked example at scale 1: if the wider label ends at 60, the grids start at 92 and
            // span to btnAnalyze.Right (660), giving a width of 568.
            dgvVideo.ColumnHeadersHeight = dgvAudio.ColumnHeadersHeight = DpiHelper.GetScaledValue(36, ScaleXY.Y);
            int x = Math.Max(lblVideo.Right, lblAudio.Right) + DpiHelper.GetScaledValue(32, ScaleXY.X);
            dgvVideo.Left = dgvAudio.Left = x;
            dgvVideo.Width = dgvAudio.Width = btnAnalyze.Right - x;
            this.ResumeLayout();
        }

        private void OnLanguageChanged()
        {
            // Ends with UpdateLayout because translated label text changes the label widths that
            // the grid position is computed from.
            Text = Lang.Get("precise_download");
            colAudioBitrate.HeaderText = Lang.Get("bitrate");
            colAudioFormat.HeaderText = Lang.Get("format");
            colResolution.HeaderText = Lang.Get("resolution");
            colFormat.HeaderText = Lang.Get("format");
            colContainsAudio.HeaderText = Lang.Get("contains_audio");

            lblAudio.Text = Lang.Get("audio");
            lblVideo.Text = Lang.Get("video");
            btnAnalyze.TextStr = Lang.Get("analyze");
            btnOK.TextStr = Lang.Get("ok");
            btnCancel.TextStr = Lang.Get("cancel");

            UpdateLayout();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要修改
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            this.btnOK = new Zenvitor.VideoDownloadCapture.Controls.RoundButton();
            this.btnCancel = new Zenvitor.VideoDownloadCapture.Controls.RoundButton();
            this.btnAnalyze = new Zenvitor.VideoDownloadCapture.Controls.RoundButton();
            this.txtText = new System.Windows.Forms.TextBox();
            this.dgvVideo = new Zenvitor.VideoDownloadCapture.Controls.DataGridViewWithCustomSelect();
            this.colDownloadSel = new Zenvitor.VideoDownloadCapture.Controls.DataGridViewCustomCheckColumn();
            this.colResolution = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colFormat = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colContainsAudio = new Zenvitor.VideoDownloadCapture.Controls.DataGridViewTextImageColumn();
            this.dgvAudio = new Zenvitor.VideoDownloadCapture.Controls.DataGridViewWithCustomSelect();
            this.dataGridViewCustomCheckColumn1 = new Zenvitor.VideoDownloadCapture.Controls.DataGridViewCustomCheckColumn();
            this.colAudioBitrate = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colAudioFormat = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dataGridViewTextBoxColumn2 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.lblTip = new System.Windows.Forms.Label();
            this.lblVideo = new System.Windows.Forms.Label();
            this.lblAudio = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.dgvVideo)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvAudio)).BeginInit();
            this.SuspendLayout();
            // 
            // btnOK
            // 
            this.btnOK.AutoWidth = false;
            this.btnOK.BackColor = System.Drawing.Color.Transparent;
            this.btnOK.ColorStyle = Zenvitor.VideoDownloadCapture.Controls.RoundButton.ButtonColorStyle.SolidBlue;
            this.btnOK.DownImage = null;
            this.btnOK.Enabled = false;
            this.btnOK.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.btnOK.HoverImage = null;
            this.btnOK.HPadding = 32;
            this.btnOK.ImageSize = new System.Drawing.Size(0, 0);
            this.btnOK.Location = new System.Drawing.Point(408, 548);
            this.btnOK.Name = "btnOK";
            this.btnOK.NormalImage = null;
            this.btnOK.Size = new System.Drawing.Size(120, 34);
            this.btnOK.TabIndex = 3;
            this.btnOK.TextStr = "OK";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.AutoWidth = false;
            this.btnCancel.BackColor = System.Drawing.Color.Transparent;
            this.btnCancel.ColorStyle = Zenvitor.VideoDownloadCapture.Controls.RoundButton.ButtonColorStyle.HollowedCancel;
            this.btnCancel.DownImage = null;
            this.btnCancel.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.btnCancel.HoverImage = null;
            this.btnCancel.HPadding = 32;
            this.btnCancel.ImageSize = new System.Drawing.Size(0, 0);
            this.btnCancel.Location = new System.Drawing.Point(540, 548);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.NormalImage = null;
            this.btnCancel.Size = new System.Drawing.Size(120, 34);
            this.btnCancel.TabIndex = 4;
            this.btnCancel.TextStr = "Cancel";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnAnalyze
            // 
            this.btnAnalyze.AutoWidth = false;
            this.btnAnalyze.BackColor = System.Drawing.Color.Transparent;
            this.btnAnalyze.ColorStyle = Zenvitor.VideoDownloadCapture.Controls.RoundButton.ButtonColorStyle.SolidBlue;
            this.btnAnalyze.DownImage = null;
            this.btnAnalyze.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.btnAnalyze.HoverImage = null;
            this.btnAnalyze.HPadding = 32;
            this.btnAnalyze.ImageSize = new System.Drawing.Size(0, 0);
            this.btnAnalyze.Location = new System.Drawing.Point(540, 42);
            this.btnAnalyze.Name = "btnAnalyze";
            this.btnAnalyze.NormalImage = null;
            this.btnAnalyze.Size = new System.Drawing.Size(120, 34);
            this.btnAnalyze.TabIndex = 5;
            this.btnAnalyze.TextStr = "Analyze";
            this.btnAnalyze.RegionClick += new System.EventHandler(this.btnAnalyze_RegionClick);
            // 
            // txtText
            // 
            this.txtText.Location = new System.Drawing.Point(22, 42);
            this.txtText.Multiline = true;
            this.txtText.Name = "txtText";
            this.txtText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtText.Size = new System.Drawing.Size(466, 34);
            this.txtText.TabIndex = 0;
            this.txtText.TextChanged += new System.EventHandler(this.txtText_TextChanged);
            // 
            // dgvVideo
            // 
            this.dgvVideo.AllowUserToAddRows = false;
            this.dgvVideo.AllowUserToDeleteRows = false;
            this.dgvVideo.AllowUserToResizeRows = false;
            this.dgvVideo.BackgroundColor = System.Drawing.Color.FromArgb(((int)(((byte)(252)))), ((int)(((byte)(252)))), ((int)(((byte)(252)))));
            this.dgvVideo.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.dgvVideo.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
            this.dgvVideo.CheckColumnIndex = 0;
            this.dgvVideo.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(252)))), ((int)(((byte)(252)))), ((int)(((byte)(252)))));
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Arial", 9F);
            dataGridViewCellStyle1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(102)))), ((int)(((byte)(102)))), ((int)(((byte)(102)))));
            dataGridViewCellStyle1.Padding = new System.Windows.Forms.Padding(4, 0, 0, 0);
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(252)))), ((int)(((byte)(252)))), ((int)(((byte)(252)))));
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(102)))), ((int)(((byte)(102)))), ((int)(((byte)(102)))));
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvVideo.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgvVideo.ColumnHeadersHeight = 28;
            this.dgvVideo.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.dgvVideo.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.colDownloadSel,
            this.colResolution,
            this.colFormat,
            this.colContainsAudio});
            this.dgvVideo.EnableHeadersVisualStyles = false;
            this.dgvVideo.HeaderCheckboxDropDownMenu = null;
            this.dgvVideo.Location = new System.Drawing.Point(120, 120);
            this.dgvVideo.MultiSelect = false;
            this.dgvVideo.Name = "dgvVideo";
            this.dgvVideo.RowHeadersVisible = false;
            this.dgvVideo.RowTemplate.Height = 62;
            this.dgvVideo.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvVideo.SelectRowOnRightClick = true;
            this.dgvVideo.Size = new System.Drawing.Size(540, 280);
            this.dgvVideo.TabIndex = 6;
            this.dgvVideo.SelectionChanged += new System.EventHandler(this.dgvVideo_SelectionChanged);
            // 
            // colDownloadSel
            // 
            this.colDownloadSel.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.colDownloadSel.HeaderText = "";
            this.colDownloadSel.Name = "colDownloadSel";
            this.colDownloadSel.ReadOnly = true;
            this.colDownloadSel.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.colDownloadSel.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.colDownloadSel.Width = 28;
            // 
            // colResolution
            // 
            this.colResolution.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.colResolution.FillWeight = 50F;
            this.colResolution.HeaderText = "Resolution";
            this.colResolution.MinimumWidth = 10;
            this.colResolution.Name = "colResolution";
            this.colResolution.ReadOnly = true;
            this.colResolution.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.colResolution.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colFormat
            // 
            this.colFormat.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.colFormat.FillWeight = 25F;
            this.colFormat.HeaderText = "Format";
            this.colFormat.Name = "colFormat";
            this.colFormat.ReadOnly = true;
            this.colFormat.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.colFormat.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colContainsAudio
            // 
            this.colContainsAudio.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.colContainsAudio.FillWeight = 35F;
            this.colContainsAudio.HeaderText = "Contains audio";
            this.colContainsAudio.MinimumWidth = 10;
            this.colContainsAudio.Name = "colContainsAudio";
            this.colContainsAudio.ReadOnly = true;
            this.colContainsAudio.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // dgvAudio
            // 
            this.dgvAudio.AllowUserToAddRows = false;
            this.dgvAudio.AllowUserToDeleteRows = false;
            this.dgvAudio.AllowUserToResizeRows = false;
            this.dgvAudio.BackgroundColor = System.Drawing.Color.FromArgb(((int)(((byte)(252)))), ((int)(((byte)(252)))), ((int)(((byte)(252)))));
            this.dgvAudio.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.dgvAudio.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
            this.dgvAudio.CheckColumnIndex = 0;
            this.dgvAudio.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(252)))), ((int)(((byte)(252)))), ((int)(((byte)(252)))));
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Arial", 9F);
            dataGridViewCellStyle2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(102)))), ((int)(((byte)(102)))), ((int)(((byte)(102)))));
            dataGridViewCellStyle2.Padding = new System.Windows.Forms.Padding(4, 0, 0, 0);
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(252)))), ((int)(((byte)(252)))), ((int)(((byte)(252)))));
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(102)))), ((int)(((byte)(102)))), ((int)(((byte)(102)))));
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvAudio.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.dgvAudio.ColumnHeadersHeight = 28;
            this.dgvAudio.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.dgvAudio.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.dataGridViewCustomCheckColumn1,
            this.colAudioBitrate,
            this.colAudioFormat,
            this.dataGridViewTextBoxColumn2});
            this.dgvAudio.EnableHeadersVisualStyles = false;
            this.dgvAudio.HeaderCheckboxDropDownMenu = null;
            this.dgvAudio.Location = new System.Drawing.Point(120, 422);
            this.dgvAudio.MultiSelect = false;
            this.dgvAudio.Name = "dgvAudio";
            this.dgvAudio.RowHeadersVisible = false;
            this.dgvAudio.RowTemplate.Height = 62;
            this.dgvAudio.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvAudio.SelectRowOnRightClick = true;
            this.dgvAudio.Size = new System.Drawing.Size(540, 111);
            this.dgvAudio.TabIndex = 7;
            this.dgvAudio.SelectionChanged += new System.EventHandler(this.dgvAudio_SelectionChanged);
            // 
            // dataGridViewCustomCheckColumn1
            // 
            this.dataGridViewCustomCheckColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.dataGridViewCustomCheckColumn1.HeaderText = "";
            this.dataGridViewCustomCheckColumn1.Name = "dataGridViewCustomCheckColumn1";
            this.dataGridViewCustomCheckColumn1.ReadOnly = true;
            this.dataGridViewCustomCheckColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.dataGridViewCustomCheckColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.dataGridViewCustomCheckColumn1.Width = 28;
            // 
            // colAudioBitrate
            // 
            this.colAudioBitrate.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.colAudioBitrate.FillWeight = 50F;
            this.colAudioBitrate.HeaderText = "Bitrate";
            this.colAudioBitrate.MinimumWidth = 10;
            this.colAudioBitrate.Name = "colAudioBitrate";
            this.colAudioBitrate.ReadOnly = true;
            this.colAudioBitrate.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.colAudioBitrate.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // colAudioFormat
            // 
            this.colAudioFormat.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.colAudioFormat.FillWeight = 25F;
            this.colAudioFormat.HeaderText = "Format";
            this.colAudioFormat.Name = "colAudioFormat";
            this.colAudioFormat.ReadOnly = true;
            this.colAudioFormat.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.colAudioFormat.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // dataGridViewTextBoxColumn2
            // 
            this.dataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.dataGridViewTextBoxColumn2.FillWeight = 25F;
            this.dataGridViewTextBoxColumn2.HeaderText = "";
            this.dataGridViewTextBoxColumn2.Name = "dataGridViewTextBoxColumn2";
            this.dataGridViewTextBoxColumn2.ReadOnly = true;
            this.dataGridViewTextBoxColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // lblTip
            // 
            this.lblTip.AutoEllipsis = true;
            this.lblTip.AutoSize = true;
            this.lblTip.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(232)))), ((int)(((byte)(17)))), ((int)(((byte)(35)))));
            this.lblTip.Location = new System.Drawing.Point(22, 81);
            this.lblTip.Name = "lblTip";
            this.lblTip.Size = new System.Drawing.Size(211, 15);
            this.lblTip.TabIndex = 8;
            this.lblTip.Text = "* This url has not been supported yet.";
            this.lblTip.Visible = false;
            // 
            // lblVideo
            // 
            this.lblVideo.AutoSize = true;
            this.lblVideo.Location = new System.Drawing.Point(22, 120);
            this.lblVideo.Name = "lblVideo";
            this.lblVideo.Size = new System.Drawing.Size(38, 15);
            this.lblVideo.TabIndex = 9;
            this.lblVideo.Text = "Video";
            // 
            // lblAudio
            // 
            this.lblAudio.AutoSize = true;
            this.lblAudio.Location = new System.Drawing.Point(22, 422);
            this.lblAudio.Name = "lblAudio";
            this.lblAudio.Size = new System.Drawing.Size(38, 15);
            this.lblAudio.TabIndex = 10;
            this.lblAudio.Text = "Audio";
            // 
            // VideoAnalyzeForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(680, 600);
            this.Controls.Add(this.lblAudio);
            this.Controls.Add(this.lblVideo);
            this.Controls.Add(this.lblTip);
            this.Controls.Add(this.dgvAudio);
            this.Controls.Add(this.dgvVideo);
            this.Controls.Add(this.btnAnalyze);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.txtText);
            this.Name = "VideoAnalyzeForm";
            this.ShowTitle = true;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Analyze video";
            this.TitleLeftSpacing = 20;
            ((System.ComponentModel.ISupportInitialize)(this.dgvVideo)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvAudio)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private IContainer components;
        private RoundButton btnOK;
        private RoundButton btnCancel;
        private RoundButton btnAnalyze;
        private TextBox txtText;
        private DataGridViewWithCustomSelect dgvVideo;
        private DataGridViewWithCustomSelect dgvAudio;
        private DataGridViewCustomCheckColumn colDownloadSel;
        private DataGridViewTextBoxColumn colResolution;
        private DataGridViewTextBoxColumn colFormat;
        private DataGridViewTextImageColumn colContainsAudio;
        /// <summary>
        /// The audio grid's columns mirror the video grid's four: check column, bitrate, format,
        /// and a blank-headed column that AddAudioFormat leaves empty.
        /// </summary>
        private DataGridViewCustomCheckColumn dataGridViewCustomCheckColumn1;
        private DataGridViewTextBoxColumn colAudioBitrate;
        private DataGridViewTextBoxColumn colAudioFormat;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn2;
        private Label lblTip;
        private Label lblVideo;
        private Label lblAudio;
    }
}
