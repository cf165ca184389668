/*
 * Starts and shuts down the desktop application. When the internal detect flag is set, it may
 * first run a sub-process role and exit with that role's code. Otherwise it enforces a single
 * instance, installs exception loggers, loads settings, applies the Unlimited authorization, then
 * initializes the two communication modules from info objects built by the helper methods below.
 * It then starts the download, recording, conversion and optional grabber modules and runs the
 * main form. After the form closes it releases these in roughly reverse order. A language-change
 * handler rebuilds the communication info so it follows the current language.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.WinForm;
using log4net;
using System.Threading;
using System.Globalization;
using Newtonsoft.Json;
using System.Security.Permissions;
using System.Threading.Tasks;
using Zenvitor.WinAPI;
using Zenvitor.CommUtilities.Unlimited;
using Zenvitor.Utils.ScreenRecorder;
using Zenvitor.VideoDownloadCapture.Download;
using Zenvitor.Utils.VideoGrabber;
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native.Unlimited;
using System.Runtime.ExceptionServices;
using Zenvitor.CommUtilities.Native;
using CommWindowInfo = Zenvitor.CommUtilities.CommWindowInfo;
using CommAppInfo = Zenvitor.CommUtilities.CommAppInfo;
using CommNativeAppInfo = Zenvitor.CommUtilities.Native.CommAppInfo;
using CommNativeProductInfo = Zenvitor.CommUtilities.Native.CommProductInfo;
using CommNativeWindowInfo = Zenvitor.CommUtilities.Native.CommWindowInfo;

namespace Zenvitor.VideoDownloadCapture
{
    static class Program
    {
        #region private 

        /// <summary>
        /// Stays null until Main assigns it, which is why the exception handlers test it before
        /// logging.
        /// </summary>
        static ILog log;

        /// <summary>
        /// Cast to CommProduct.enumProductID wherever product info is looked up, so the native app
        /// info and ProductInfo use the same ID.
        /// </summary>
        private const int NativeProductID = 2;

        #endregion

        #region public

        public static bool Exiting { get; set; }
        /// <summary>
        /// Set to true only in UnlimitedAuthorizeCheck, and only when the app was launched by
        /// Unlimited.
        /// </summary>
        public static bool StartedByUnlimited { get; private set; }

        /// <summary>
        /// Caches the marker-file check: -1 means not checked yet, 1 means the file was present, 0
        /// means it was absent.
        /// </summary>
        private static int enableInternalDetectAndLibFlag = -1;
        public static bool EnableInternalDetectAndLib
        {
            get
            {
                if (enableInternalDetectAndLibFlag < 0)
                {
                    // The file is probed only on the first read, so adding or removing it later
                    // has no effect until the process restarts.
                    enableInternalDetectAndLibFlag = File.Exists(Application.StartupPath + @"\EnableInternalDetectAndLib.txt") ? 1 : 0;
                }
                // True if the marker file exists or SystemAboveWin7 is true, so on a 10.0 system
                // the file makes no difference.
                return enableInternalDetectAndLibFlag > 0 || SystemAboveWin7;
            }                
        }

        #endregion

        #region main entry

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        [HandleProcessCorruptedStateExceptions]
        static void Main()
        {
            // Init envrionment variables

            Environment.CurrentDirectory = Application.StartupPath;
            // Set in this process's environment before any other startup step, so processes
            // started afterwards inherit it.
            Environment.SetEnvironmentVariable("VDCAppDataPath", AppSettings.UserAppDataPath);

            // init logger
            log = LogManager.GetLogger("MainLog");

            // detect
            if (EnableInternalDetectAndLib)
            {
                int subProcExitCode = Zenvitor.Utils.VideoGrabber.Initialization.ExecuteProcess();
                // A non-negative code ends Main at once with that exit code, before the mutex,
                // exception handlers or settings are set up. A negative code continues normal
                // startup.
                if (subProcExitCode >= 0)
                {
                    Environment.ExitCode = subProcExitCode;
                    return;
                }
            }
            
            // ensure the program is unique.
            CheckProgramUnique();

            // global exception handler.

            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
            // These handlers only log, and they are attached after the sub-process and uniqueness
            // checks, so exceptions in those steps are not logged here.
            Application.ThreadException += Application_ThreadException;
            AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;
            TaskScheduler.UnobservedTaskException += TaskScheduler_UnobservedTaskException;

            log.Info("App starting...");

            // output environment info by logger
            LogEnvironmentInfo(log);

            // init program
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // The command line is parsed before AppSettings.Load, so it only sets
            // App.StartedWithWindows and does not touch stored settings.
            ParseCmdLines(Environment.GetCommandLineArgs(), log);
            AppSettings.Load();
            log.Info("App type is: " + AppSettings.AppType);

            // authorize
            UnlimitedAuthorizeCheck();

            // Init comm module
            CommInfo.Init(GetCommWindowInfo(), GetCommAppInfo(), GetCommUrlInfo());
            LangHelper.Initilize();
            // When the language changes, the app and URL info and the native product info are
            // rebuilt from the current settings, because they depend on AppSettings.Language.
            LangHelper.LanguageChanged += () =>
            {
                CommInfo.AppInfo = GetCommAppInfo();
                CommInfo.UrlInfo = GetCommUrlInfo();
                CommNative.UpdateProductInfo(GetCommProductNativeInfo(), AppSettings.Language, App.Name);
                CommNative.UpdateLanguage(AppSettings.Language);
            };
            // GetCommAppNativeInfo reads CommInfo.AppInfo.GUID, so this call comes after
            // CommInfo.Init. Each Get...NativeInfo helper returns null if building its object
            // throws.
            CommNative.Init(GetCommAppNativeInfo(), GetCommProductNativeInfo(), GetCommWindowNativeInfo());

            // set dpi aware
            DpiHelper.SetDpiAware();

            // init other core modules.
            DownloadEnv.Initialize();
            RecorderConfig.LoadConfig();
            RecordEnv.InitRecorder(true, false, true);
            VideoConverterModule.Initialize();
            if (EnableInternalDetectAndLib)
            {
                // Matched by the grabber UnInitialize during shutdown, which is guarded by the
                // same flag.
                VideoGrabberModule.Initialize();
            }

            // run program.
            try
            {
                // Blocks until the main form's message loop ends. If the loop throws, the error is
                // logged, detection is stopped and a message is shown, and shutdown still runs
                // below.
                Application.Run(VDCMainForm.Instance);
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Fatal error: " + ex.ToString());
                DownloadDetecter.StopDetect();
                MessageBox.Show(Lang.Get("close_for_error"));
            }

            
            // uninit other core modules
            RecordEnv.UninitRecorder();
            // The recorder config is saved after the recorder is uninitialized.
            RecorderConfig.SaveConfig();
            Zenvitor.Utils.VideoConverter.Initialization.UnInitialize();
            if (EnableInternalDetectAndLib)
            {
                Zenvitor.Utils.VideoGrabber.Initialization.UnInitialize();
            }

            // clear proxy environment variable set by hand.
            ProxySetting.ClearSettings();

            // save settings
            AppSettings.Save();

            // release single instance lock
            SingleInstance.ReleaseMutex();

            // release communication module
            CommInfo.Dispose();
            // Both communication modules are released only after settings are saved and the
            // single-instance mutex is released.
            CommNative.Dispose();

            // output log
            log.InfoFormat("App exited.");
        }

        /// <summary>
        /// Writes the OS version, bitness, installed UI culture, app name, app version and raw
        /// command line to the log.
        /// </summary>
        private static void LogEnvironmentInfo(ILog log)
        {
            log.InfoFormat("System: {0} {1}, {2}.",
                                System.Environment.OSVersion.ToString(),
                                System.Environment.Is64BitOperatingSystem ? "64bit" : "32bit",
                                System.Globalization.CultureInfo.InstalledUICulture.Name);
            log.InfoFormat("App: {0}, {1}.",
                                App.CommonName,
                                App.Version);
            log.InfoFormat("CommandLine: {0}.",
                                        System.Environment.CommandLine);
        }

        /// <summary>
        /// 保证程序唯一运行
        /// </summary>
        static void CheckProgramUnique()
        {
            // 创建互斥
            try
            {
                // A false result means another instance holds the mutex. If that instance's main
                // window handle is found, it is sent "SHOW_MAIN_WINDOW". This process then exits
                // with code 1.
                if (!SingleInstance.CreateMutex())
                {
                    // 程序正在运行
                    IntPtr mainWnd = AppSettings.GetMainWindowHandle();
                    if (mainWnd != IntPtr.Zero)
                    {
                        Win32.SendArgs(mainWnd, "SHOW_MAIN_WINDOW");
                    }
                    Environment.Exit(1);
                }
            } 
            catch
            {
            }
        }

        /// <summary>
        /// parse cmd lines. 
        /// </summary>
        /// <param name="args"></param>
        /// <param name="log"></param>
        static void ParseCmdLines(string[] args, ILog log)
        {
            // Starts at index 1 because GetCommandLineArgs puts the program path at index 0. The
            // test is a substring match, so an argument like "-autoStart=1" also counts, and the
            // loop stops at the first match.
            for (int i = 1; i < args.Length; i++)
            {
                if (args[i].Contains("autoStart"))
                {
                    App.StartedWithWindows = true;
                    log.Info("Auto stared.");
                    break;
                }
            }
        }

        /// <summary>
        /// exceptions are handled here.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        static void Application_ThreadException(object sender, System.Threading.ThreadExceptionEventArgs e)
        {
            // UI-thread exceptions arrive here because of CatchException mode. They are only
            // logged, and the application keeps running.
            if (log != null) log.ErrorFormat("Thread Exception: " + e.Exception.ToString());
        }

        static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            if (log != null) log.ErrorFormat("Domain Exception: " + e.ExceptionObject.ToString());
        }

        static void TaskScheduler_UnobservedTaskException(object sender, UnobservedTaskExceptionEventArgs e)
        {
            if (log != null) log.ErrorFormat("TaskScheduler Exception: " + e.Exception.ToString());
            // Marks the task exception as observed, so the runtime's unobserved-task policy does
            // not escalate it.
            e.SetObserved();
        }

        #endregion

        #region private

        public static bool SystemAboveWin7
        {
	        get
	        {
                // Checks the OS version numbers. For example, 6.0 gives false, while 6.1 gives
                // true (Minor 1 > 0) and 10.0 gives true (Major 10 > 6).
                return Environment.OSVersion.Version.Major > 6 || (Environment.OSVersion.Version.Major == 6 && Environment.OSVersion.Version.Minor > 0);
	        }
        }

        /// <summary>
        /// get communication window info.
        /// </summary>
        /// <returns></returns>
        static CommWindowInfo GetCommWindowInfo()
        {
            // Reading Handle makes WinForms create the form's window handle if it does not exist
            // yet, which happens here before Application.Run.
            return new CommWindowInfo
            {
                Handle = VDCMainForm.Instance.Handle,
                Icon = ResMgr.Table.AppIcon,
            };
        }

        /// <summary>
        /// get common application communitizeinformation.
        /// </summary>
        /// <returns></returns>
        static CommAppInfo GetCommAppInfo()
        {
            return new CommAppInfo
            {
                AppID = App.ProductID,
                Version = App.Version,
                Language = AppSettings.Language,
                PurchaseType = CommUtilities.enumPurchaseType.Normal,
                LicenseCompare = RegisterMgr.OnlyLicenseCode ? null : new RegisterMgr.LicenseComparor(),
                ActivateType = CommUtilities.enumAppActivateType.Normal_Guid | CommUtilities.enumAppActivateType.Normal_MachineCode_LicenseCode,
                LicenseSaveLocation = CommUtilities.enumLicenseLocation.AddInPath
            };
        }

        /// <summary>
        /// get common url information.
        /// </summary>
        /// <returns></returns>
        static Zenvitor.CommUtilities.CommUrlInfo GetCommUrlInfo()
        {
            // Order and Renew both point to Urls.Purchase.
            return new Zenvitor.CommUtilities.CommUrlInfo()
            {
                Home = Urls.HomePage,
                Order = Urls.Purchase,
                Renew = Urls.Purchase,
                Forum = Urls.Forum,
                Support = Urls.Support,
                FAQ = Urls.FAQ
            };
        }

        /// <summary>
        /// login and authorize for Unlimited product.
        /// </summary>
        static void UnlimitedAuthorizeCheck()
        {
            // Runs on every start. The settings below change only when NativeUnlimited reports
            // that the app was launched by Unlimited.
            NativeUnlimited.AuthorizeCheck();

            if (NativeUnlimited.LaunchedByUnlimited)
            {
                StartedByUnlimited = true;
                AppSettings.Language = NativeUnlimited.AuthorizedAppLanguage;
                AppSettings.SetAppType(NativeUnlimited.AuthorizedAppType);
                log.InfoFormat("Started by Unlimited, {0}, {1}.", AppSettings.Language, AppSettings.AppType);

                // Language changes pushed by Unlimited go through LangHelper.ChangeLanguage, so
                // they also trigger the LanguageChanged handler registered in Main.
                Unlimited.OnLanguageChanged += (langName) =>
                {
                    LangHelper.ChangeLanguage(langName);
                };
            }
        }

        #endregion

        #region new core

        /// <summary>
        /// get product info according to language and app type.
        /// </summary>
        public static CommProduct.CommProductInfo ProductInfo
        {
            get
            {
                // Looked up again on every access from the current language and app type, so it
                // always reflects the latest AppSettings.
                return CommProduct.GetProductInfo((CommProduct.enumProductID)NativeProductID, AppSettings.Language, AppSettings.AppType);
            }
        }

        /// <summary>
        /// get communication application native info.
        /// </summary>
        /// <returns></returns>
        static CommNativeAppInfo GetCommAppNativeInfo()
        {
            try
            {           
                // If any lookup throws, for example a product lookup or CommInfo.AppInfo, the
                // whole object is abandoned and null is returned.
                CommNativeAppInfo commNativeAppInfo = new CommNativeAppInfo()
                {
                    AppID = NativeProductID,
                    Name = CommProduct.GetProductIdentify((CommProduct.enumProductID)NativeProductID),
                    LocalizedName = CommProduct.GetProductInfo((CommProduct.enumProductID)NativeProductID, AppSettings.Language).Name,
                    AppType = AppSettings.AppType,
                    AppVersion = App.Version,
                    Language = AppSettings.Language,
                    CommGuid = CommInfo.AppInfo.GUID,
                    UseMutilLogin = false,
                };
                return commNativeAppInfo;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// get communication product native info.
        /// </summary>
        /// <returns></returns>
        static CommNativeProductInfo GetCommProductNativeInfo()
        {
            try
            {
                // Each URL reads ProductInfo separately, so the product lookup runs six times. Any
                // exception among them makes the method return null.
                CommNativeProductInfo commProductInfo = new CommNativeProductInfo()
                {
                    HomeUrl = ProductInfo.HomeUrl,
                    ProductUrl = ProductInfo.ProductUrl,
                    ForumUrl = ProductInfo.ForumUrl,
                    FAQUrl = ProductInfo.FAQUrl,
                    SupportUrl = ProductInfo.SupportUrl,
                    StoreUrl = ProductInfo.StoreUrl
                };
                return commProductInfo;
            }
            catch { }
            return null;
        }

        /// <summary>
        /// get communication window native info.
        /// </summary>
        /// <returns></returns>
        static CommNativeWindowInfo GetCommWindowNativeInfo()
        {
            try
            {
                CommNativeWindowInfo commWindowNativeInfo = new CommNativeWindowInfo()
                {
                    Icon = ResMgr.Table.AppIcon,
                };
                return commWindowNativeInfo;
            }
            catch
            {
                return null;
            }
        }

        #endregion
    }
}
