// Stand-in for the maker's native account module (Zenvitor.CommUtilities.Native.Passport:
// Passport, Limited). There is no account service here: never logged in, never activated. The
// trial-limits window lists the limits it was given; the account, purchase and activation windows
// say that the service is not available here.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.CommUtilities.Native.Passport
{
    /// <summary>
    /// One row of the trial-limits window: what the full version gives, and the trial's limit.
    /// </summary>
    public class Limited
    {
        public Limited(string benefit, string trialLimitText)
        {
            Benefit = benefit;
            TrialLimitText = trialLimitText;
        }

        public string Benefit { get; private set; }
        public string TrialLimitText { get; private set; }
    }

    public class Passport
    {
        private static readonly Passport instance = new Passport();
        private List<Limited> limits = new List<Limited>();

        public static Passport Instance
        {
            get { return instance; }
        }

        internal static IntPtr OwnerHandle { get; private set; }

        /// <summary>
        /// Names the window that owns the module's windows.
        /// </summary>
        public static void UIInit(IntPtr hWnd, bool flag)
        {
            OwnerHandle = hWnd;
        }

        public bool IsActive
        {
            get { return false; }
        }

        public bool IsLogin
        {
            get { return false; }
        }

        public string Email
        {
            get { return ""; }
        }

        // Raised by the real module when the login or activation state changes. The state never
        // changes here, so they are never raised.
        public event EventHandler OnPassportActivatedStatusChanged = delegate { };
        public event EventHandler OnPassportLoginedStatusChanged = delegate { };

        /// <summary>
        /// Reads the account state again. Here it is always the same (not logged in, not active),
        /// so no change is reported.
        /// </summary>
        public void RefreshPassportInfo()
        {
        }

        public void InitLimited(List<string> benefits)
        {
            limits = (benefits ?? new List<string>()).Select(b => new Limited(b, "")).ToList();
        }

        public void InitLimited(List<Limited> limited)
        {
            limits = limited != null ? new List<Limited>(limited) : new List<Limited>();
        }

        /// <summary>
        /// Shows the trial limits last given to InitLimited; modal when asked.
        /// </summary>
        public void ShowLimitedWindow(bool modal)
        {
            var rows = limits.Select(l => new[] { l.Benefit, l.TrialLimitText }).ToList();
            StandInWindow.Open("LimitedWindow", Lang.GetOrDefault("trial_version", "Trial version"),
                Lang.GetOrDefault("trial_limits_text", "This copy is not activated. The full version removes these trial limits:"),
                rows, modal);
        }

        public void ShowAccountWindow(bool flag)
        {
            ShowNotAvailable("AccountWindow", "Account");
        }

        public void ShowInternalPurchaseWindow(int type, string args)
        {
            ShowNotAvailable("PurchaseWindow", "Purchase");
        }

        public void ShowActiveWindow()
        {
            ShowNotAvailable("ActiveWindow", "Activation");
        }

        private static void ShowNotAvailable(string name, string title)
        {
            StandInWindow.Open(name, title,
                Lang.GetOrDefault("service_not_available", "This service is not available here."), null, true);
        }
    }
}
