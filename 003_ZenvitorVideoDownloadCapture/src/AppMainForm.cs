/*
 * Base form for the application's main window. On load it hands its window handle to the passport
 * UI and app settings, subscribes to account events, and gives RegisterMgr's trial and
 * decode-count methods to the converter and HTTP detection modules as delegates. WndProc takes
 * over WM_COPYDATA requests to show VDCMainForm and lets the hotkey helper consume messages before
 * the default handler sees them. Derived forms call the protected helpers for hotkey registration,
 * license and update checks, feedback and DirectExit.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native;
using log4net;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.Utils.Record;
using Zenvitor.Utils.VideoConverter.UserControlConvert;
using Zenvitor.Utils.VideoGrabber.Utilities;
using Zenvitor.Utils.VideoGrabber;
using Zenvitor.VideoDownloadCapture.Recording;
using Zenvitor.WinAPI;
using Process = System.Diagnostics.Process;
using Timer = System.Windows.Forms.Timer;

namespace Zenvitor.VideoDownloadCapture
{
    public class AppMainForm : MainFrameForm
    {
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// True only after DirectExit runs, and it is set before DoClose so code running during the
        /// close can read it.
        /// </summary>
        protected bool DirectExiting { get; set; } = false;

        private ILog log = LogManager.GetLogger(typeof(AppMainForm));

        public AppMainForm()
        {
            InitializeComponent();
        }

        #region " 退出 "

        protected void DirectExit()
        {
            DirectExiting = true;
            DoClose();
        }
        #endregion

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            Passport.UIInit(Handle, false);
            AppSettings.SaveMainWindowHandle(Handle.ToInt32());

            if (!DesignMode)
            {
                // UseAccount is read before Initialize; if Initialize changes it, the order and
                // renew URLs are both pointed at the purchase page.
                var useaccount = Account.UseAccount;
                Account.Initialize(this);
                Account.PassportWillExpire += (sender, args) =>
                {
                    this.SafeInvokeCallback(() =>
                    {
                        ShowAccountAlert = true;
                    });
                };
                Account.NewMessage += newMessageCount =>
                {
                    this.SafeInvokeCallback(() =>
                    {
                        NewMessageCount = newMessageCount;
                    });
                };

                if (useaccount != Account.UseAccount)
                {
                    CommInfo.UrlInfo.Order = Urls.Purchase;
                    CommInfo.UrlInfo.Renew = Urls.Purchase;
                }
            }

            VideoConverterModule.UpdateTrailReminder();

            // RegisterMgr stays the single source for trial warnings and decode counts, because
            // other modules call these delegates instead of their own logic.
            UserControlConvert.WarnTrialT = RegisterMgr.WarnTrial3;
            UserControlConvert.WarnTrialWithCommT = RegisterMgr.WarnTrialWithComm;
            DetectedHttpService.GetDecCount = RegisterMgr.GetDecCount;
            UserControlConvert.GetProduct(App.IsGemsoft);
        }

        protected override void WndProc(ref Message m)
        {
            if (m.Msg == AppConstants.WM_COPYDATA)
            {
                // lParam points to a COPYDATASTRUCT whose lpData is read as a null-terminated
                // UTF-16 string. Every WM_COPYDATA returns here without reaching base, whether or
                // not the text matches.
                var copyData = (Win32.CopyDataStruct)Marshal.PtrToStructure(m.LParam, typeof(Win32.CopyDataStruct));
                var data = Marshal.PtrToStringUni(copyData.lpData);
                if (data == "SHOW_MAIN_WINDOW")
                {
                    VDCMainForm.ShowForm();
                }
                return;
            }

            // Hotkey messages are examined only while hotkeys are enabled. When HandleMessages
            // reports it handled the message, the base handler is skipped.
            if (AppSettings.HotkeyEnabled && HotkeyHelper.HandleMessages(ref m))
            {
                return;
            }

            base.WndProc(ref m);
        }


        #region " 热键 "
        /// <summary>
        /// needSetHotkey ends true only when registration fails and the user answers Yes, which
        /// tells the caller to open hotkey setup. userSetting marks a call made after the user
        /// edited hotkeys: it always leads to the prompt, and its negation is passed to the dialog.
        /// </summary>
        protected void RegisterHotkey(ref bool needSetHotkey, bool userSetting = false)
        {
            needSetHotkey = false;
            if (!AppSettings.HotkeyEnabled)
            {
                return;
            }

            var items = new List<HotkeyInfo>();
            items.Add(new HotkeyInfo("RecStart", "",
        AppSettings.HotkeyRecStart,
        RecordProcessor.QuickRecord));
            items.Add(new HotkeyInfo("RecStop", "",
                AppSettings.HotkeyRecStop,
                RecordProcessor.StopRecording));
            items.Add(new HotkeyInfo("RecPauseResume", "",
                AppSettings.HotkeyRecPauseResume,
                RecordProcessor.PauseOrResume));
            items.Add(new HotkeyInfo("RecToolbarShowHide", "",
                AppSettings.HotkeyRecToolbarShowHide,
                RecordProcessor.ShowOrHideToolbar));
            // All four actions are registered at once against this window's handle; when any of
            // them fails, GetFailedKeyNames supplies the names listed in the message.
            var succeeded = HotkeyHelper.RegisterHotkeys(Handle, items);

            if (succeeded)
            {
                return;
            }

            // 初始化的时候，不管有没有用户设置过都需要 此次需要设置的，但是没设置过
            // 有用户设置过，但是没有启用提示的
            // 非开机启动的，都提示
            if (!userSetting && (!AppSettings.HotkeyShowErrorTip || App.StartedWithWindows))
            {
                return;
            }

            var msg =
                $"{Lang.Get("rec_HotkeyRegisterError")}\n{HotkeyHelper.GetFailedKeyNames()}\n{Lang.Get("rec_HotkeyChangeAsk")}";
            bool showErrorTip = false;
            if (MessageBoxForm.Show(this, msg, App.Name,
                    MessageBoxButtons.YesNo, MessageBoxIcon.Error, !userSetting, ref showErrorTip) == DialogResult.Yes)
            {
                needSetHotkey = true; // 提示出现后用户点击了是
            }

            // The dialog's value in showErrorTip becomes the new HotkeyShowErrorTip, which decides whether
            // later startup failures prompt again.
            AppSettings.HotkeyShowErrorTip = showErrorTip;
        }

        #endregion

        #region " 注册等 "
        protected void CheckLicense()
        {
            if (!RegisterMgr.HasTrialLimited)
                return;
            log.Info("Not registerred.");

            // The mask covers the window while the trial warning runs and is removed afterwards.
            // Gemsoft builds show and hide the mask with no warning.
            ShowDisableMask(true);
            if (!App.IsGemsoft)
            {
                RegisterMgr.WarnTrial3();
            }

            ShowDisableMask(false);
        }

        #endregion


        #region " 更新 "
        protected void CheckUpdate(bool showPrompt)
        {
            if (showPrompt)
            {
                // Auto masking is off while the mask is shown by hand. Because the empty catch
                // swallows any exception from Check, the mask is always hidden and the flag
                // restored.
                AutoDisableMask = false;
                try
                {
                    ShowDisableMask(true);
                    Updater.Check();
                }
                catch
                {
                }
                ShowDisableMask(false);
                AutoDisableMask = true;
            }
            else
            {
                Updater.CheckSilent();
            }
        }
        #endregion

        #region " 反馈 "

        protected void ShowFeedback()
        {
            try
            {
                // Both folder spellings are searched and missing ones are skipped; every file
                // found is attached before submitting. Any exception, including one from
                // SubmitFeedback, is only logged with its message.
                var logDirs = new string[]
                {
                Path.Combine(AppSettings.UserAppDataPath, "log"),
                Path.Combine(AppSettings.UserAppDataPath, "Logs")
                };
                foreach (string logDir in logDirs)
                {
                    if (Directory.Exists(logDir))
                    {
                        var logFiles = Directory.GetFiles(logDir);
                        if (logFiles != null)
                        {
                            foreach (string f in logFiles)
                            {
                                Feedback.AddLogFile(f, true);
                            }
                        }
                    }
                }

                Feedback.SubmitFeedback();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in feedback adding log, {0}.", ex.Message);
            }
        }

        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout scaled by DPI from a 120 dpi base.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new SizeF(120F, 120F);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.ClientSize = new Size(286, 247);
            this.Margin = new Padding(8, 8, 8, 8);
            this.MaximumSize = new Size(4000, 2172);
            this.Name = "AppMainForm";
            this.Text = "AppMainForm";
            this.ResumeLayout(false);
        }
    }
}
