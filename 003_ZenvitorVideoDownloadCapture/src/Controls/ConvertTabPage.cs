using System.Windows.Forms;
using Zenvitor.CommUtilities;
using Zenvitor.Utils.VideoConverter.UserControlConvert;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// The Convert page: hosts the converter module (UserControlConvert) under an add-files button
    /// of its own; the module's status goes to the page's status bar.
    /// </summary>
    public class ConvertTabPage : MainTabPage
    {
        private readonly UserControlConvert convert = new UserControlConvert { Dock = DockStyle.Fill };
        private readonly Button btnAddFiles = new Button { Name = "btnAddFiles" };

        public ConvertTabPage()
        {
            var top = new Panel { Dock = DockStyle.Top, Height = 70 };
            btnAddFiles.SetBounds(30, 16, 170, 40);
            btnAddFiles.Click += (s, e) => ChooseFiles();
            top.Controls.Add(btnAddFiles);
            convert.StatusChanged += text => (Statusbar as ConvertStatusBar)?.SetStatus(text);
            Controls.Add(convert);
            Controls.Add(top);
        }

        public override void OnFormLoad()
        {
            // The module reports from its worker thread through BeginInvoke, which needs the handle.
            CreateHandle();
            LangHelper.LanguageChanged += LoadTexts;
            LoadTexts();
        }

        public override void OnFormClosing()
        {
            LangHelper.LanguageChanged -= LoadTexts;
        }

        private void LoadTexts()
        {
            btnAddFiles.Text = Lang.Get("conv_add_files");
            convert.LoadTexts();
        }

        private void ChooseFiles()
        {
            using (var dialog = new OpenFileDialog { Multiselect = true, Title = Lang.Get("conv_add_files") })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                {
                    AddFiles(dialog.FileNames);
                }
            }
        }

        public void AddFiles(string[] filePaths)
        {
            convert.AddFiles(filePaths);
        }
    }
}
