using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Persistent settings of the program, kept as a JSON object in settings.json under
    /// UserAppDataPath. Every public static property with a setter is saved and read back by name.
    /// </summary>
    public static class AppSettings
    {
        // The logger is taken when needed: log4net reads its configuration on the first
        // GetLogger, which must come after Program has set VDCAppDataPath from UserAppDataPath.
        private static ILog log { get { return LogManager.GetLogger(typeof(AppSettings)); } }
        private static string userAppDataPath;

        /// <summary>
        /// Per-user data folder; usable before Load, created on first use.
        /// </summary>
        public static string UserAppDataPath
        {
            get
            {
                if (userAppDataPath == null)
                {
                    userAppDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zenvitor", "VideoDownloadCapture");
                    Directory.CreateDirectory(userAppDataPath);
                }
                return userAppDataPath;
            }
            internal set { userAppDataPath = value; Directory.CreateDirectory(value); }
        }

        public static string SettingsFile { get { return Path.Combine(UserAppDataPath, "settings.json"); } }

        public static string AppType { get; private set; } = "";
        public static string Language { get; set; } = "English";
        public static string PurchaseType { get; set; } = "";
        public static int MainWindowHandle { get; set; }

        public static bool HotkeyEnabled { get; set; } = true;
        public static Keys HotkeyRecStart { get; set; } = Keys.Control | Keys.F7;
        public static Keys HotkeyRecStop { get; set; } = Keys.Control | Keys.F8;
        public static Keys HotkeyRecPauseResume { get; set; } = Keys.Control | Keys.F9;
        public static Keys HotkeyRecToolbarShowHide { get; set; } = Keys.Control | Keys.F10;
        public static bool HotkeyShowErrorTip { get; set; } = true;

        public static int DownloadCompletedConcurrencyDec { get; set; }
        public static int DownloadCompletedConcurrencyCus { get; set; }
        public static int DownloadCompletedConcurrency { get; set; }
        public static bool DownloadDefaultBrowerDetect { get; set; }
        /// <summary>Port of the detection proxy on 127.0.0.1; 0 takes a free one.</summary>
        public static int DownloadDetectProxyPort { get; set; } = 8888;
        public static int DownloadFinishTask { get; set; }
        public static string DownloadOutputDir { get; set; } = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyVideos), "VideoDownloadCapture");
        public static string DownloadAudioFormat { get; set; } = "mp3";
        public static int DownloadOutputType { get; set; }
        /// <summary>enumVideoQuality of the format picked for a page (High: at least 1920 wide).</summary>
        public static int DownloadQuality { get; set; } = 2;
        public static Zenvitor.Net.Video.SpiderVideoAuthenticationInfo[] DownloadAuthenticationInfos { get; set; } = new Zenvitor.Net.Video.SpiderVideoAuthenticationInfo[0];

        public static bool ConfirmOnClose { get; set; } = true;
        public static bool CloseToTray { get; set; } = true;

        public static void SetAppType(string appType)
        {
            AppType = appType ?? "";
        }

        public static IntPtr GetMainWindowHandle()
        {
            // Read from the file, since a second copy asks before its own Load.
            try
            {
                var saved = JObject.Parse(File.ReadAllText(SettingsFile))["MainWindowHandle"];
                return saved == null ? IntPtr.Zero : new IntPtr((int)saved);
            }
            catch
            {
                return IntPtr.Zero;
            }
        }

        public static void SaveMainWindowHandle(int handle)
        {
            MainWindowHandle = handle;
            Save();
        }

        private static PropertyInfo[] Stored
        {
            get
            {
                return Array.FindAll(typeof(AppSettings).GetProperties(BindingFlags.Public | BindingFlags.Static),
                    p => p.GetSetMethod(true) != null && p.Name != "UserAppDataPath");
            }
        }

        public static void Load()
        {
            if (!File.Exists(SettingsFile))
                return;
            try
            {
                var json = JObject.Parse(File.ReadAllText(SettingsFile));
                foreach (var p in Stored)
                {
                    var value = json[p.Name];
                    if (value != null && value.Type != JTokenType.Null)
                        p.SetValue(null, value.ToObject(p.PropertyType));
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error loading settings, {0}.", ex.Message);
            }
        }

        public static void Save()
        {
            try
            {
                var json = new JObject();
                foreach (var p in Stored)
                {
                    var value = p.GetValue(null);
                    json[p.Name] = value == null ? null : JToken.FromObject(value);
                }
                File.WriteAllText(SettingsFile, json.ToString(Formatting.Indented));
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error saving settings, {0}.", ex.Message);
            }
        }
    }
}
