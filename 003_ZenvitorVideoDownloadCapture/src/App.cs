using System.Reflection;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Product identity. The edition flags follow the app type the program was installed with
    /// (AppSettings.AppType); the plain edition has none of them set.
    /// </summary>
    public static class App
    {
        public static string Name { get { return "Video Download Capture"; } }
        public static string CommonName { get { return "VideoDownloadCapture"; } }
        public static string Version { get { return Assembly.GetExecutingAssembly().GetName().Version.ToString(); } }
        public static string ShortVersion
        {
            get { var v = Assembly.GetExecutingAssembly().GetName().Version; return v.Major + "." + v.Minor; }
        }
        public static string MainWindowTitleText { get { return Name; } }
        public static CommProduct.enumProductID ProductID { get { return CommProduct.enumProductID.VideoDownloadCapture; } }
        public static bool StartedWithWindows { get; set; }

        public static bool IsGemsoft { get { return AppSettings.AppType == "gemsoft"; } }
        public static bool IsIxdador { get { return AppSettings.AppType == "ixdador"; } }
        public static bool IsSVR { get { return AppSettings.AppType == "svr"; } }
        public static bool IsSaasCN { get { return AppSettings.AppType == "saas-cn"; } }
        public static bool IsVelreDexVersion { get { return AppSettings.AppType.StartsWith("vol-velredex"); } }
        public static bool IsVelreDexJPVersion { get { return AppSettings.AppType == "vol-velredex-jp"; } }
        public static bool IsChineseSimplified { get { return AppSettings.AppType == "cn"; } }

        /// <summary>
        /// Product URLs for the current language and app type.
        /// </summary>
        public static CommProduct.CommProductInfo CommInfo { get { return Program.ProductInfo; } }
    }
}
