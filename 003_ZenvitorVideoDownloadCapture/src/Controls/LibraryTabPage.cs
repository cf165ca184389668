/*
 * Lists every file in the download output folder, newest first, and rebuilds the list each time
 * the page becomes visible. The constructor only creates three blank-headed columns; LoadFiles
 * fills the header texts and the rows on every showing, so a language or folder change takes
 * effect the next time the page is shown.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// The Library page: the finished downloads in the download output folder, newest first,
    /// read again each time the page is shown.
    /// </summary>
    public class LibraryTabPage : MainTabPage
    {
        private readonly Label lblFolder = new Label { Dock = DockStyle.Top, Height = 30, TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
        private readonly ListView lvFiles = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true };

        public LibraryTabPage()
        {
            lvFiles.Columns.Add("", 480);
            lvFiles.Columns.Add("", 120, HorizontalAlignment.Right);
            lvFiles.Columns.Add("", 180);
            // The list is added before the top label so the label is docked first and the list
            // fills the space below it.
            Controls.Add(lvFiles);
            Controls.Add(lblFolder);
        }

        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            // Hiding also raises this event, so the folder is read only when the page turns
            // visible.
            if (Visible)
                LoadFiles();
        }

        private void LoadFiles()
        {
            lblFolder.Text = Lang.Get("rec_output_folder") + " " + AppSettings.DownloadOutputDir;
            lvFiles.Columns[0].Text = Lang.Get("rec_col_name");
            lvFiles.Columns[1].Text = Lang.Get("rec_col_size");
            lvFiles.Columns[2].Text = Lang.Get("rec_col_date");
            lvFiles.BeginUpdate();
            lvFiles.Items.Clear();
            var folder = new DirectoryInfo(AppSettings.DownloadOutputDir);
            if (folder.Exists)
            {
                foreach (var file in folder.GetFiles().OrderByDescending(f => f.LastWriteTime))
                {
                    // Size example: 1536 bytes gives 1.5, shown as "1.5 KB". Tag keeps the full
                    // path of the file.
                    lvFiles.Items.Add(new ListViewItem(new[] { file.Name, (file.Length / 1024.0).ToString("#,0.0") + " KB", file.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss") }) { Tag = file.FullName });
                }
            }
            lvFiles.EndUpdate();
        }
    }
}
