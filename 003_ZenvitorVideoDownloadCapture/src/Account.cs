/*
 * Gates every account feature behind one flag, decided at startup from the licence state, and
 * forwards to the Passport singleton only when that flag is set. Initialize must run first. Until
 * then the flag is false, so every status property reads false, Email is empty and the window
 * methods do nothing. When the flag is set, Passport events are wired up. Refresh requests and
 * login changes re-read passport info, and activation changes are re-raised to this class's
 * subscribers.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Passport;
using System;
using System.Windows.Forms;
using log4net;

namespace Zenvitor.VideoDownloadCapture
{
    public static class Account
    {

        /// <summary>
        /// Set only by Initialize. It stays false when a registered licence is in use.
        /// </summary>
        private static bool _useAccount = false;
        private static bool _showMessage = false;
        
        public static bool UseAccount { get { return _useAccount; } }
        public static bool ShowAcountMessages { get { return _useAccount && _showMessage; } }

        /// <summary>
        /// Account is actived
        /// </summary>
        public static bool IsActived
        {
            get { return _useAccount && Passport.Instance.IsActive; }
        }
        /// <summary>
        /// Account is logged
        /// </summary>
        public static bool IsLogged
        {
            get { return _useAccount && Passport.Instance.IsLogin; }
        }
        /// <summary>
        /// Account is expired
        /// </summary>
        public static bool IsExpired
        {
            // While the account is in use this is the exact opposite of IsActived. When it is not,
            // both read false, so a false IsExpired does not mean the account is active.
            get { return _useAccount && !Passport.Instance.IsActive; }
        }

        static log4net.ILog log = LogManager.GetLogger(typeof(Account));

        public static string Email
        {
            get {
                if (!_useAccount) return "";
                return Passport.Instance.Email;
            }
        }

        public delegate void NewMessageEventHandler(int newMessageCount);
        /// <summary>
        /// Each event starts with an empty handler, so it can be raised without a null check even
        /// when nobody has subscribed.
        /// </summary>
        public static event EventHandler PassportWillExpire = (c, e) => { };
        public static event NewMessageEventHandler NewMessage = (c) => { };
        public static event Action PassportActivatedStatusChanged = () => { };

        public static void Initialize(Form parentForm)
        {
            // The account path is taken only when neither licence check holds. For example, a
            // registered licence gives false here and Passport is never touched.
            _useAccount = !RegisterMgr.IsLicenseRegistered && !RegisterMgr.OnlyLicenseCode;
            if (_useAccount)
            {
                log.Info("Using account.");
                InitPassport( parentForm);
            }
        }

        public static void Display(int type = 0)
        {
           if( _useAccount ) Passport.Instance.ShowAccountWindow(false);
        }
        public static void Purchase(int type = 0)
        {
            if (_useAccount) Passport.Instance.ShowInternalPurchaseWindow(0, "");
        }
        public static void DisplayMessageCenter(System.Windows.Forms.Control caller)
        {
            if (_useAccount) Passport.Instance.ShowAccountWindow(false);
        }

        private static void InitPassport(Form parentForm)
        {
            // Refresh requests and login status changes both end in a RefreshPassportInfo call.
            // Activation changes are forwarded to PassportActivatedStatusChanged instead.
            Zenvitor.CommUtilities.Passport.Passport.Instance.OnRefreshPassportInfo += (c, e) =>
            {
                Passport.Instance.RefreshPassportInfo();
            };
            Passport.Instance.OnPassportActivatedStatusChanged += (sender1, e1) =>
            {
                log.Info("Passport activated status changed.");
                PassportActivatedStatusChanged();
            };
            Passport.Instance.OnPassportLoginedStatusChanged += (sender2, e2) => {
                Zenvitor.CommUtilities.Passport.Passport.Instance.RefreshPassportInfo();
            };
        }
    }
}
