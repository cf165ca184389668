// Stand-in for the maker's Zenvitor.CommUtilities.CommProduct: the product catalogue (names and
// web addresses per product and language). Addresses are built on the maker's site as the program
// names it (www.vendor.example).
using System.Collections.Generic;

namespace Zenvitor.CommUtilities
{
    public static class CommProduct
    {
        public enum enumProductID
        {
            iPhoneManager = 1,
            VideoDownloadCapture = 2,
            X_Internal = 1000
        }

        public class CommProductInfo
        {
            public string Name { get; set; }
            public string HomeUrl { get; set; }
            public string ProductUrl { get; set; }
            public string ForumUrl { get; set; }
            public string FAQUrl { get; set; }
            public string SupportUrl { get; set; }
            public string StoreUrl { get; set; }
        }

        private const string Site = "https://www.vendor.example";

        private static readonly Dictionary<string, string> languagePaths = new Dictionary<string, string>
        {
            { "Japanese", "jp" }, { "German", "de" }, { "French", "fr" }, { "Spanish", "es" },
            { "Italian", "it" }, { "Portuguese", "pt" }, { "ChineseSimplified", "cn" }, { "ChineseTraditional", "tw" }
        };

        private static readonly Dictionary<enumProductID, string[]> products = new Dictionary<enumProductID, string[]>
        {
            // identify, name
            { enumProductID.iPhoneManager, new[] { "phone-manager", "Phone Manager" } },
            { enumProductID.VideoDownloadCapture, new[] { "video-download-capture", "Video Download Capture" } },
            { enumProductID.X_Internal, new[] { "x-internal", "Internal" } },
        };

        public static string GetHomePage(string language)
        {
            string path;
            return language != null && languagePaths.TryGetValue(language, out path) ? Site + "/" + path : Site;
        }

        public static string GetSupportUrl(string language)
        {
            return GetHomePage(language) + "/support";
        }

        public static string GetProductIdentify(enumProductID id)
        {
            string[] p;
            return products.TryGetValue(id, out p) ? p[0] : id.ToString().ToLowerInvariant();
        }

        public static CommProductInfo GetProductInfo(enumProductID id, string language)
        {
            return GetProductInfo(id, language, "");
        }

        /// <summary>
        /// Every app type (edition) shares these addresses here.
        /// </summary>
        public static CommProductInfo GetProductInfo(enumProductID id, string language, string appType)
        {
            string[] p;
            var identify = GetProductIdentify(id);
            var name = products.TryGetValue(id, out p) ? p[1] : identify;
            var home = GetHomePage(language);
            return new CommProductInfo
            {
                Name = name,
                HomeUrl = home,
                ProductUrl = home + "/" + identify + ".html",
                ForumUrl = home + "/forum",
                FAQUrl = home + "/faq/" + identify + ".html",
                SupportUrl = GetSupportUrl(language),
                StoreUrl = home + "/store/" + identify + ".html"
            };
        }
    }
}
