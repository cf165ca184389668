/*
 * Hosts the application's single main window and routes calls from other parts of the program into
 * its tab pages. Other code reaches the form through a lazily created singleton and static
 * helpers, which run their work on the form through SafeInvokeCallback before touching the
 * download, detect or convert pages. OnLoad builds the pages and wires the language, activation
 * and recording events. OnShown then selects the Download page, registers hotkeys and checks the
 * license and updates. The tray menu follows recording state through the Rec events, a 400 ms
 * timer blinks the tray icon while recording, and closing either hides the form to the tray or
 * shuts the pages down, depending on DirectExiting and the close settings.
 */
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.Infrastructure;
using Zenvitor.Net.Video;
using Zenvitor.Utils.Record;
using Zenvitor.Utils.VideoGrabber;
using Zenvitor.VideoDownloadCapture.Controls;
using Zenvitor.VideoDownloadCapture.Download;
using Zenvitor.VideoDownloadCapture.Properties;
using Zenvitor.VideoDownloadCapture.Recording;
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Every page switch goes through ShowTabPage and the tabPageCtrls map. The pages themselves
    /// are created in LoadTabPages, not in InitializeComponent.
    /// </summary>
    public class VDCMainForm : AppMainForm
    {
        /// <summary>
        /// Lock object for the first creation of instance. The constructor is private, so Instance
        /// is the only way to obtain the form.
        /// </summary>
        private static object mutex = new object();
        private static VDCMainForm instance = null;
        public static VDCMainForm Instance
        {
            get
            {
                // Double-checked creation: the outer test skips the lock once the form exists, and
                // the inner test stops two threads that both saw null from building two forms.
                if (instance == null)
                {
                    lock (mutex)
                    {
                        if (instance == null)
                        {
                            instance = new VDCMainForm();
                        }
                    }
                }
                return instance;
            }
        }

        /// <summary>
        /// Restores a minimized window before raising it, so a call from the tray or elsewhere ends
        /// with the form shown, in normal state and in front.
        /// </summary>
        public static void ShowForm()
        {
            Instance.SafeInvokeCallback(() =>
                {
                    Instance.Show();
                    if (Instance.WindowState == FormWindowState.Minimized)
                    {
                        Instance.WindowState = FormWindowState.Normal;
                    }
                    Instance.BringToFront();
                    Instance.UpdateRegion();
                });
        }

        /// <summary>
        /// The disable mask is cleared before hiding, so the window is not still covered by it when
        /// it is shown again later.
        /// </summary>
        public static void HideForm()
        {
            Instance.SafeInvokeCallback(() =>
                {
                    Instance.ShowDisableMask(false);
                    Instance.Hide();
                });
        }

        /// <summary>
        /// Shows a countdown form for the configured after-download action at the bottom right of
        /// the screen that holds the main window. It does nothing while a detection is still
        /// running.
        /// </summary>
        public static void DownloadingFinishedTask()
        {
            // 有任务正在检测时不做任何操作
            if (DownloadDetecter.Detecting)
                return;

            // Maps the stored integer setting to the enum. Any value other than the four listed
            // leaves None, and the method returns without showing anything.
            DownloadFinishTask task = DownloadFinishTask.None;
            if (AppSettings.DownloadFinishTask == (int)DownloadFinishTask.Shutdown)
            {
                task = DownloadFinishTask.Shutdown;
            }
            else if (AppSettings.DownloadFinishTask == (int)DownloadFinishTask.Sleep)
            {
                task = DownloadFinishTask.Sleep;
            }
            else if (AppSettings.DownloadFinishTask == (int)DownloadFinishTask.Lock)
            {
                task = DownloadFinishTask.Lock;
            }
            else if (AppSettings.DownloadFinishTask == (int)DownloadFinishTask.Quit)
            {
                task = DownloadFinishTask.Quit;
            }
            

            if (task == DownloadFinishTask.None)
                return;

            // Example: screen bounds with right 1920 and bottom 1080, a countdown form of 300 by
            // 120 and a scaled offset of 40 give the location (1620, 920), flush right and lifted
            // above the bottom edge.
            var wbounds = ScreenHelper.GetControlInsideScreenBounds(Instance, false);
            var form = new ScheduleTaskCountDownForm(task);
            form.Location = new Point(wbounds.Right - form.Width,
                                    wbounds.Bottom - form.Height - DpiHelper.GetScaledValue(40, ScaleXY.Y));
            form.Show();
        }

        /// <summary>
        /// Forwards every argument unchanged to DownloadTabPage.AddUrlToDownload, run on the form
        /// through SafeInvokeCallback.
        /// </summary>
        public static void DownloadActiveUrl(string filename, string url, bool detectIfFailed, bool promptIfSucceeded = false, bool fromDetectedActive = false, DetectedVideoInfo urlInfo = null)
        {
            Instance.SafeInvokeCallback(() =>
                {
                    Instance.downloadTabPage.AddUrlToDownload(filename, url, detectIfFailed, promptIfSucceeded, fromDetectedActive, urlInfo);
                });
        }

        /// <summary>
        /// Passive downloads take the same route as the active path, into AddPassiveToDownload on
        /// the form.
        /// </summary>
        public static void DownloadPassive(VideoDownloadInformation info)
        {
            Instance.SafeInvokeCallback(() =>
            {
                Instance.downloadTabPage.AddPassiveToDownload(info);
            });
        }

        public static void ShowFiddlerCertTip()
        {
            Instance.SafeInvokeCallback(() =>
                {
                    MessageBoxForm.Show(Lang.Get("fiddler_cert_tip"), "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                });
        }

        /// <summary>
        /// Unlike the other static helpers, this reads the download page directly, without
        /// SafeInvokeCallback.
        /// </summary>
        public static bool UrlInDownloadingList(string url)
        {
            return Instance.downloadTabPage.UrlInDownloadingList(url);
        }

        /// <summary>
        /// The tasks in the download list, read the same way.
        /// </summary>
        public static IList<VideoDownloader> Downloaders
        {
            get { return Instance.downloadTabPage.Downloaders; }
        }

        /// <summary>
        /// Does nothing for an empty url or when App.IsChineseSimplified is set. When the
        /// default-browser setting is on, or the internal Detect page was not built, detection starts
        /// and then the url opens in the external browser instead, so this path never reaches a null
        /// detectTabPage.
        /// </summary>
        public static void OpenUrlDetecting(string url, bool showDetectPage = true)
        {
            if (string.IsNullOrEmpty(url))
                return;
            if (App.IsChineseSimplified)
                return;
            if (AppSettings.DownloadDefaultBrowerDetect || !Program.EnableInternalDetectAndLib)
            {
                DownloadDetecter.StartDetect(true);
                FileManager.OpenWebUrl(url);
                return;
            }

            // When showDetectPage is false, the url is loaded into the Detect page without
            // switching to it.
            Instance.detectTabPage.OpenUrl(url);
            if (showDetectPage)
                Instance.ShowTabPage(MainPageIndex.Dectect);
        }

        /// <summary>
        /// Returns true when registration failed, not when it succeeded. Existing hotkeys are
        /// unregistered first, so the new registration does not collide with the old one.
        /// </summary>
        public static bool UpdateHotkeys()
        {
            HotkeyHelper.UnRegisterHotkeys();

            bool failed = false;
            Instance.RegisterHotkey(ref failed, true);
            return failed;
        }

        public static void QuitApp()
        {
            Instance.DirectExit();
        }

        /// <summary>
        /// Deselects and hides every other page in one pass, then applies the trial gate for
        /// Detect, then shows the target. An index missing from tabPageCtrls (Detect or Library
        /// when they are not built) leaves pageToShow null, and the method returns after everything
        /// else has been hidden.
        /// </summary>
        public void ShowTabPage(MainPageIndex pageIndexToShow)
        {
            PageCtrls pageToShow = null;
            foreach (var item in tabPageCtrls)
            {
                if (item.Key == pageIndexToShow)
                {
                    pageToShow = item.Value;
                }
                else
                {
                    item.Value.Tile.IsSelected = false;
                    item.Value.Page.Visible = false;
                    // Download, Detect and Library share downloadStatusBar. A bar is kept visible
                    // here only if the loop has already met the target and that target uses the
                    // same bar. The target's own bar is switched on again after the loop in every
                    // case.
                    item.Value.Statusbar.Visible = pageToShow != null && item.Value.Statusbar == pageToShow.Statusbar;
                }
            }

            if (pageToShow == null)
                return;

            // The gate runs after the loop, so an early return leaves the other pages already
            // hidden and their tiles deselected. Logged-out users always face WarnTrial3.
            // Logged-in users face it only once DownloadCompletedConcurrencyDec exceeds 49, so 50
            // prompts and 49 goes straight through. The page is shown only if WarnTrial3 returns
            // true.
            if (!App.IsIxdador && pageIndexToShow == MainPageIndex.Dectect && !Account.IsActived)
            {
                if (!Account.IsLogged)
                {
                    if (!RegisterMgr.WarnTrial3())
                        return;
                }
                else if (AppSettings.DownloadCompletedConcurrencyDec > 49 && !RegisterMgr.WarnTrial3())
                {
                    return;
                }
            }

            // Each tile's BeSelected handler calls back into ShowTabPage, so the selection here is
            // made with SuspendBeSelected raised, and the flag is lowered immediately after.
            pageToShow.Tile.SuspendBeSelected = true;
            pageToShow.Tile.IsSelected = true;
            pageToShow.Tile.SuspendBeSelected = false;
            pageToShow.Page.Visible = true;
            pageToShow.Statusbar.Visible = true;
        }

        /// <summary>
        /// Switches to the Convert page first, then hands the paths to convertTabPage.
        /// </summary>
        public void AddFilesToConvert(string[] filePaths)
        {
            ShowTabPage(MainPageIndex.Convert);
            convertTabPage.AddFiles(filePaths);
        }

        /// <summary>
        /// Keys into tabPageCtrls. Dectect and Library have entries only when
        /// Program.EnableInternalDetectAndLib is set.
        /// </summary>
        public enum MainPageIndex
        {
            Download,
            Dectect,
            Library,
            Record,
            Convert,
        }

        /// <summary>
        /// Groups the tile, page and status bar that are shown or hidden together for one
        /// MainPageIndex. The same status bar instance can appear in several entries.
        /// </summary>
        private class PageCtrls
        {
            public MainTabTile Tile { get; set; }
            public MainTabPage Page { get; set; }
            public Control Statusbar { get; set; }
        }

        /// <summary>
        /// The page fields are assigned in LoadTabPages. detectTabPage and libraryTabPage stay null
        /// when the internal detect and library pages are disabled.
        /// </summary>
        private Zenvitor.VideoDownloadCapture.Controls.DownloadTabPage downloadTabPage;
        private Zenvitor.VideoDownloadCapture.Controls.DetectTabPage detectTabPage;
        private Zenvitor.VideoDownloadCapture.Controls.LibraryTabPage libraryTabPage;
        private Zenvitor.VideoDownloadCapture.Controls.RecordTabPage recordTabPage;
        private Zenvitor.VideoDownloadCapture.Controls.ConvertTabPage convertTabPage;
        /// <summary>
        /// Filled once in LoadTabPages, so ShowTabPage finds no page before OnLoad has run.
        /// </summary>
        private Dictionary<MainPageIndex, PageCtrls> tabPageCtrls = new Dictionary<MainPageIndex, PageCtrls>();
        /// <summary>
        /// Counts timer ticks while recording. Its parity picks the tray icon, and
        /// StopNotifyIconTimer resets it to 0.
        /// </summary>
        private int notifyIconTimerTickCount = 0;
        /// <summary>
        /// Non-null only between StartNotifyIconTimer and StopNotifyIconTimer.
        /// </summary>
        private System.Timers.Timer notifyIconTimer = null;
        private log4net.ILog log = LogManager.GetLogger(typeof(VDCMainForm));

        /// <summary>
        /// LoadVisualStyles must follow InitializeComponent because it sets images, fonts and
        /// renderers on the designer-created controls.
        /// </summary>
        private VDCMainForm()
        {
            InitializeComponent();
            LoadVisualStyles();

            // The minimum size is given at 96 DPI and scaled for the current display.
            this.MinimumSize = DpiHelper.GetScaledSize(1180, 664);
            tsmiMainShowChromeDevTools.Visible = false;
        }

        /// <summary>
        /// Order matters here. The tab pages must exist before their OnFormLoad calls and before
        /// OnLanguageChanged, whose UpdateLayout reads the tiles and the detect and library pages.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            if (App.IsIxdador)
            {
                tsmiFeedback.Visible = false;
                btnActivate.Visible = false;
            }
            else
            {
                // Outside App.IsIxdador builds, the activate button shows only for
                // App.IsVelreDexVersion builds that are not yet activated.
                btnActivate.Visible = (App.IsVelreDexVersion && !Account.IsActived);
            }

            CenterToScreen();

            if (!DesignMode)
            {
                LoadLanguages();
            }

            LoadTabPages();
            // Each page's OnFormLoad runs only after all pages are created and registered.
            foreach (var item in tabPageCtrls)
            {
                item.Value.Page.OnFormLoad();
            }

            SizeChanged += (s, se) => UpdateLayout();

            // This handler only hides the button when activation arrives; it never makes it
            // visible.
            Account.PassportActivatedStatusChanged += () =>
                {
                    if (Account.IsActived)
                    {
                        btnActivate.Visible = false;
                    }
                };

            BindRecEvents();
            if (!this.DesignMode)
            {
                // Called once directly, so titles and menu texts are set before any language
                // change event arrives.
                OnLanguageChanged();
            }
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);

            // A form started with Windows is hidden right after its first show, leaving only the
            // tray icon.
            if (App.StartedWithWindows)
            {
                Visible = false;
            }

            // Caps the size at the working area of the screen the form is on.
            MaximumSize = ScreenHelper.GetControlInsideScreenWorkingArea(this).Size;
            ShowTabPage(MainPageIndex.Download);

            foreach (var item in tabPageCtrls)
            {
                item.Value.Page.OnFormShown();
            }

            bool failed = false;
            // A hotkey failure opens the General options page so other keys can be chosen, except
            // on an autostart, where the form is hidden.
            RegisterHotkey(ref failed);

            if (failed && !App.StartedWithWindows)
            {
                OptionsForm.ShowForm(this, OptionsForm.PageIndex.General);
            }

            if (!DesignMode)
            {
                // The license and update checks run last, after the pages and hotkeys are ready.
                CheckLicense();

                CheckUpdate(false);
            }
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            // base.OnClosing runs first, so Closing event subscribers see the event before this
            // method may cancel it.
            base.OnClosing(e);

            // Exits from the tray menu set DirectExiting, which skips both the confirm dialog and
            // the close-to-tray handling.
            if (!DirectExiting)
            {
                if (AppSettings.ConfirmOnClose)
                {
                    using (var closeActionForm = new CloseActionForm())
                    {
                        // Any result other than OK from the close dialog cancels the close.
                        if (closeActionForm.ShowDialog(this) != DialogResult.OK)
                        {
                            e.Cancel = true;
                            return;
                        }
                    }
                }

                // Close-to-tray cancels the close and only hides the form, so the pages, status
                // bars and recording bindings stay alive.
                if (AppSettings.CloseToTray)
                {
                    e.Cancel = true;
                    Hide();
                    return;
                }
            }

            // Reached only on a real close: the pages shut down first, then the status bars are
            // cleared, the recording events unbound and any detection stopped.
            foreach (var item in tabPageCtrls)
            {
                item.Value.Page.OnFormClosing();
            }
            downloadStatusBar.Clear();
            recordStatusBar.Clear();
            convertStatusBar.Clear();

            UnBindRecEvents();

            if (DownloadDetecter.Detecting)
            {
                DownloadDetecter.StopDetect();
            }
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            foreach (var item in tabPageCtrls)
            {
                item.Value.Page.OnFormClosed();
            }
            // Statistics are saved after the pages have handled OnFormClosed. A failure is logged
            // with its message and does not interrupt the close.
            try
            {
                BehaviorStatistics.SaveStatistics();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in SaveStatistics , {0}.", ex.Message);
            }
        }

        protected override void OnMenuButtonClicked()
        {
            // The menu opens just below its header button, 2 scaled pixels lower.
            var rect = GetMenuButtonRect();
            mainMenu.Show(this, rect.Left, rect.Bottom + DpiHelper.GetScaledValue(2, ScaleXY.Y));
        }

        protected override void OnAppsButtonClicked()
        {
            var rect = GetAppsButtonRect();
            appsMenu.Show(this, rect.Left, rect.Bottom + DpiHelper.GetScaledValue(2, ScaleXY.Y));
        }

        protected override void OnStoreButtonClicked()
        {
            if (App.IsIxdador)
            {
                FileManager.OpenWebUrl("https://www.reseller.example/product/0101");
            }
            else
            {
                // AutoDisableMask is turned off while Account.Purchase runs and turned back on
                // when it returns. App.IsIxdador builds open a fixed product page instead.
                AutoDisableMask = false;

                Account.Purchase(0);

                AutoDisableMask = true;
            }
        }

        protected override void OnFreeVipButtonClicked()
        {
            FileManager.OpenWebUrl(@"https://www.vendor.example/community/topic/free-vip-video-download-capture.html");
        }

        protected override void OnAccountButtonClicked()
        {
            if (!Account.UseAccount) return;
            AutoDisableMask = false;
            if (App.IsIxdador)
            {
                if (Account.IsLogged || Account.IsActived)
                {
                    RegisterMgr.WarnTrial(this);
                }
                else
                {
                    RegisterMgr.WarnTrial(this);
                }
            }
            else
            {
                // With PurchaseType "3", an unactivated user gets the trial warning; every other
                // case shows the account display.
                if (AppSettings.PurchaseType == "3" && !Account.IsActived) RegisterMgr.WarnTrial(this);
                else
                    Account.Display(0);
            }

            AutoDisableMask = true;
        }

        protected override void OnMessageButtonClicked()
        {
            Account.Display(0);
        }

        private void LoadTabPages()
        {
            // The Detect and Library pages are created only when
            // Program.EnableInternalDetectAndLib is set. Otherwise detectTabPage and
            // libraryTabPage stay null, and later uses check for null or for the flag.
            downloadTabPage = new Controls.DownloadTabPage();
            if (Program.EnableInternalDetectAndLib)
            {
                detectTabPage = new Controls.DetectTabPage();
                libraryTabPage = new Controls.LibraryTabPage();
            }
            recordTabPage = new Controls.RecordTabPage();
            convertTabPage = new Controls.ConvertTabPage();


            // Download, Detect and Library all map to downloadStatusBar, while Record and Convert
            // each have their own bar.
            tabPageCtrls.Add(MainPageIndex.Download, new PageCtrls() { Tile = tileDownload, Page = downloadTabPage, Statusbar = downloadStatusBar });
            if (Program.EnableInternalDetectAndLib)
            {
                tabPageCtrls.Add(MainPageIndex.Dectect, new PageCtrls() { Tile = tileDetecting, Page = detectTabPage, Statusbar = downloadStatusBar });
                tabPageCtrls.Add(MainPageIndex.Library, new PageCtrls() { Tile = tileLibrary, Page = libraryTabPage, Statusbar = downloadStatusBar });
            }
            tabPageCtrls.Add(MainPageIndex.Record, new PageCtrls() { Tile = tileRecord, Page = recordTabPage, Statusbar = recordStatusBar });
            tabPageCtrls.Add(MainPageIndex.Convert, new PageCtrls() { Tile = tileConvert, Page = convertTabPage, Statusbar = convertStatusBar });

            downloadTabPage.Statusbar = downloadStatusBar;
            if (detectTabPage != null)
            {
                detectTabPage.Statusbar = downloadStatusBar;
            }
            if (libraryTabPage != null)
            {
                libraryTabPage.Statusbar = downloadStatusBar;
            }
            recordTabPage.Statusbar = recordStatusBar;
            convertTabPage.Statusbar = convertStatusBar;

            // Each page starts hidden and docked to fill pnlContent. Status bars sit at y 1, below
            // the top line drawn in pnlStatus_Paint.
            foreach (var item in tabPageCtrls)
            {
                item.Value.Page.Visible = false;
                item.Value.Statusbar.Visible = false;
                item.Value.Page.Bounds = pnlContent.ClientRectangle;
                item.Value.Page.Dock = DockStyle.Fill;
                item.Value.Statusbar.Location = new Point(0, 1);
                // Status bars take four fifths of the status panel's width and its height less 2,
                // so a 1200 by 36 panel gives 960 by 34.
                item.Value.Statusbar.Size = new Size(pnlStatus.ClientSize.Width * 4 / 5, pnlStatus.ClientSize.Height - 2);
                pnlContent.Controls.Add(item.Value.Page);
                // Under C# 5 foreach rules each lambda captures its own item, so every tile opens
                // its own page.
                item.Value.Tile.BeSelected += (s, e) =>
                    {
                        ShowTabPage(item.Key);
                    };
            }
            // Marks the Download tile selected without going through ShowTabPage. OnShown shows
            // the page itself later.
            tabPageCtrls[MainPageIndex.Download].Tile.IsSelected = true;

            // For unactivated accounts the task sleeps a second on a pool thread, then runs
            // WarnTrial on the form through SafeInvokeCallback, so OnLoad is not held up.
            if (!Account.IsActived)
            {
                //延后1s
                Task task = new Task(() =>
                    {
                        Thread.Sleep(1000);
                        this.SafeInvokeCallback(() =>
                            {
                                RegisterMgr.WarnTrial(this);
                            });
                    });
                task.Start();
            }
        }

        /// <summary>
        /// Builds the language submenu from LangHelper and subscribes OnLanguageChanged. OnLoad
        /// skips this in design mode.
        /// </summary>
        private void LoadLanguages()
        {
            ContextMenuStrip menu = new ContextMenuStrip();
            menu.Renderer = new ContentMenuRender();
            LangHelper.LoadUILangItems(menu);
            tsmiMainLang.DropDown = menu;

            LangHelper.LanguageChanged += OnLanguageChanged;
        }

        #region Notify Icon

        /// <summary>
        /// Only a left click restores the window; notifyIconMenu is attached as the icon's
        /// ContextMenuStrip.
        /// </summary>
        private void notifyIcon_MouseClick(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                ShowForm();
            }
        }

        /// <summary>
        /// The recording items and their separator are visible and enabled only while
        /// RecordProcessor.IsRecording is true, and this is recomputed each time the menu opens.
        /// </summary>
        private void notifyIconMenu_Opening(object sender, CancelEventArgs e)
        {
            bool recording = RecordProcessor.IsRecording;
            tsmiStopRec.Visible = tsmiPauseRec.Visible = tsmiShowRecToolbar.Visible = toolStripSeparator2.Visible = recording;
            tsmiStopRec.Enabled = tsmiPauseRec.Enabled = tsmiShowRecToolbar.Enabled = recording;
        }

        /// <summary>
        /// Acts by Rec.Status: Start pauses, Pause resumes, and any other status does nothing. The
        /// item's text and image follow in OnRecPaused and OnRecResumed.
        /// </summary>
        private void tsmiPauseRec_Click(object sender, EventArgs e)
        {
            if (Rec.Status == enumRecStatus.Start)
            {
                RecordProcessor.PauseRecording();
            }
            else if (Rec.Status == enumRecStatus.Pause)
            {
                RecordProcessor.ResumeRecording();
            }
        }

        private void tsmiStopRec_Click(object sender, EventArgs e)
        {
            RecordProcessor.StopRecording();
        }

        private void tsmiShowRecToolbar_Click(object sender, EventArgs e)
        {
            RecordProcessor.ShowToolbar(true);
        }

        private void tsmiShowWindow_Click(object sender, EventArgs e)
        {
            ShowForm();
        }

        /// <summary>
        /// The disable mask covers the main window while the options form is open and is removed
        /// after it returns.
        /// </summary>
        private void tsmiOptions_Click(object sender, EventArgs e)
        {
            ShowDisableMask(true);
            OptionsForm.ShowForm(this, OptionsForm.PageIndex.General);
            ShowDisableMask(false);
        }

        private void tsmiAbout_Click(object sender, EventArgs e)
        {
            ShowDisableMask(true);
            AboutForm.ShowForm(this);
            ShowDisableMask(false);
        }

        private void tsmiExit_Click(object sender, EventArgs e)
        {
            // Setting DirectExiting makes OnClosing skip the confirm dialog and close-to-tray,
            // going straight to page shutdown.
            DirectExiting = true;
            DoClose();
        }

        #endregion

        private void pnlStatus_Paint(object sender, PaintEventArgs e)
        {
            // Draws a 1-pixel top border across the status panel; the panel's top padding of 1
            // keeps its children below the line.
            using (var pen = new Pen(Color.FromArgb(229, 234, 237)))
            {
                e.Graphics.DrawLine(pen, 0, 0, pnlStatus.Width, 0);
            }
        }

        private void mainMenu_Opening(object sender, CancelEventArgs e)
        {
            // Visibility is recomputed on each open. The language item is hidden for App.IsSaasCN,
            // Program.StartedByUnlimited or an empty Lang.LangInfos. The forum item is hidden for
            // App.IsVelreDexVersion or App.IsChineseSimplified.
            tsmiMainRegister.Visible = RegisterMgr.ShowRegEntry;
            tsmiMainLang.Visible = !(App.IsSaasCN || Program.StartedByUnlimited || Lang.LangInfos.Length == 0);
            tsmiMainForum.Visible = !(App.IsVelreDexVersion || App.IsChineseSimplified);
        }

        private void tsmiMainSettings_Click(object sender, EventArgs e)
        {
            ShowDisableMask(true);
            OptionsForm.ShowForm(this, OptionsForm.PageIndex.General);
            ShowDisableMask(false);
        }

        private void tsmiMainRegister_Click(object sender, EventArgs e)
        {
            // The register dialog is modal, owned by the main window and disposed when it closes.
            using (var reg = new RegisterForm())
            {
                reg.ShowDialog(this);
            }
        }

        private void tsmiMainUserGuide_Click(object sender, EventArgs e)
        {
            FileManager.OpenWebUrl(Urls.FAQ);
        }

        private void tsmiFeedback_Click(object sender, EventArgs e)
        {
            AutoDisableMask = false;
            ShowFeedback();
            AutoDisableMask = true;
        }

        private void tsmiMainSupport_Click(object sender, EventArgs e)
        {
            FileManager.OpenWebUrl(Urls.Support);
        }

        private void tsmiMainForum_Click(object sender, EventArgs e)
        {
            FileManager.OpenWebUrl(Urls.Forum);
        }

        private void tsmiMainUpdate_Click(object sender, EventArgs e)
        {
            CheckUpdate(true);
        }

        private void tsmiMainShowChromeDevTools_Click(object sender, EventArgs e)
        {
            VideoGrabberModule.ShowBrowserDevTools();
        }

        private void tsmiMainAbout_Click(object sender, EventArgs e)
        {
            AboutForm.ShowForm(this);
        }

        private void tsmiMainSuggestWebsite_Click(object sender, EventArgs e)
        {
            // App.IsIxdador builds open a fixed product page and the others open
            // Urls.SuggestSites. The mobile and more items below use the same split.
            if (App.IsIxdador)
            {
                FileManager.OpenWebUrl("https://www.reseller.example/product/0105");
            }
            else
            {
                FileManager.OpenWebUrl(Urls.SuggestSites);
            }
        }

        private void tsmiAppsAudioEdit_Click(object sender, EventArgs e)
        {
            // The audio editor runs as a modal dialog owned by the main window and is disposed on
            // close.
            using (var form = new Zenvitor.AudioEditor.AudioEditorForm())
            {
                form.ShowDialog(this);
            }
        }

        private void tsmiAppsMoblie_Click(object sender, EventArgs e)
        {
            if (App.IsIxdador)
            {
                FileManager.OpenWebUrl("https://www.reseller.example/product/0102");
            }
            else
            {
                FileManager.OpenWebUrl(Urls.PhoneManagerHome);
            }
        }

        private void tsmiAppsiItunes_Click(object sender, EventArgs e)
        {
            Zenvitor.iTunes.iTunesForm.ShowForm(this);
        }

        private void tsmiAppsMore_Click(object sender, EventArgs e)
        {
            if (App.IsIxdador)
            {
                FileManager.OpenWebUrl("https://www.reseller.example/product/0103");
            }
            else
            {
                // Outside App.IsIxdador builds, the target page depends on App.IsVelreDexVersion.
                FileManager.OpenWebUrl(App.IsVelreDexVersion ? Urls.VelreDexMore : Urls.ZenvitorHome);
            }
        }

        #region 录像事件处理

        /// <summary>
        /// Bound in OnLoad and unbound in OnClosing. A close to the tray returns before the unbind,
        /// so the tray menu keeps following the recorder.
        /// </summary>
        private void BindRecEvents()
        {
            Rec.onStart += OnRecStart;
            Rec.onError += OnRecError;
            Rec.onPaused += OnRecPaused;
            Rec.onResume += OnRecResumed;
            Rec.onStopping += OnRecStopping;
        }

        private void UnBindRecEvents()
        {
            Rec.onStart -= OnRecStart;
            Rec.onError -= OnRecError;
            Rec.onPaused -= OnRecPaused;
            Rec.onResume -= OnRecResumed;
            Rec.onStopping -= OnRecStopping;
        }

        /// <summary>
        /// Starts the tray blinking and resets the pause item to its Pause text and images. The
        /// toolbar item is enabled only when RecordProcessor.CanShowToolbar is true.
        /// </summary>
        private void OnRecStart(string identify)
        {
            this.SafeInvokeCallback(() =>
            {
                StartNotifyIconTimer();

                tsmiPauseRec.Enabled = true;
                tsmiPauseRec.Text = Lang.Get("rec_record_Pause");
                tsmiPauseRec.SetImages(ResMgr.Table.PauseRecMenuNormal, ResMgr.Table.PauseRecMenuHover);
                tsmiStopRec.Enabled = true;
                tsmiShowRecToolbar.Enabled = RecordProcessor.CanShowToolbar;
            });
        }

        private void OnRecError(string identify, enumErrorCode errorCode, string message)
        {
            this.SafeInvokeCallback(() =>
            {
                // Stopping the timer resets the tick count to 0, so the UpdateNotifyIcon call
                // right after restores AppIcon unless the recorder reports Pause.
                StopNotifyIconTimer();
                UpdateNotifyIcon();

                tsmiPauseRec.Enabled = tsmiStopRec.Enabled = tsmiShowRecToolbar.Enabled = false;
            });
        }

        private void OnRecResumed(string sessionID)
        {
            this.SafeInvokeCallback(() =>
            {
                // No timer change is needed here: the timer kept running through the pause, and
                // once the status leaves Pause its ticks resume the blinking.
                UpdateNotifyIcon();

                tsmiPauseRec.Text = Lang.Get("rec_record_Pause");
                tsmiPauseRec.SetImages(ResMgr.Table.PauseRecMenuNormal, ResMgr.Table.PauseRecMenuHover);
            });
        }

        private void OnRecPaused(string sessionID, long millisecond)
        {
            this.SafeInvokeCallback(() =>
            {
                // While paused, UpdateNotifyIcon shows PausedIcon on every tick, so the blinking
                // stops even though the timer keeps running.
                UpdateNotifyIcon();

                tsmiPauseRec.Text = Lang.Get("rec_record_Resume");
                tsmiPauseRec.SetImages(ResMgr.Table.ResumeRecMenuNormal, ResMgr.Table.ResumeRecMenuHover);
            });
        }

        private void OnRecStopping(string sessionID, enumRecStopType stopType, string outputFile, long millisecond)
        {
            this.SafeInvokeCallback(() =>
            {
                // Same clean-up as OnRecError: stop the timer, restore the icon and disable the
                // recording items.
                StopNotifyIconTimer();
                UpdateNotifyIcon();

                tsmiPauseRec.Enabled = tsmiStopRec.Enabled = tsmiShowRecToolbar.Enabled = false;
            });
        }

        /// <summary>
        /// Every 400 ms the tick count grows and the icon is recomputed. Odd ticks show
        /// RecordingIcon and even ticks AppIcon, so ticks 1, 2, 3 give recording, app, recording,
        /// and one full blink takes 800 ms.
        /// </summary>
        private void StartNotifyIconTimer()
        {
            notifyIconTimer = new System.Timers.Timer();
            notifyIconTimer.Interval = 400;
            // Ticks run on the UI thread, and a tick queued before the timer stopped is dropped.
            notifyIconTimer.SynchronizingObject = this;
            notifyIconTimer.Elapsed += (s, e) =>
            {
                if (s != notifyIconTimer) return;
                this.notifyIconTimerTickCount++;
                UpdateNotifyIcon();
            };
            notifyIconTimer.Start();
        }

        private void StopNotifyIconTimer()
        {
            // The field is cleared before the old timer is stopped and disposed, so
            // notifyIconTimer reads null as soon as stopping begins.
            if (notifyIconTimer != null)
            {
                var oldTimer = notifyIconTimer;
                notifyIconTimer = null;
                oldTimer.Stop();
                oldTimer.Dispose();
            }

            this.notifyIconTimerTickCount = 0;
        }

        private void UpdateNotifyIcon()
        {
            // Pause takes precedence over blinking. Otherwise the parity of
            // notifyIconTimerTickCount picks the icon, and the count of 0 left by
            // StopNotifyIconTimer gives AppIcon.
            if (Rec.Status == enumRecStatus.Pause)
            {
                notifyIcon.Icon = ResMgr.Table.PausedIcon;
                return;
            }

            if (notifyIconTimerTickCount % 2 == 0)
            {
                notifyIcon.Icon = ResMgr.Table.AppIcon;
            }
            else
            {
                notifyIcon.Icon = ResMgr.Table.RecordingIcon;
            }
        }

        #endregion

        private void LoadVisualStyles()
        {
            notifyIcon.Icon = ResMgr.Table.AppIcon;

            notifyIconMenu.Renderer = new ContentMenuRender();
            mainMenu.Renderer = appsMenu.Renderer = new ContentMenuRender();

            // The main and apps menus get 24-pixel images and the tray menu 16-pixel images, both
            // DPI-scaled, replacing the 20 by 20 set in InitializeComponent.
            mainMenu.ImageScalingSize = appsMenu.ImageScalingSize = DpiHelper.GetScaledSize(24, 24);
            notifyIconMenu.ImageScalingSize = DpiHelper.GetScaledSize(16, 16);

            tileDownload.SetImages(ResMgr.Table.TileDownloadNormal, ResMgr.Table.TileDownloadHover, ResMgr.Table.TileDownloadSelected);
            tileDetecting.SetImages(ResMgr.Table.TileDetectingNormal, ResMgr.Table.TileDetectingHover, ResMgr.Table.TileDetectingSelected);
            tileLibrary.SetImages(ResMgr.Table.TileLibraryNormal, ResMgr.Table.TileLibraryHover, ResMgr.Table.TileLibrarySelected);
            tileRecord.SetImages(ResMgr.Table.TileRecordNormal, ResMgr.Table.TileRecordHover, ResMgr.Table.TileRecordSelected);
            tileConvert.SetImages(ResMgr.Table.TileConvertNormal, ResMgr.Table.TileConvertHover, ResMgr.Table.TileConvertSelected);

            tsmiAppsAudioEdit.SetImages(ResMgr.Table.AppsMenuAudioEditNormal, ResMgr.Table.AppsMenuAudioEditHover);
            tsmiAppsMoblie.SetImages(ResMgr.Table.AppsMenuMobileNormal, ResMgr.Table.AppsMenuMobileHover);
            tsmiAppsiItunes.SetImages(ResMgr.Table.AppsMenuiTunesNormal, ResMgr.Table.AppsMenuiTunesHover);
            tsmiAppsMore.SetImages(ResMgr.Table.AppsMenuMoreNormal, ResMgr.Table.AppsMenuMoreHover);

            tsmiMainSettings.SetImages(ResMgr.Table.MainMenuSettingsNormal, ResMgr.Table.MainMenuSettingsHover);
            tsmiMainUpdate.SetImages(ResMgr.Table.MainMenuUpdateNormal, ResMgr.Table.MainMenuUpdateHover);
            tsmiMainRegister.SetImages(ResMgr.Table.MainMenuRegisterNormal, ResMgr.Table.MainMenuRegisterHover);
            tsmiMainUserGuide.SetImages(ResMgr.Table.MainMenuHelpNormal, ResMgr.Table.MainMenuHelpHover);
            tsmiMainForum.SetImages(ResMgr.Table.MainMenuForumNormal, ResMgr.Table.MainMenuForumHover);

            tsmiShowWindow.SetImages(ResMgr.Table.ShowMainWinMenuNormal, ResMgr.Table.ShowMainWinMenuHover);
            tsmiOptions.SetImages(ResMgr.Table.OptionsMenuNormal, ResMgr.Table.OptionsMenuHover);
            tsmiAbout.SetImages(ResMgr.Table.AboutMenuNormal, ResMgr.Table.AboutMenuHover);
            tsmiExit.SetImages(ResMgr.Table.ExitMenuNormal, ResMgr.Table.ExitMenuHover);

            tsmiPauseRec.SetImages(ResMgr.Table.PauseRecMenuNormal, ResMgr.Table.PauseRecMenuHover);
            tsmiStopRec.SetImages(ResMgr.Table.StopRecMenuNormal, ResMgr.Table.StopRecMenuHover);
            tsmiShowRecToolbar.SetImages(ResMgr.Table.ShowRecToolbarMenuNormal, ResMgr.Table.ShowRecToolbarMenuHover);

            // Applies Fonts.Font12 to top-level main menu items and one level of their drop-downs.
            // Deeper levels and items that are not ToolStripMenuItemEx keep their designer fonts.
            // The language drop-down assigned later in LoadLanguages is not covered.
            foreach (var item in mainMenu.Items)
            {
                ToolStripMenuItemEx mainItem = item as ToolStripMenuItemEx;
                if (mainItem != null)
                {
                    mainItem.Font = Fonts.Font12;
                    foreach (var subItem in mainItem.DropDownItems)
                    {
                        ToolStripMenuItemEx subMenu = subItem as ToolStripMenuItemEx;
                        if (subMenu != null)
                        {
                            subMenu.Font = Fonts.Font12;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs on every size change and after each language change. pnlContent fills the space
        /// between the header, HEADER_HEIGHT tall, and the top of pnlStatus.
        /// </summary>
        private void UpdateLayout()
        {
            SuspendLayout();

            pnlContent.Bounds = Rectangle.FromLTRB(ClientRectangle.Left,
                ClientRectangle.Top + HEADER_HEIGHT, ClientRectangle.Right, pnlStatus.Top);

            pnlStatus.Padding = DpiHelper.GetScaledPadding(0, 1, 0, 0);
            int left = DpiHelper.GetScaledValue(300, ScaleXY.X);
            int tileSpacing = DpiHelper.GetScaledValue(13, ScaleXY.X);
            // Tiles are placed left to right from a scaled 300, with a scaled gap of 13. At 96 DPI
            // with 113-wide tiles, five tiles land at 300, 426, 552, 678 and 804; with Detect and
            // Library left out, the row is 300, 426 and 552.
            foreach (var item in Program.EnableInternalDetectAndLib ? new Control[] { tileDownload, tileDetecting, tileLibrary, tileRecord, tileConvert } : new Control[] { tileDownload, tileRecord, tileConvert })
            {
                // Under App.IsChineseSimplified the Library and Detect tiles are hidden and
                // skipped in the placement, and if their page is on screen the form falls back to
                // Download.
                if (item == tileLibrary && App.IsChineseSimplified)
                {
                    item.Visible = false;
                    if (libraryTabPage != null && libraryTabPage.Visible)
                        ShowTabPage(MainPageIndex.Download);
                }
                else if (item == tileDetecting && App.IsChineseSimplified)
                {
                    item.Visible = false;
                    if (detectTabPage != null && detectTabPage.Visible)
                        ShowTabPage(MainPageIndex.Download);
                }
                else
                {
                    item.Visible = true;
                    item.Left = left;
                    left += item.Width + tileSpacing;
                }

            }

            // The activate button's width can change with its text, so it is recomputed before
            // being right-aligned 12 scaled pixels from the client edge.
            btnActivate.UpdateWidth();
            btnActivate.Left = ClientSize.Width - DpiHelper.GetScaledValue(12, ScaleXY.X) - btnActivate.Width;

            ResumeLayout();
        }

        private void OnLanguageChanged()
        {
            // For App.IsIxdador the title and tray text are fixed strings, chosen by whether
            // AppSettings.Language is "Japanese"; otherwise App.Name is used for both.
            if (App.IsIxdador)
            {
                if (AppSettings.Language == "Japanese")
                {
                    Text = "ビデオパワー RED";
                    notifyIcon.Text = "ビデオパワー RED";
                }
                else
                {
                    Text = "VideoPower RED";
                    notifyIcon.Text = "VideoPower RED";
                }
            }
            else
            {
                Text = App.Name;
                notifyIcon.Text = App.Name;
            }

            tileDownload.Title = Lang.Get("tab_download");
            tileDetecting.Title = Lang.Get("tab_detecting");
            tileLibrary.Title = Lang.Get("tab_library");
            tileRecord.Title = Lang.Get("tab_record");
            tileConvert.Title = Lang.Get("tab_convert");

            tsmiAppsAudioEdit.Text = Lang.Get("app_audio_edit");
            tsmiAppsMoblie.Text = Lang.Get("app_mobile_device");
            tsmiAppsiItunes.Text = Lang.Get("app_itunes");
            tsmiAppsMore.Text = Lang.Get("app_more");

            tsmiMainSettings.Text = Lang.Get("settings");
            tsmiMainUpdate.Text = Lang.Get("check_updates");
            // The register item's text depends on Account.UseAccount.
            tsmiMainRegister.Text = Account.UseAccount ? Lang.Get("button_register") : Lang.Get("register");
            tsmiMainLang.Text = Lang.Get("language");
            tsmiMainUserGuide.Text = Lang.Get("tutorial");
            tsmiFeedback.Text = Lang.Get("feedback");
            tsmiMainHelp.Text = Lang.Get("help");
            tsmiMainAbout.Text = Lang.Get("about");
            tsmiMainSuggestWebsite.Text = Lang.Get("suggest_website");
            tsmiMainSupport.Text = Lang.Get("support");
            tsmiMainForum.Text = Lang.Get("forum");

            tsmiShowWindow.Text = Lang.Get("show_main_window");
            tsmiOptions.Text = Lang.Get("settings");
            tsmiExit.Text = Lang.Get("exit");
            tsmiAbout.Text = Lang.Get("about");
            // The pause item must match the recorder's current state, because the language can
            // change while recording is paused.
            tsmiPauseRec.Text = Rec.Status == enumRecStatus.Pause ? Lang.Get("rec_record_Resume") : Lang.Get("rec_record_Pause");
            tsmiStopRec.Text = Lang.Get("stop");
            tsmiShowRecToolbar.Text = Lang.Get("rec_options_ShowToolbar");
            btnActivate.TextStr = Lang.GetComm("Activate");

            // Layout is re-run because translated texts can change the activate button's width.
            UpdateLayout();
        }

        private void btnActivate_RegionClick(object sender, EventArgs e)
        {
            // CommWindowInfo.Topmost is raised only while the activation window is shown, with the
            // main window masked behind it.
            Instance.ShowDisableMask(true);
            Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Topmost = true;
            Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowActiveWindow();
            Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Topmost = false;
            Instance.ShowDisableMask(false);
        }

        protected override void Dispose(bool disposing)
        {
            // Disposing the designer container also disposes the tray icon and the three context
            // menus created with it. Mono's NotifyIcon does not join the container, so the icon is
            // disposed itself: left to the finalizer, it holds the process up at exit.
            if (disposing && (components != null))
            {
                components.Dispose();
                notifyIcon.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private System.ComponentModel.IContainer components;
        private Zenvitor.VideoDownloadCapture.Controls.MainTabTile tileDownload;
        private Zenvitor.VideoDownloadCapture.Controls.MainTabTile tileDetecting;
        private Zenvitor.VideoDownloadCapture.Controls.MainTabTile tileLibrary;
        private Zenvitor.VideoDownloadCapture.Controls.MainTabTile tileRecord;
        private Zenvitor.VideoDownloadCapture.Controls.MainTabTile tileConvert;
        /// <summary>
        /// Created with components, so disposing the form's container disposes the tray icon too.
        /// </summary>
        private System.Windows.Forms.NotifyIcon notifyIcon;
        private System.Windows.Forms.ContextMenuStrip notifyIconMenu;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiShowWindow;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiOptions;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiExit;
        /// <summary>
        /// Holds the three status bars and the sizing gripper, and is docked to the bottom.
        /// </summary>
        private Zenvitor.VideoDownloadCapture.Controls.PanelEx pnlStatus;
        private System.Windows.Forms.Panel pnlContent;
        private Zenvitor.VideoDownloadCapture.Controls.SizingGripper sizingGripper1;
        private System.Windows.Forms.ContextMenuStrip appsMenu;
        private System.Windows.Forms.ContextMenuStrip mainMenu;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiAppsAudioEdit;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiAppsMoblie;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiAppsiItunes;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiAppsMore;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainSettings;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainLang;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainRegister;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainUpdate;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainHelp;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainAbout;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainShowChromeDevTools;
        private Zenvitor.VideoDownloadCapture.Controls.DownloadStatusBar downloadStatusBar;
        private Zenvitor.VideoDownloadCapture.Controls.ConvertStatusBar convertStatusBar;
        private Zenvitor.VideoDownloadCapture.Controls.RecordStatusBar recordStatusBar;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiAbout;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiPauseRec;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiStopRec;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiShowRecToolbar;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainSuggestWebsite;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator4;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainUserGuide;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainSupport;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiFeedback;
        private Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx tsmiMainForum;
        /// <summary>
        /// Visible only for unactivated App.IsVelreDexVersion builds, as set in OnLoad, and hidden
        /// once the account becomes activated.
        /// </summary>
        private Zenvitor.VideoDownloadCapture.Controls.RoundButton2 btnActivate;

        /// <summary>
        /// Designer layout at 96 DPI with AutoScaleMode.Dpi. The tile positions and menu image
        /// sizes set here are replaced at run time by UpdateLayout and LoadVisualStyles.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.tileDownload = new Zenvitor.VideoDownloadCapture.Controls.MainTabTile();
            this.tileDetecting = new Zenvitor.VideoDownloadCapture.Controls.MainTabTile();
            this.tileLibrary = new Zenvitor.VideoDownloadCapture.Controls.MainTabTile();
            this.tileRecord = new Zenvitor.VideoDownloadCapture.Controls.MainTabTile();
            this.tileConvert = new Zenvitor.VideoDownloadCapture.Controls.MainTabTile();
            this.notifyIcon = new System.Windows.Forms.NotifyIcon(this.components);
            this.notifyIconMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.tsmiPauseRec = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiStopRec = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiShowRecToolbar = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.tsmiShowWindow = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiOptions = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiAbout = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.tsmiExit = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.pnlStatus = new Zenvitor.VideoDownloadCapture.Controls.PanelEx();
            this.convertStatusBar = new Zenvitor.VideoDownloadCapture.Controls.ConvertStatusBar();
            this.recordStatusBar = new Zenvitor.VideoDownloadCapture.Controls.RecordStatusBar();
            this.downloadStatusBar = new Zenvitor.VideoDownloadCapture.Controls.DownloadStatusBar();
            this.sizingGripper1 = new Zenvitor.VideoDownloadCapture.Controls.SizingGripper();
            this.pnlContent = new System.Windows.Forms.Panel();
            this.appsMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.tsmiAppsAudioEdit = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiAppsMoblie = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiAppsiItunes = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiAppsMore = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.mainMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.tsmiMainSettings = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiMainLang = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiMainRegister = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.tsmiMainUserGuide = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiMainForum = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiMainHelp = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiMainSuggestWebsite = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiMainSupport = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiFeedback = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.toolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
            this.tsmiMainUpdate = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiMainAbout = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.tsmiMainShowChromeDevTools = new Zenvitor.VideoDownloadCapture.Controls.ToolStripMenuItemEx();
            this.btnActivate = new Zenvitor.VideoDownloadCapture.Controls.RoundButton2();
            this.notifyIconMenu.SuspendLayout();
            this.pnlStatus.SuspendLayout();
            this.appsMenu.SuspendLayout();
            this.mainMenu.SuspendLayout();
            this.SuspendLayout();
            // 
            // tileDownload
            // 
            this.tileDownload.BackColor = System.Drawing.Color.Transparent;
            this.tileDownload.ImageHover = null;
            this.tileDownload.ImageNormal = null;
            this.tileDownload.ImageSelected = null;
            this.tileDownload.IsSelected = false;
            this.tileDownload.Location = new System.Drawing.Point(300, 0);
            this.tileDownload.Margin = new System.Windows.Forms.Padding(5);
            this.tileDownload.Name = "tileDownload";
            this.tileDownload.Size = new System.Drawing.Size(113, 95);
            this.tileDownload.SuspendBeSelected = false;
            this.tileDownload.TabIndex = 0;
            this.tileDownload.Title = "Download";
            // 
            // tileDetecting
            // 
            this.tileDetecting.BackColor = System.Drawing.Color.Transparent;
            this.tileDetecting.ImageHover = null;
            this.tileDetecting.ImageNormal = null;
            this.tileDetecting.ImageSelected = null;
            this.tileDetecting.IsSelected = false;
            this.tileDetecting.Location = new System.Drawing.Point(426, 0);
            this.tileDetecting.Margin = new System.Windows.Forms.Padding(5);
            this.tileDetecting.Name = "tileDetecting";
            this.tileDetecting.Size = new System.Drawing.Size(113, 95);
            this.tileDetecting.SuspendBeSelected = false;
            this.tileDetecting.TabIndex = 1;
            this.tileDetecting.Title = "Detecting";
            // 
            // tileLibrary
            // 
            this.tileLibrary.BackColor = System.Drawing.Color.Transparent;
            this.tileLibrary.ImageHover = null;
            this.tileLibrary.ImageNormal = null;
            this.tileLibrary.ImageSelected = null;
            this.tileLibrary.IsSelected = false;
            this.tileLibrary.Location = new System.Drawing.Point(553, 0);
            this.tileLibrary.Margin = new System.Windows.Forms.Padding(5);
            this.tileLibrary.Name = "tileLibrary";
            this.tileLibrary.Size = new System.Drawing.Size(113, 95);
            this.tileLibrary.SuspendBeSelected = false;
            this.tileLibrary.TabIndex = 2;
            this.tileLibrary.Title = "Library";
            // 
            // tileRecord
            // 
            this.tileRecord.BackColor = System.Drawing.Color.Transparent;
            this.tileRecord.ImageHover = null;
            this.tileRecord.ImageNormal = null;
            this.tileRecord.ImageSelected = null;
            this.tileRecord.IsSelected = false;
            this.tileRecord.Location = new System.Drawing.Point(679, 0);
            this.tileRecord.Margin = new System.Windows.Forms.Padding(5);
            this.tileRecord.Name = "tileRecord";
            this.tileRecord.Size = new System.Drawing.Size(113, 95);
            this.tileRecord.SuspendBeSelected = false;
            this.tileRecord.TabIndex = 3;
            this.tileRecord.Title = "Record";
            // 
            // tileConvert
            // 
            this.tileConvert.BackColor = System.Drawing.Color.Transparent;
            this.tileConvert.ImageHover = null;
            this.tileConvert.ImageNormal = null;
            this.tileConvert.ImageSelected = null;
            this.tileConvert.IsSelected = false;
            this.tileConvert.Location = new System.Drawing.Point(804, 0);
            this.tileConvert.Margin = new System.Windows.Forms.Padding(5);
            this.tileConvert.Name = "tileConvert";
            this.tileConvert.Size = new System.Drawing.Size(113, 95);
            this.tileConvert.SuspendBeSelected = false;
            this.tileConvert.TabIndex = 4;
            this.tileConvert.Title = "Convert";
            // 
            // notifyIcon
            // 
            this.notifyIcon.ContextMenuStrip = this.notifyIconMenu;
            this.notifyIcon.Text = "Video Download Capture";
            this.notifyIcon.Visible = true;
            this.notifyIcon.MouseClick += new System.Windows.Forms.MouseEventHandler(this.notifyIcon_MouseClick);
            // 
            // notifyIconMenu
            // 
            this.notifyIconMenu.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.notifyIconMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsmiPauseRec,
            this.tsmiStopRec,
            this.tsmiShowRecToolbar,
            this.toolStripSeparator2,
            this.tsmiShowWindow,
            this.tsmiOptions,
            this.tsmiAbout,
            this.toolStripSeparator1,
            this.tsmiExit});
            this.notifyIconMenu.Name = "notifyIconMenu";
            this.notifyIconMenu.Size = new System.Drawing.Size(240, 268);
            this.notifyIconMenu.Opening += new System.ComponentModel.CancelEventHandler(this.notifyIconMenu_Opening);
            // 
            // tsmiPauseRec
            // 
            this.tsmiPauseRec.BackColor = System.Drawing.Color.White;
            this.tsmiPauseRec.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.tsmiPauseRec.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiPauseRec.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiPauseRec.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiPauseRec.HoverImage = null;
            this.tsmiPauseRec.Name = "tsmiPauseRec";
            this.tsmiPauseRec.NormalBackColor = System.Drawing.Color.White;
            this.tsmiPauseRec.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiPauseRec.NormalImage = null;
            this.tsmiPauseRec.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiPauseRec.Size = new System.Drawing.Size(241, 36);
            this.tsmiPauseRec.Text = "Pause";
            this.tsmiPauseRec.Visible = false;
            this.tsmiPauseRec.Click += new System.EventHandler(this.tsmiPauseRec_Click);
            // 
            // tsmiStopRec
            // 
            this.tsmiStopRec.BackColor = System.Drawing.Color.White;
            this.tsmiStopRec.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.tsmiStopRec.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiStopRec.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiStopRec.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiStopRec.HoverImage = null;
            this.tsmiStopRec.Name = "tsmiStopRec";
            this.tsmiStopRec.NormalBackColor = System.Drawing.Color.White;
            this.tsmiStopRec.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiStopRec.NormalImage = null;
            this.tsmiStopRec.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiStopRec.Size = new System.Drawing.Size(241, 36);
            this.tsmiStopRec.Text = "Stop";
            this.tsmiStopRec.Visible = false;
            this.tsmiStopRec.Click += new System.EventHandler(this.tsmiStopRec_Click);
            // 
            // tsmiShowRecToolbar
            // 
            this.tsmiShowRecToolbar.BackColor = System.Drawing.Color.White;
            this.tsmiShowRecToolbar.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.tsmiShowRecToolbar.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiShowRecToolbar.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiShowRecToolbar.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiShowRecToolbar.HoverImage = null;
            this.tsmiShowRecToolbar.Name = "tsmiShowRecToolbar";
            this.tsmiShowRecToolbar.NormalBackColor = System.Drawing.Color.White;
            this.tsmiShowRecToolbar.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiShowRecToolbar.NormalImage = null;
            this.tsmiShowRecToolbar.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiShowRecToolbar.Size = new System.Drawing.Size(241, 36);
            this.tsmiShowRecToolbar.Text = "Show toolbar";
            this.tsmiShowRecToolbar.Visible = false;
            this.tsmiShowRecToolbar.Click += new System.EventHandler(this.tsmiShowRecToolbar_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(236, 6);
            this.toolStripSeparator2.Visible = false;
            // 
            // tsmiShowWindow
            // 
            this.tsmiShowWindow.BackColor = System.Drawing.Color.White;
            this.tsmiShowWindow.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.tsmiShowWindow.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiShowWindow.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiShowWindow.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiShowWindow.HoverImage = null;
            this.tsmiShowWindow.Name = "tsmiShowWindow";
            this.tsmiShowWindow.NormalBackColor = System.Drawing.Color.White;
            this.tsmiShowWindow.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiShowWindow.NormalImage = null;
            this.tsmiShowWindow.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiShowWindow.Size = new System.Drawing.Size(241, 36);
            this.tsmiShowWindow.Text = "Show Video Download Capture";
            this.tsmiShowWindow.Click += new System.EventHandler(this.tsmiShowWindow_Click);
            // 
            // tsmiOptions
            // 
            this.tsmiOptions.BackColor = System.Drawing.Color.White;
            this.tsmiOptions.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.tsmiOptions.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiOptions.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiOptions.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiOptions.HoverImage = null;
            this.tsmiOptions.Name = "tsmiOptions";
            this.tsmiOptions.NormalBackColor = System.Drawing.Color.White;
            this.tsmiOptions.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiOptions.NormalImage = null;
            this.tsmiOptions.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiOptions.Size = new System.Drawing.Size(241, 36);
            this.tsmiOptions.Text = "Options";
            this.tsmiOptions.Click += new System.EventHandler(this.tsmiOptions_Click);
            // 
            // tsmiAbout
            // 
            this.tsmiAbout.BackColor = System.Drawing.Color.White;
            this.tsmiAbout.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.tsmiAbout.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiAbout.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiAbout.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiAbout.HoverImage = null;
            this.tsmiAbout.Name = "tsmiAbout";
            this.tsmiAbout.NormalBackColor = System.Drawing.Color.White;
            this.tsmiAbout.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiAbout.NormalImage = null;
            this.tsmiAbout.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiAbout.Size = new System.Drawing.Size(241, 36);
            this.tsmiAbout.Text = "About";
            this.tsmiAbout.Click += new System.EventHandler(this.tsmiAbout_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(236, 6);
            // 
            // tsmiExit
            // 
            this.tsmiExit.BackColor = System.Drawing.Color.White;
            this.tsmiExit.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.tsmiExit.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiExit.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiExit.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiExit.HoverImage = null;
            this.tsmiExit.Name = "tsmiExit";
            this.tsmiExit.NormalBackColor = System.Drawing.Color.White;
            this.tsmiExit.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiExit.NormalImage = null;
            this.tsmiExit.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiExit.Size = new System.Drawing.Size(241, 36);
            this.tsmiExit.Text = "Exit";
            this.tsmiExit.Click += new System.EventHandler(this.tsmiExit_Click);
            // 
            // pnlStatus
            // 
            this.pnlStatus.BackColor = System.Drawing.Color.White;
            this.pnlStatus.Controls.Add(this.convertStatusBar);
            this.pnlStatus.Controls.Add(this.recordStatusBar);
            this.pnlStatus.Controls.Add(this.downloadStatusBar);
            this.pnlStatus.Controls.Add(this.sizingGripper1);
            this.pnlStatus.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.pnlStatus.Location = new System.Drawing.Point(0, 706);
            this.pnlStatus.Name = "pnlStatus";
            this.pnlStatus.Padding = new System.Windows.Forms.Padding(0, 1, 0, 0);
            this.pnlStatus.Size = new System.Drawing.Size(1200, 36);
            this.pnlStatus.TabIndex = 5;
            this.pnlStatus.Paint += new System.Windows.Forms.PaintEventHandler(this.pnlStatus_Paint);
            // 
            // convertStatusBar
            // 
            this.convertStatusBar.Font = new System.Drawing.Font("Segoe UI", 8F);
            this.convertStatusBar.ForeColor = System.Drawing.Color.FromArgb(85, 102, 108);
            this.convertStatusBar.Location = new System.Drawing.Point(477, 1);
            this.convertStatusBar.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.convertStatusBar.Name = "convertStatusBar";
            this.convertStatusBar.Size = new System.Drawing.Size(150, 35);
            this.convertStatusBar.TabIndex = 3;
            // 
            // recordStatusBar
            // 
            this.recordStatusBar.Font = new System.Drawing.Font("Segoe UI", 8F);
            this.recordStatusBar.ForeColor = System.Drawing.Color.FromArgb(85, 102, 108);
            this.recordStatusBar.Location = new System.Drawing.Point(327, 1);
            this.recordStatusBar.Margin = new System.Windows.Forms.Padding(2);
            this.recordStatusBar.Name = "recordStatusBar";
            this.recordStatusBar.Size = new System.Drawing.Size(150, 35);
            this.recordStatusBar.TabIndex = 2;
            // 
            // downloadStatusBar
            // 
            this.downloadStatusBar.Location = new System.Drawing.Point(0, 1);
            this.downloadStatusBar.Margin = new System.Windows.Forms.Padding(4);
            this.downloadStatusBar.Name = "downloadStatusBar";
            this.downloadStatusBar.Size = new System.Drawing.Size(327, 35);
            this.downloadStatusBar.TabIndex = 1;
            // 
            // sizingGripper1
            // 
            this.sizingGripper1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.sizingGripper1.BackColor = System.Drawing.Color.Transparent;
            this.sizingGripper1.Cursor = System.Windows.Forms.Cursors.SizeNWSE;
            this.sizingGripper1.Location = new System.Drawing.Point(1188, 24);
            this.sizingGripper1.Margin = new System.Windows.Forms.Padding(4);
            this.sizingGripper1.Name = "sizingGripper1";
            this.sizingGripper1.Size = new System.Drawing.Size(8, 8);
            this.sizingGripper1.TabIndex = 0;
            // 
            // pnlContent
            // 
            this.pnlContent.BackColor = System.Drawing.Color.White;
            this.pnlContent.Location = new System.Drawing.Point(0, 95);
            this.pnlContent.Name = "pnlContent";
            this.pnlContent.Size = new System.Drawing.Size(1200, 611);
            this.pnlContent.TabIndex = 6;
            // 
            // appsMenu
            // 
            this.appsMenu.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.appsMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsmiAppsAudioEdit,
            this.tsmiAppsMoblie,
            this.tsmiAppsiItunes,
            this.tsmiAppsMore});
            this.appsMenu.Name = "appsMenu";
            this.appsMenu.Size = new System.Drawing.Size(202, 148);
            // 
            // tsmiAppsAudioEdit
            // 
            this.tsmiAppsAudioEdit.BackColor = System.Drawing.Color.White;
            this.tsmiAppsAudioEdit.Font = new System.Drawing.Font("微软雅黑", 9F);
            this.tsmiAppsAudioEdit.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiAppsAudioEdit.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiAppsAudioEdit.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiAppsAudioEdit.HoverImage = null;
            this.tsmiAppsAudioEdit.Name = "tsmiAppsAudioEdit";
            this.tsmiAppsAudioEdit.NormalBackColor = System.Drawing.Color.White;
            this.tsmiAppsAudioEdit.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiAppsAudioEdit.NormalImage = null;
            this.tsmiAppsAudioEdit.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiAppsAudioEdit.Size = new System.Drawing.Size(203, 36);
            this.tsmiAppsAudioEdit.Text = "Audio edit";
            this.tsmiAppsAudioEdit.Click += new System.EventHandler(this.tsmiAppsAudioEdit_Click);
            // 
            // tsmiAppsMoblie
            // 
            this.tsmiAppsMoblie.BackColor = System.Drawing.Color.White;
            this.tsmiAppsMoblie.Font = new System.Drawing.Font("微软雅黑", 9F);
            this.tsmiAppsMoblie.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiAppsMoblie.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiAppsMoblie.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiAppsMoblie.HoverImage = null;
            this.tsmiAppsMoblie.Name = "tsmiAppsMoblie";
            this.tsmiAppsMoblie.NormalBackColor = System.Drawing.Color.White;
            this.tsmiAppsMoblie.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiAppsMoblie.NormalImage = null;
            this.tsmiAppsMoblie.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiAppsMoblie.Size = new System.Drawing.Size(203, 36);
            this.tsmiAppsMoblie.Text = "Add to moblie device";
            this.tsmiAppsMoblie.Click += new System.EventHandler(this.tsmiAppsMoblie_Click);
            // 
            // tsmiAppsiItunes
            // 
            this.tsmiAppsiItunes.BackColor = System.Drawing.Color.White;
            this.tsmiAppsiItunes.Font = new System.Drawing.Font("微软雅黑", 9F);
            this.tsmiAppsiItunes.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiAppsiItunes.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiAppsiItunes.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiAppsiItunes.HoverImage = null;
            this.tsmiAppsiItunes.Name = "tsmiAppsiItunes";
            this.tsmiAppsiItunes.NormalBackColor = System.Drawing.Color.White;
            this.tsmiAppsiItunes.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiAppsiItunes.NormalImage = null;
            this.tsmiAppsiItunes.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiAppsiItunes.Size = new System.Drawing.Size(203, 36);
            this.tsmiAppsiItunes.Text = "Add to iTunes";
            this.tsmiAppsiItunes.Click += new System.EventHandler(this.tsmiAppsiItunes_Click);
            // 
            // tsmiAppsMore
            // 
            this.tsmiAppsMore.BackColor = System.Drawing.Color.White;
            this.tsmiAppsMore.Font = new System.Drawing.Font("微软雅黑", 9F);
            this.tsmiAppsMore.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiAppsMore.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiAppsMore.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiAppsMore.HoverImage = null;
            this.tsmiAppsMore.Name = "tsmiAppsMore";
            this.tsmiAppsMore.NormalBackColor = System.Drawing.Color.White;
            this.tsmiAppsMore.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiAppsMore.NormalImage = null;
            this.tsmiAppsMore.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiAppsMore.Size = new System.Drawing.Size(203, 36);
            this.tsmiAppsMore.Text = "More";
            this.tsmiAppsMore.Click += new System.EventHandler(this.tsmiAppsMore_Click);
            // 
            // mainMenu
            // 
            this.mainMenu.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.mainMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsmiMainSettings,
            this.tsmiMainLang,
            this.tsmiMainRegister,
            this.toolStripSeparator3,
            this.tsmiMainUserGuide,
            this.tsmiMainForum,
            this.tsmiMainHelp,
            this.toolStripSeparator4,
            this.tsmiMainUpdate,
            this.tsmiMainAbout,
            this.tsmiMainShowChromeDevTools});
            this.mainMenu.Name = "mainMenu";
            this.mainMenu.Size = new System.Drawing.Size(137, 304);
            this.mainMenu.Opening += new System.ComponentModel.CancelEventHandler(this.mainMenu_Opening);
            // 
            // tsmiMainSettings
            // 
            this.tsmiMainSettings.BackColor = System.Drawing.Color.White;
            this.tsmiMainSettings.Font = new System.Drawing.Font("微软雅黑", 9F);
            this.tsmiMainSettings.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainSettings.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainSettings.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainSettings.HoverImage = null;
            this.tsmiMainSettings.Name = "tsmiMainSettings";
            this.tsmiMainSettings.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainSettings.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainSettings.NormalImage = null;
            this.tsmiMainSettings.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainSettings.Size = new System.Drawing.Size(138, 36);
            this.tsmiMainSettings.Text = "Settings";
            this.tsmiMainSettings.Click += new System.EventHandler(this.tsmiMainSettings_Click);
            // 
            // tsmiMainLang
            // 
            this.tsmiMainLang.BackColor = System.Drawing.Color.White;
            this.tsmiMainLang.Font = new System.Drawing.Font("微软雅黑", 9F);
            this.tsmiMainLang.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainLang.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainLang.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainLang.HoverImage = null;
            this.tsmiMainLang.Name = "tsmiMainLang";
            this.tsmiMainLang.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainLang.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainLang.NormalImage = null;
            this.tsmiMainLang.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainLang.Size = new System.Drawing.Size(138, 36);
            this.tsmiMainLang.Text = "Lang";
            // 
            // tsmiMainRegister
            // 
            this.tsmiMainRegister.BackColor = System.Drawing.Color.White;
            this.tsmiMainRegister.Font = new System.Drawing.Font("微软雅黑", 9F);
            this.tsmiMainRegister.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainRegister.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainRegister.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainRegister.HoverImage = null;
            this.tsmiMainRegister.Name = "tsmiMainRegister";
            this.tsmiMainRegister.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainRegister.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainRegister.NormalImage = null;
            this.tsmiMainRegister.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainRegister.Size = new System.Drawing.Size(138, 36);
            this.tsmiMainRegister.Text = "Register";
            this.tsmiMainRegister.Click += new System.EventHandler(this.tsmiMainRegister_Click);
            // 
            // toolStripSeparator3
            // 
            this.toolStripSeparator3.Name = "toolStripSeparator3";
            this.toolStripSeparator3.Size = new System.Drawing.Size(133, 6);
            // 
            // tsmiMainUserGuide
            // 
            this.tsmiMainUserGuide.BackColor = System.Drawing.Color.White;
            this.tsmiMainUserGuide.Font = new System.Drawing.Font("Arial", 9F);
            this.tsmiMainUserGuide.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainUserGuide.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainUserGuide.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainUserGuide.HoverImage = null;
            this.tsmiMainUserGuide.Name = "tsmiMainUserGuide";
            this.tsmiMainUserGuide.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainUserGuide.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainUserGuide.NormalImage = null;
            this.tsmiMainUserGuide.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainUserGuide.Size = new System.Drawing.Size(138, 36);
            this.tsmiMainUserGuide.Text = "User guide";
            this.tsmiMainUserGuide.Click += new System.EventHandler(this.tsmiMainUserGuide_Click);
            // 
            // tsmiMainForum
            // 
            this.tsmiMainForum.BackColor = System.Drawing.Color.White;
            this.tsmiMainForum.Font = new System.Drawing.Font("Arial", 9F);
            this.tsmiMainForum.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainForum.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainForum.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainForum.HoverImage = null;
            this.tsmiMainForum.Name = "tsmiMainForum";
            this.tsmiMainForum.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainForum.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainForum.NormalImage = null;
            this.tsmiMainForum.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainForum.Size = new System.Drawing.Size(138, 36);
            this.tsmiMainForum.Text = "Forum";
            this.tsmiMainForum.Click += new System.EventHandler(this.tsmiMainForum_Click);
            // 
            // tsmiMainHelp
            // 
            this.tsmiMainHelp.BackColor = System.Drawing.Color.White;
            this.tsmiMainHelp.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsmiMainSuggestWebsite,
            this.tsmiMainSupport,
            this.tsmiFeedback});
            this.tsmiMainHelp.Font = new System.Drawing.Font("Arial", 9F);
            this.tsmiMainHelp.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainHelp.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainHelp.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainHelp.HoverImage = null;
            this.tsmiMainHelp.Name = "tsmiMainHelp";
            this.tsmiMainHelp.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainHelp.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainHelp.NormalImage = null;
            this.tsmiMainHelp.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainHelp.Size = new System.Drawing.Size(138, 36);
            this.tsmiMainHelp.Text = "Help";
            // 
            // tsmiMainSuggestWebsite
            // 
            this.tsmiMainSuggestWebsite.BackColor = System.Drawing.Color.White;
            this.tsmiMainSuggestWebsite.Font = new System.Drawing.Font("Arial", 9F);
            this.tsmiMainSuggestWebsite.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainSuggestWebsite.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainSuggestWebsite.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainSuggestWebsite.HoverImage = null;
            this.tsmiMainSuggestWebsite.Name = "tsmiMainSuggestWebsite";
            this.tsmiMainSuggestWebsite.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainSuggestWebsite.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainSuggestWebsite.NormalImage = null;
            this.tsmiMainSuggestWebsite.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainSuggestWebsite.Size = new System.Drawing.Size(200, 36);
            this.tsmiMainSuggestWebsite.Text = "Suggest new videosite";
            this.tsmiMainSuggestWebsite.Click += new System.EventHandler(this.tsmiMainSuggestWebsite_Click);
            // 
            // tsmiMainSupport
            // 
            this.tsmiMainSupport.BackColor = System.Drawing.Color.White;
            this.tsmiMainSupport.Font = new System.Drawing.Font("Arial", 9F);
            this.tsmiMainSupport.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainSupport.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainSupport.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainSupport.HoverImage = null;
            this.tsmiMainSupport.Name = "tsmiMainSupport";
            this.tsmiMainSupport.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainSupport.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainSupport.NormalImage = null;
            this.tsmiMainSupport.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainSupport.Size = new System.Drawing.Size(200, 36);
            this.tsmiMainSupport.Text = "Support";
            this.tsmiMainSupport.Click += new System.EventHandler(this.tsmiMainSupport_Click);
            // 
            // tsmiFeedback
            // 
            this.tsmiFeedback.BackColor = System.Drawing.Color.White;
            this.tsmiFeedback.Font = new System.Drawing.Font("Arial", 9F);
            this.tsmiFeedback.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiFeedback.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiFeedback.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiFeedback.HoverImage = null;
            this.tsmiFeedback.Name = "tsmiFeedback";
            this.tsmiFeedback.NormalBackColor = System.Drawing.Color.White;
            this.tsmiFeedback.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiFeedback.NormalImage = null;
            this.tsmiFeedback.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiFeedback.Size = new System.Drawing.Size(200, 36);
            this.tsmiFeedback.Text = "Feedback";
            this.tsmiFeedback.Click += new System.EventHandler(this.tsmiFeedback_Click);
            // 
            // toolStripSeparator4
            // 
            this.toolStripSeparator4.Name = "toolStripSeparator4";
            this.toolStripSeparator4.Size = new System.Drawing.Size(133, 6);
            // 
            // tsmiMainUpdate
            // 
            this.tsmiMainUpdate.BackColor = System.Drawing.Color.White;
            this.tsmiMainUpdate.Font = new System.Drawing.Font("微软雅黑", 9F);
            this.tsmiMainUpdate.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainUpdate.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainUpdate.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainUpdate.HoverImage = null;
            this.tsmiMainUpdate.Name = "tsmiMainUpdate";
            this.tsmiMainUpdate.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainUpdate.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainUpdate.NormalImage = null;
            this.tsmiMainUpdate.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainUpdate.Size = new System.Drawing.Size(138, 36);
            this.tsmiMainUpdate.Text = "Update";
            this.tsmiMainUpdate.Click += new System.EventHandler(this.tsmiMainUpdate_Click);
            // 
            // tsmiMainAbout
            // 
            this.tsmiMainAbout.BackColor = System.Drawing.Color.White;
            this.tsmiMainAbout.Font = new System.Drawing.Font("Arial", 9F);
            this.tsmiMainAbout.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainAbout.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainAbout.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainAbout.HoverImage = null;
            this.tsmiMainAbout.Name = "tsmiMainAbout";
            this.tsmiMainAbout.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainAbout.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainAbout.NormalImage = null;
            this.tsmiMainAbout.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainAbout.Size = new System.Drawing.Size(138, 36);
            this.tsmiMainAbout.Text = "About";
            this.tsmiMainAbout.Click += new System.EventHandler(this.tsmiMainAbout_Click);
            // 
            // tsmiMainShowChromeDevTools
            // 
            this.tsmiMainShowChromeDevTools.BackColor = System.Drawing.Color.White;
            this.tsmiMainShowChromeDevTools.Font = new System.Drawing.Font("Arial", 9F);
            this.tsmiMainShowChromeDevTools.ForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainShowChromeDevTools.HoverBackColor = System.Drawing.Color.FromArgb(243, 247, 250);
            this.tsmiMainShowChromeDevTools.HoverForeColor = System.Drawing.Color.FromArgb(99, 168, 235);
            this.tsmiMainShowChromeDevTools.HoverImage = null;
            this.tsmiMainShowChromeDevTools.Name = "tsmiMainShowChromeDevTools";
            this.tsmiMainShowChromeDevTools.NormalBackColor = System.Drawing.Color.White;
            this.tsmiMainShowChromeDevTools.NormalForeColor = System.Drawing.Color.FromArgb(102, 102, 102);
            this.tsmiMainShowChromeDevTools.NormalImage = null;
            this.tsmiMainShowChromeDevTools.Padding = new System.Windows.Forms.Padding(2, 8, 0, 8);
            this.tsmiMainShowChromeDevTools.Size = new System.Drawing.Size(147, 36);
            this.tsmiMainShowChromeDevTools.Text = "Show DevTools";
            this.tsmiMainShowChromeDevTools.Visible = false;
            this.tsmiMainShowChromeDevTools.Click += new System.EventHandler(this.tsmiMainShowChromeDevTools_Click);
            // 
            // btnActivate
            // 
            this.btnActivate.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnActivate.AutoWidth = false;
            this.btnActivate.BackColor = System.Drawing.Color.Transparent;
            this.btnActivate.ColorStyle = Zenvitor.VideoDownloadCapture.Controls.RoundButton2.ButtonColorStyle.SolidBlue;
            this.btnActivate.Font = new System.Drawing.Font("Arial", 9F);
            this.btnActivate.HPadding = 25;
            this.btnActivate.Location = new System.Drawing.Point(1117, 66);
            this.btnActivate.Margin = new System.Windows.Forms.Padding(4);
            this.btnActivate.Name = "btnActivate";
            this.btnActivate.Size = new System.Drawing.Size(72, 22);
            this.btnActivate.TabIndex = 8;
            this.btnActivate.TextStr = "Activate";
            this.btnActivate.RegionClick += new System.EventHandler(this.btnActivate_RegionClick);
            // 
            // VDCMainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(1200, 742);
            this.Controls.Add(this.btnActivate);
            this.Controls.Add(this.pnlContent);
            this.Controls.Add(this.pnlStatus);
            this.Controls.Add(this.tileConvert);
            this.Controls.Add(this.tileRecord);
            this.Controls.Add(this.tileLibrary);
            this.Controls.Add(this.tileDetecting);
            this.Controls.Add(this.tileDownload);
            this.Margin = new System.Windows.Forms.Padding(8);
            this.MaximumSize = new System.Drawing.Size(4000, 2172);
            this.Name = "VDCMainForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Video Download Capture";
            this.notifyIconMenu.ResumeLayout(false);
            this.pnlStatus.ResumeLayout(false);
            this.appsMenu.ResumeLayout(false);
            this.mainMenu.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
