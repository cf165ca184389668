// Stand-in for the maker's native comm module (Zenvitor.CommUtilities.Native: CommNative and its
// CommAppInfo, CommProductInfo, CommWindowInfo). The real one is a Windows DLL that hosts the
// account windows; here it only keeps what the program hands over, for the stand-in windows.
using System.Drawing;

namespace Zenvitor.CommUtilities.Native
{
    public class CommAppInfo
    {
        public int AppID { get; set; }
        public string Name { get; set; }
        public string LocalizedName { get; set; }
        public string AppType { get; set; }
        public string AppVersion { get; set; }
        public string Language { get; set; }
        public string CommGuid { get; set; }
        public bool UseMutilLogin { get; set; }
    }

    public class CommProductInfo
    {
        public string HomeUrl { get; set; }
        public string ProductUrl { get; set; }
        public string ForumUrl { get; set; }
        public string FAQUrl { get; set; }
        public string SupportUrl { get; set; }
        public string StoreUrl { get; set; }
    }

    public class CommWindowInfo
    {
        public Icon Icon { get; set; }

        /// <summary>
        /// While true, the module's windows open on top of all others.
        /// </summary>
        public bool Topmost { get; set; }
    }

    public static class CommNative
    {
        private static CommWindowInfo windowInfo = new CommWindowInfo();

        internal static CommAppInfo AppInfo { get; private set; }
        internal static CommProductInfo ProductInfo { get; private set; }
        internal static string Language { get; private set; }

        /// <summary>
        /// Never null: a blank one until Init hands one over.
        /// </summary>
        public static CommWindowInfo CommWindowInfo
        {
            get { return windowInfo; }
        }

        /// <summary>
        /// Any argument may be null (the program passes null when building one failed).
        /// </summary>
        public static void Init(CommAppInfo appInfo, CommProductInfo productInfo, CommWindowInfo commWindowInfo)
        {
            AppInfo = appInfo;
            ProductInfo = productInfo;
            if (commWindowInfo != null) windowInfo = commWindowInfo;
            if (appInfo != null) Language = appInfo.Language;
        }

        public static void UpdateProductInfo(CommProductInfo productInfo, string language, string appName)
        {
            if (productInfo != null) ProductInfo = productInfo;
            Language = language;
            if (AppInfo != null)
            {
                AppInfo.Language = language;
                AppInfo.LocalizedName = appName;
            }
        }

        public static void UpdateLanguage(string language)
        {
            Language = language;
            if (AppInfo != null) AppInfo.Language = language;
        }

        public static void Dispose()
        {
            AppInfo = null;
            ProductInfo = null;
        }
    }
}
