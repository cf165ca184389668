/*
 * Builds the URLs the application opens, mostly from App.CommInfo or from the shared product
 * helpers by language. Purchase chooses a store address by build and licensing mode. Every value
 * is computed on each access, so changed settings take effect immediately.
 */
namespace Zenvitor.VideoDownloadCapture
{
    public static class Urls
    {
        public static string HomePage { get { return App.CommInfo.ProductUrl; } }
        /// <summary>
        /// Branches are checked in order, so the reseller store for the non-SVR "elrorix" type wins
        /// over every other case. Where AppType is set it is added as a bare query item before the
        /// version; for example, AppType "cn" gives "&lt;store&gt;?cn&amp;v=&lt;ShortVersion&gt;".
        /// </summary>
        public static string Purchase {
            get
            {
                if (!App.IsSVR && AppSettings.AppType == "elrorix")
                    return "https://store.reseller.example/video-download";
                else if (App.IsVelreDexVersion)
                {
                    if (string.IsNullOrEmpty(AppSettings.AppType))
                        return App.CommInfo.StoreUrl + "?v=" + App.ShortVersion;
                    else
                        return string.Format("{0}?{1}&v={2}", App.CommInfo.StoreUrl, AppSettings.AppType, App.ShortVersion);
                }
                else if (App.IsIxdador)
                {
                    return App.CommInfo.StoreUrl;
                }
                else if (Account.UseAccount)
                {
                    // In account mode the store page is built from the language-specific home
                    // page, with the page name chosen by App.IsSVR.
                    string strHome = string.Format("{0}/store/{1}.html", ZenvitorHome, App.IsSVR ? "streaming-video-recorder" : "video-download-capture");
                    if (string.IsNullOrEmpty(AppSettings.AppType))
                        return strHome + "?v=" + App.ShortVersion;
                    else
                        return string.Format("{0}?{1}&v={2}", strHome, AppSettings.AppType, App.ShortVersion);
                }
                else
                {
                    if (string.IsNullOrEmpty(AppSettings.AppType))
                        return App.CommInfo.StoreUrl + "?v=" + App.ShortVersion;
                    else
                        return string.Format("{0}?{1}&v={2}", App.CommInfo.StoreUrl, AppSettings.AppType, App.ShortVersion);
                }
            }
        }
        public static string Support { get { return App.CommInfo.SupportUrl; } }
        public static string FAQ { get { return App.CommInfo.FAQUrl; } }
        /// <summary>
        /// Empty when the UI is simplified Chinese, so callers get no forum link.
        /// </summary>
        public static string Forum { get { return App.IsChineseSimplified ? "" : App.CommInfo.ForumUrl; } }
        public static string Disclaimer { get { return "https://www.vendor.example/disclaimer"; } }
        public static string SuggestSites { get { return Zenvitor.CommUtilities.CommProduct.GetSupportUrl(AppSettings.Language) + "/applysite"; } }
        public static string ZenvitorHome { get { return Zenvitor.CommUtilities.CommProduct.GetHomePage(AppSettings.Language); } }
        public static string VelreDexMore { get { return App.IsVelreDexJPVersion ? "https://brand-jp.example/download-center" : "https://brand.example/download-center"; } }
        /// <summary>
        /// The IsIxdador build uses a fixed page; other builds look up the phone manager product
        /// for the current language.
        /// </summary>
        public static string PhoneManagerHome { get { return
            App.IsIxdador ? "https://www.distributor.example/videopower/0102" :
                Zenvitor.CommUtilities.CommProduct.GetProductInfo(Zenvitor.CommUtilities.CommProduct.enumProductID.iPhoneManager, AppSettings.Language).ProductUrl;
        } }
    }
}
