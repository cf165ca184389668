/*
 * Works out the application's registration and trial state by combining the license store in the
 * shared utilities library with the account subsystem. It then decides what the UI shows and which
 * upsell window appears. Status properties such as IsRegistered feed the visibility flags,
 * GetTrialDaysLeft and the email display helpers, so a change to either license source shifts all
 * of them. Register checks its input and hands it to License.Verify. The nested LicenseComparor
 * implements the library's comparison interface by rebuilding the expected code from an email with
 * chained MD5 digests. The WarnTrial methods toggle the main form's mask and topmost state around
 * a native limit window.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using Zenvitor.CommUtilities;
using log4net;

namespace Zenvitor.VideoDownloadCapture
{
    internal static class RegisterMgr
    {
        /// <summary>
        /// Trial length in days, passed to License.GetTrialDaysLeft when the copy is unregistered.
        /// </summary>
        public static int MaxTrialDays { get { return 3; } }
        /// <summary>
        /// Because &amp;&amp; binds tighter than ||, this is true for the "elrorix" type or for any
        /// "vol-" type except "vol-velredex-win". In this mode Register checks only the code and
        /// the UI hides the email.
        /// </summary>
        public static bool OnlyLicenseCode { get { return AppSettings.AppType == "elrorix" || AppSettings.AppType.StartsWith("vol-") && AppSettings.AppType != "vol-velredex-win"; } }

        /// <summary>
        /// Hidden in the VelreDex build, in account mode and when started by Unlimited. For the
        /// "cn" app type it also disappears once registered, while other types keep it after
        /// registration.
        /// </summary>
        public static bool ShowRegEntry { get { return !App.IsVelreDexVersion && !Account.UseAccount && !Program.StartedByUnlimited && (AppSettings.AppType != "cn" || !IsRegistered); } }
        /// <summary>
        /// Same gates as ShowRegEntry, except that a "cn" install registered with a public license
        /// still shows the info.
        /// </summary>
        public static bool ShowRegInfo { get { return !App.IsVelreDexVersion && !Account.UseAccount && !Program.StartedByUnlimited && (AppSettings.AppType != "cn" || !IsRegistered || !IsPublicLicense(GetRegisteredEmail())); } }
        /// <summary>
        /// Either a stored license or an activated account counts as registered.
        /// </summary>
        public static bool IsRegistered { get { return Zenvitor.CommUtilities.License.IsRegistered || Account.IsActived; } }
        /// <summary>
        /// Trial limits apply only while unregistered, and in account mode only once the account
        /// has expired.
        /// </summary>
        public static bool HasTrialLimited { get { return !IsRegistered && (!Account.UseAccount || Account.IsExpired); } }
        public static bool IsLicenseRegistered { get { return Zenvitor.CommUtilities.License.IsRegistered; } }
        /// <summary>
        /// Reads the license store's email directly, so an account email is never tested here,
        /// unlike ShowRegInfo which goes through GetRegisteredEmail.
        /// </summary>
        public static bool UsingPublicLicense { get { return IsRegistered && IsPublicLicense(Zenvitor.CommUtilities.License.RegisteredEmail); } }

        /// <summary>
        /// The expected code for an email is computed once and then served from this instance's
        /// cache.
        /// </summary>
        public class LicenseComparor : Zenvitor.CommUtilities.License.ILicenseCompare
        {
            /// <summary>
            /// Maps each email to its computed code. Keys are case-sensitive, so differently cased
            /// emails are computed and stored separately.
            /// </summary>
            private Dictionary<string, string> knownCodes = new Dictionary<string, string>();
            public bool Compare(string strEmail, string strCode)
            {
                // An empty email or code never matches, so no code is computed or cached for it.
                if (string.IsNullOrEmpty(strEmail) || string.IsNullOrEmpty(strCode))
                    return false;

                string strRealCode = "";
                if (knownCodes.ContainsKey(strEmail))
                    strRealCode = (string)knownCodes[strEmail];
                else
                {
                    //计算验证码
                    strRealCode = CalcCodeForEmail(strEmail);

                    // Add is only reached after ContainsKey failed, so a repeated email cannot
                    // raise a duplicate-key error.
                    knownCodes.Add(strEmail, strRealCode);
                }
                // Ordinal, case-sensitive comparison against the full 30-digit string.
                return strRealCode == strCode;

            }

            /// <summary>
            /// Turns the email into a 30-character string of decimal digits. Only App.IsSVR and the
            /// email affect the result, so the same email yields different codes in the two builds.
            /// </summary>
            static string CalcCodeForEmail(string email)
            {
                try
                {
                    // The email is spliced between fixed text fragments many times. Editing any
                    // fragment, or the order of the appends, changes every computed code and
                    // invalidates codes already issued.
                    StringBuilder sources = new StringBuilder();
                    sources.Append(App.IsSVR ? "20140205FuckCrack3.0.0" : "20140205FuckCrack4.0.0");
                    sources.Append("ApoweasdfrsoftZenvitor YouTube Capture can help you download videos direct from most video sites like YouTube, Google, Myspace,asdfThe pasdfasrogram is easy to use, just specify the URL for the video you want to download and click start, everthing will be done.It also aMP4 Video Co");
                    sources.Append(email);
                    sources.Append("nverter, an professional");
                    sources.Append(email);
                    sources.Append(" DVD video MP4 converter, cafsafas");
                    sources.Append(email);
                    sources.Append("dfn convert alm");
                    sources.Append(email);
                    sources.Append("ost alghjjuio89o");
                    sources.Append(email);
                    sources.Append("8o8kl popular video formats such as DVDsdfsaffafVI, MPEG, 3GP, 3G2, Anima");
                    sources.Append(email);
                    sources.Append("ted GIF, MOV, MP4, H264, RM, WMV to MP4, Apple TV video");
                    sources.Append(email);
                    sources.Append(", PSP AVC Video, iPhosupport converting videos to specific video formats like AVI, MPEG4, DivX, XviD, iPod Video, iPhone format, MPEG, WMV, RAdvanced con");
                    sources.Append(email);
                    sources.Append("verting s");
                    sources.Append(email);
                    sources.Append("ettings allowasdfas you to");
                    sources.Append(email);
                    sources.Append(" adjust the");
                    sources.Append(email);
                    sources.Append(" quality of the video, and yo");
                    sources.Append(email);
                    sources.Append("u can disable video or audio of the video you want to convert. , MOV, Sony PSP, Zsdfafasujtyutyutyfune Video, 3G");
                    sources.Append(email);
                    sources.Append("P, 3G2, SWF, M4A, MP3, MP4, WAV, OGG, AA");
                    sources.Append(email);
                    sources.Append("C and AC3. ");
                    sources.Append(email);
                    sources.Append("etc. ne MP4asdff video kkujkujeasily and fast, convert audio formats like AC3, WMA, MP2, OGG, WAV, APE, CUE, CDA, AAasdfasfsdfC, M4A, MP3 to MP3, M4A, AAC directly. llows you to convert downloaded videos for iPod, iPhone, PSPasdfdafsdfsdfasdfasdf, Cell hjghjyPhone, Windows Media, Xvid and MP3.Note: fro");
                    sources.Append(email);
                    sources.Append("m time to time Yo");
                    sources.Append(email);
                    sources.Append("uTube ");
                    sources.Append(email);
                    sources.Append("c hanges ");
                    sources.Append(email);
                    sources.Append("their video fil");
                    sources.Append(email);
                    sources.Append("es hosting r");
                    sources.Append(email);
                    sources.Append("outine. So our YouTube download programs stop working. We work hard and usually fix such problems within a day or so and update your prog");
                    sources.Append(email);
                    sources.Append("ram automatically.");

                    // A second, independent source string built the same way; it is hashed
                    // separately and mixed in below.
                    StringBuilder plues = new StringBuilder();
                    plues.Append(App.IsSVR ? "201402053.0.0" : "20140205");
                    plues.Append("Video Converter is a powerful, versatile video conversion software , which");
                    plues.Append(email);
                    plues.Append(" can Convert video betwfasfeen almost any form");
                    plues.Append(email);
                    plues.Append("ats:AVVideryutyo Conv");
                    plues.Append(email);
                    plues.Append("erter for Mac is a powerful Mac");
                    plues.Append(email);
                    plues.Append(" video converter which can convert video files from one format to another format andCrop Video:Let you crop your movie video to remove black video sidafaes. Trim ");
                    plues.Append(email);
                    plues.Append("Moviejtyjyhjh:Allow you to trim yo");
                    plues.Append(email);
                    plues.Append("ur video files");
                    plues.Append(email);
                    plues.Append(" to capture your favorite clips. Update your program with Auto Update Mod");
                    plues.Append(email);
                    plues.Append("ule. Although YouTube changes their video files ho");
                    plues.Append(email);
                    plues.Append("sting ro");
                    plues.Append(email);
                    plues.Append("utine asdfasfsdfand Yfg");
                    plues.Append(email);
                    plues.Append("hfghouTu");
                    plues.Append(email);
                    plues.Append("be download programs stop working, we work hard and usually fix such problems quickly and update your program automatically. contains no spyware or adware. It's clearly free and absolutely safe to install and run.  conver");
                    plues.Append(email);
                    plues.Append("t video");
                    plues.Append(email);
                    plues.Append(" to audio ");
                    plues.Append(email);
                    plues.Append("for Mac OS X users");
                    plues.Append(email);
                    plues.Append(". It supports all video popu");
                    plues.Append(email);
                    plues.Append("lar formats indcluding flv, MPEG1, MPEfhfghG2, MP4, 3GP, 3G2, MOV, AVI, Mpeg TS/TP (for HD Video), etc. Video Converter for ");
                    plues.Append(email);
                    plues.Append("Mac can also c");
                    plues.Append(email);
                    plues.Append("onvert");
                    plues.Append(email);
                    plues.Append(" video to audio formats including WA");
                    plues.Append(email);
                    plues.Append("V, OGG, 3GP, Mp3 a");
                    plues.Append(email);
                    plues.Append("nd M4A.I (DivX, XviD, etc.), DV AVI, MP4 (i");
                    plues.Append(email);
                    plues.Append("nc. Sony PSP dhand Apple iPod), WMV, 3");
                    plues.Append(email);
                    plues.Append("GP, 3G2, QuickTime (MOV, QT), SWF, DVD, VO");
                    plues.Append(email);
                    plues.Append("B, VRO,MPG, MPEG 1,2,4, DAT, VCD, SVCD, ASF, ASX, MJPEG, H.263, H.264, ");
                    plues.Append(email);
                    plues.Append("Real Video (RM, RMVB), DVR-MS, MKV, OGM, FLV.");

                    string s = sources.ToString();
                    string p = plues.ToString();

                    // Indices 9 and 24 fall inside the fixed text appended before the first email.
                    // As a result, tm and io depend only on App.IsSVR and never on the email.
                    string s90 = s.Substring(9, 1);
                    string s401 = s.Substring(24, 1);
                    // Every MD5 result here has its '0' characters removed, so these digests are
                    // shorter than 32 characters and vary in length.
                    string tm = MD5(s90, 32).Replace("0", "");
                    string io = MD5(s401, 32).Replace("0", "");
                    // The first source is repeated three times with the two constant digests
                    // between the copies, then hashed. The final digest combines this with the
                    // digest of the second source.
                    string replen = s + tm + s + io + s;
                    string tp = MD5(p, 32).Replace("0", "");
                    string pt = MD5(replen, 32).Replace("0", "");
                    string codes = MD5(tp + pt, 32).Replace("0", "");

                    // Takes 21 characters starting at index 3 plus the last 3, giving 24 hex
                    // characters. This relies on the zero-stripped digest having at least 24
                    // characters.
                    string vdcs = codes.Substring(3, 21) + codes.Substring(codes.Length - 3);
                    string vdcsr = "";
                    // Each hex character is replaced by its character code in decimal: '1' to '9'
                    // become 49 to 57, 'a' to 'c' become 97 to 99, and 'd' to 'f' become 100 to
                    // 102. For example, "a3d" turns into "975110".
                    for (int cnt = 0; cnt < vdcs.Length; cnt++)
                    {
                        int zuixin = (int)vdcs[cnt];
                        vdcsr += zuixin.ToString();
                    }
                    // The 24 characters expand to between 48 and 72 digits, so skipping the first
                    // 4 and keeping 30 stays in range.
                    vdcsr = vdcsr.Substring(4, 30);

                    return vdcsr;
                }
                catch (Exception e)
                {
                    return e.ToString();
                }

            }
            /// <summary>
            /// Builds a lowercase hex MD5 of the ASCII bytes. Each byte is formatted without zero
            /// padding, so a byte of 0x0a yields "a" and the string can be shorter than 32
            /// characters.
            /// </summary>
            static string MD5(string strSource, short Code = 32)
            {
                byte[] StrRes = Encoding.ASCII.GetBytes(strSource);
                byte[] Result = ((System.Security.Cryptography.HashAlgorithm)System.Security.Cryptography.CryptoConfig.CreateFromName("MD5")).ComputeHash(StrRes);
                int i;
                string returnStr = "";
                for (i = 0; i <= 15; i++)
                {
                    returnStr += String.Format("{0:X}", Result[i]).ToLower();
                }
                return returnStr;
            }
        }

        /// <summary>
        /// Account mode takes precedence over the stored license email.
        /// </summary>
        public static string GetRegisteredEmail()
        {
            if (Account.UseAccount)
                return Account.Email;
            else
                return Zenvitor.CommUtilities.License.RegisteredEmail;
        }
        /// <summary>
        /// Account mode shows the account email. Otherwise the Windows user name replaces the email
        /// when licensing is code-only, when the license is public, or when the email is the fixed
        /// giveaway address.
        /// </summary>
        public static string GetRegisteredEmailShownOnUI()
        {
            if (Account.UseAccount)
                return Account.Email;

            string strEmail = GetRegisteredEmail();
            if (OnlyLicenseCode || IsPublicLicense(strEmail) || strEmail == "giveaway@vendor.example")
                return Environment.UserName;
            else
                return strEmail;
        }
        /// <summary>
        /// Screens like GetRegisteredEmailShownOnUI but returns an empty string instead of the user
        /// name. Code-only licensing does not hide the email here.
        /// </summary>
        public static string GetReisteredEmailFeedBack()
        {
            if (Account.UseAccount)
                return Account.Email;

            string strEmail = GetRegisteredEmail();
            if (IsPublicLicense(strEmail) || strEmail == "giveaway@vendor.example")
                return "";
            else
                return strEmail;
        }
        /// <summary>
        /// Returns true only when the library verifies the input. An empty code fails first in
        /// every mode.
        /// </summary>
        public static bool Register(string emailAddress, string licenseCode)
        {
            if (string.IsNullOrEmpty(licenseCode))
                return false;

            // Code-only mode ignores the email entirely.
            if (OnlyLicenseCode)
                return Zenvitor.CommUtilities.License.Verify(licenseCode, false);

            if (string.IsNullOrEmpty(emailAddress))
                return false;

            // Public license emails are refused, so they cannot be registered through this path.
            if (IsPublicLicense(emailAddress))
                return false;

            // Only successful registrations are logged.
            if (Zenvitor.CommUtilities.License.Verify(emailAddress, licenseCode))
            {
                log.InfoFormat("Registered: {0}.", emailAddress);
                return true;
            }
            else
                return false;
        }
        /// <summary>
        /// Case-insensitive check for an email that starts with "public" and ends with the fixed
        /// vendor domain. A null or empty email is never public.
        /// </summary>
        static bool IsPublicLicense(string email)
        {
            return !string.IsNullOrEmpty(email) && email.StartsWith("public", StringComparison.OrdinalIgnoreCase) && email.EndsWith("@vendor.example", StringComparison.OrdinalIgnoreCase);
        }

        public static int GetTrialDaysLeft()
        {
            // Registered copies report 9999 days rather than consulting the trial clock.
            if (IsRegistered)
                return 9999;
            return Zenvitor.CommUtilities.License.GetTrialDaysLeft(MaxTrialDays);

        }

        /// <summary>
        /// True when the account is not activated and the DownloadCompletedConcurrencyDec counter
        /// is 50 or more. An activated account always gets false.
        /// </summary>
        public static bool GetDecCount()
        {
            if (Account.IsActived)
                return false;
            else
            {
                if (AppSettings.DownloadCompletedConcurrencyDec > 49)
                    return true;
                else
                    return false;
            }
        }

        static log4net.ILog log = log4net.LogManager.GetLogger(typeof(RegisterMgr));


        /// <summary>
        /// An activated account passes with true and sees no window. Otherwise the limit window is
        /// shown with a title chosen by login state, and false is returned.
        /// </summary>
        public static bool WarnTrial3()
        {
            if (Account.IsActived)
                return true;

            if (!Account.IsLogged)
            {
                RegisterMgr.WarnTrial2("soft_not_registered2");
                return false;
            }
            else
            {
                RegisterMgr.WarnTrial2("soft_free");
                return false;
            }
        }
        /// <summary>
        /// Like WarnTrial3, but masks the main form while the window is open, and the window is
        /// shown in both outcomes. The result reports whether the relevant completed-download
        /// counter is still within its threshold: 1 for guests, 9 for logged-in users. For example,
        /// a logged-in user at 9 gets true and at 10 gets false.
        /// </summary>
        public static bool WarnTrial4()
        {
            if (Account.IsActived)
                return true;

            if (!Account.IsLogged)
            {
                if (AppSettings.DownloadCompletedConcurrencyCus <= 1)
                {
                    VDCMainForm.Instance.ShowDisableMask(true);
                    RegisterMgr.WarnTrial2("soft_not_registered2");
                    VDCMainForm.Instance.ShowDisableMask(false);
                    return true;
                }
                else
                {
                    VDCMainForm.Instance.ShowDisableMask(true);
                    RegisterMgr.WarnTrial2("soft_not_registered2");
                    VDCMainForm.Instance.ShowDisableMask(false);
                    return false;
                }
            }
            else
            {
                if (AppSettings.DownloadCompletedConcurrency <= 9)
                {
                    VDCMainForm.Instance.ShowDisableMask(true);
                    RegisterMgr.WarnTrial2("soft_free");
                    VDCMainForm.Instance.ShowDisableMask(false);
                    return true;
                }
                else
                {
                    VDCMainForm.Instance.ShowDisableMask(true);
                    RegisterMgr.WarnTrial2("soft_free");
                    VDCMainForm.Instance.ShowDisableMask(false);
                    return false;
                }
            }
        }
        /// <summary>
        /// AutoDisableMask is switched off while the window is up and then set to true afterwards,
        /// not restored to its earlier value.
        /// </summary>
        public static void WarnTrial2(string warnTitle)
        {
            VDCMainForm.Instance.AutoDisableMask = false;
            WarnTrialWithComm2(Zenvitor.CommUtilities.Lang.Get(warnTitle, false, false));
            VDCMainForm.Instance.AutoDisableMask = true;
        }

        public static void WarnTrial(Form caller)
        {
            var mainForm = VDCMainForm.Instance;

            mainForm.AutoDisableMask = false;
            // Logged-in or activated users get the account view; everyone else goes through
            // WarnTrial3's window.
            if (Account.IsLogged || Account.IsActived)
                Account.Display(0);
            else
                RegisterMgr.WarnTrial3();
            mainForm.AutoDisableMask = true;
        }
        /// <summary>
        /// Builds a plain list of benefit texts; "evaluate_limit7" is left out for simplified
        /// Chinese.
        /// </summary>
        public static bool WarnTrialWithComm()
        {
            List<string> list = new List<string>();
            list.Add(Lang.Get("evaluate_limit5", false, false));
            list.Add(Lang.Get("evaluate_limit14", false, false));
            if (AppSettings.Language != "ChineseSimplified")
                list.Add(Lang.Get("evaluate_limit7", false, false));
            list.Add(Lang.Get("evaluate_limit9", false, false));
            list.Add(Lang.Get("evaluate_limit11", false, false));
            list.Add(Lang.Get("benefits2", false, false));


            // The IsIxdador build shows fixed texts instead of the localized list. For languages
            // other than Japanese and English it passes an empty list.
            if (App.IsIxdador)
            {
                List<string> texts = new List<string>();
                if (AppSettings.Language == "Japanese")
                {
                    texts.Add("全機能を無制限で利用できます");
                    texts.Add("アップデートを利用できます");
                    texts.Add("メールでサポートを受けられます");
                }
                else if (AppSettings.Language == "English")
                {
                    texts.Add("No limitation for all functions");
                    texts.Add("Free update");
                    texts.Add("Profession support");
                }
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.InitLimited(texts);
                // Topmost is raised only around the window call and lowered afterwards, so later
                // native windows are not forced on top.
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Topmost = true;
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLimitedWindow(true);
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Topmost = false;
            }
            else
            {
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.InitLimited(list);
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Topmost = true;
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLimitedWindow(true);
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Topmost = false;
            }

            return true;
        }

        /// <summary>
        /// Each Limited pairs a benefit text with the matching trial restriction. Every branch adds
        /// six pairs in the same order, and the method returns true in every case.
        /// </summary>
        static bool WarnTrialWithComm2(string warnTitle)
        {
            List<Zenvitor.CommUtilities.Native.Passport.Limited> list = new List<Zenvitor.CommUtilities.Native.Passport.Limited>();
            // Only the IsIxdador build uses hardcoded Japanese or English restriction texts. Its
            // other languages, and all other builds, use the localized keys with empty
            // restrictions for the last two rows.
            if (App.IsIxdador)
            {
                if (AppSettings.Language == "Japanese")
                {
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited("ダウンロード数無制限", "試用版制限：10個まで"));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited("同時に複数のダウンロードが可能（最大20個）", "試用版制限：1個ずつ"));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited("録画時間無制限", "試用版制限：2分まで"));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited("変換できるファイルサイズ無制限", "試用版制限：30％まで"));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited("ディテクターが利用可能", "試用版制限：検出できません"));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited("透かしなし", "試用版制限：録画・変換した動画に透かしが入ります"));
                }
                else if (AppSettings.Language == "English")
                {
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit5", false, false), "Download 10 videos"));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit14", false, false), Lang.Get("evaluate_limit12", false, false)));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit9", false, false), Lang.Get("evaluate_limit8", false, false)));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit11", false, false), Lang.Get("evaluate_limit10", false, false)));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit7", false, false), "Can not detect video or audio"));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("benefits2", false, false), "Convert and record video with watermark"));
                }
                else
                {
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit5", false, false), Lang.Get("evaluate_limit4", false, false)));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit14", false, false), Lang.Get("evaluate_limit12", false, false)));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit9", false, false), Lang.Get("evaluate_limit8", false, false)));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit11", false, false), Lang.Get("evaluate_limit10", false, false)));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit7", false, false), ""));
                    list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("benefits2", false, false), ""));
                }
            }
            else
            {
                list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit5", false, false), Lang.Get("evaluate_limit4", false, false)));
                list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit14", false, false), Lang.Get("evaluate_limit12", false, false)));
                list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit9", false, false), Lang.Get("evaluate_limit8", false, false)));
                list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit11", false, false), Lang.Get("evaluate_limit10", false, false)));
                list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("evaluate_limit7", false, false), ""));
                list.Add(new Zenvitor.CommUtilities.Native.Passport.Limited(Lang.Get("benefits2", false, false), ""));
            }
            Zenvitor.CommUtilities.Native.Passport.Passport.Instance.InitLimited(list);
            Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Topmost = true;
            Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLimitedWindow(true);
            Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Topmost = false;

            return true;
        }
    }


}
