// Stand-in for the maker's managed account module Zenvitor.CommUtilities.Passport.Passport.
// No account service here; refreshing reports to the listeners, which then read the (never
// logged in) state again.
using System;

namespace Zenvitor.CommUtilities.Passport
{
    public class Passport
    {
        private static readonly Passport instance = new Passport();

        public static Passport Instance
        {
            get { return instance; }
        }

        public event EventHandler OnRefreshPassportInfo = delegate { };

        public void RefreshPassportInfo()
        {
            OnRefreshPassportInfo(this, EventArgs.Empty);
        }
    }
}
