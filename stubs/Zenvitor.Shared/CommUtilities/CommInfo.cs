// Stand-in for the maker's Zenvitor.CommUtilities common module: CommInfo (the app, window and
// URL information the program hands over at start), CommAppInfo, CommWindowInfo, CommUrlInfo and
// their enums. It keeps what it is given for the other stand-ins (License, Updater, windows).
using System;
using System.Drawing;
using System.Security.Cryptography;
using System.Text;

namespace Zenvitor.CommUtilities
{
    public enum enumPurchaseType
    {
        Normal
    }

    [Flags]
    public enum enumAppActivateType
    {
        Normal_Guid = 1,
        Normal_MachineCode_LicenseCode = 2
    }

    public enum enumLicenseLocation
    {
        /// <summary>The licence is kept beside this library, in the program folder.</summary>
        AddInPath
    }

    public class CommWindowInfo
    {
        public IntPtr Handle { get; set; }
        public Icon Icon { get; set; }

        /// <summary>
        /// Raised while a window of the comm module is shown, so it stays in front; the same flag
        /// as Native.CommNative.CommWindowInfo.Topmost.
        /// </summary>
        public static bool Topmost
        {
            get { return Native.CommNative.CommWindowInfo.Topmost; }
            set { Native.CommNative.CommWindowInfo.Topmost = value; }
        }
    }

    public class CommAppInfo
    {
        public CommProduct.enumProductID AppID { get; set; }
        public string Version { get; set; }
        public string Language { get; set; }
        public enumPurchaseType PurchaseType { get; set; }
        public License.ILicenseCompare LicenseCompare { get; set; }
        public enumAppActivateType ActivateType { get; set; }
        public enumLicenseLocation LicenseSaveLocation { get; set; }

        /// <summary>
        /// Identifies this app on this machine for this user (same value on every run).
        /// </summary>
        public string GUID
        {
            get
            {
                var source = Environment.MachineName + "|" + Environment.UserName + "|" + (int)AppID;
                using (var md5 = MD5.Create())
                {
                    return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(source))).ToString();
                }
            }
        }
    }

    public class CommUrlInfo
    {
        public string Home { get; set; }
        public string Order { get; set; }
        public string Renew { get; set; }
        public string Forum { get; set; }
        public string Support { get; set; }
        public string FAQ { get; set; }
    }

    public static class CommInfo
    {
        internal static CommWindowInfo WindowInfo { get; private set; }
        public static CommAppInfo AppInfo { get; set; }
        public static CommUrlInfo UrlInfo { get; set; }

        public static void Init(CommWindowInfo windowInfo, CommAppInfo appInfo, CommUrlInfo urlInfo)
        {
            WindowInfo = windowInfo;
            AppInfo = appInfo;
            UrlInfo = urlInfo;
        }

        public static void Dispose()
        {
            WindowInfo = null;
        }
    }
}
