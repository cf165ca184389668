// Stand-in for the maker's converter module UI, Zenvitor.Utils.VideoConverter.UserControlConvert.
// Shell for now: the trial hooks the program hands over and the edition flag. The control itself
// is filled in with the converter.
using System;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
    public class UserControlConvert : UserControl
    {
        /// <summary>
        /// Trial hook: true lets an unregistered user go on.
        /// </summary>
        public static Func<bool> WarnTrialT { get; set; }

        /// <summary>
        /// Trial hook that shows the trial-limits window.
        /// </summary>
        public static Func<bool> WarnTrialWithCommT { get; set; }

        internal static bool IsGemsoft { get; private set; }

        /// <summary>
        /// Tells the module which edition runs it.
        /// </summary>
        public static void GetProduct(bool isGemsoft)
        {
            IsGemsoft = isGemsoft;
        }
    }
}
