// Stand-in for the maker's Zenvitor.CommUtilities.Lang: UI texts from the language files the
// program ships in <program dir>/Lang/<LanguageName>.json, each a flat JSON object
// {"key": "text", ...}. A missing key gives the key itself.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Zenvitor.CommUtilities
{
    /// <summary>
    /// One available UI language: Name is the file name without extension, DisplayName the
    /// file's "language_name" text (or Name).
    /// </summary>
    public class LangInfo
    {
        public string Name { get; set; }
        public string DisplayName { get; set; }
    }

    public static class Lang
    {
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(Lang));
        private static Dictionary<string, string> texts = new Dictionary<string, string>();
        private static LangInfo[] langInfos;

        public static string CurrentLanguage { get; private set; }

        private static string LangDir
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Lang"); }
        }

        public static LangInfo[] LangInfos
        {
            get
            {
                if (langInfos == null)
                {
                    var list = new List<LangInfo>();
                    if (Directory.Exists(LangDir))
                    {
                        foreach (var file in Directory.GetFiles(LangDir, "*.json").OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
                        {
                            var name = Path.GetFileNameWithoutExtension(file);
                            string display;
                            var dict = Read(file);
                            if (dict == null || !dict.TryGetValue("language_name", out display) || string.IsNullOrEmpty(display))
                                display = name;
                            list.Add(new LangInfo { Name = name, DisplayName = display });
                        }
                    }
                    langInfos = list.ToArray();
                }
                return langInfos;
            }
        }

        /// <summary>
        /// Loads Lang/languageName.json. When that file is missing or unreadable, English.json is
        /// loaded instead; with neither, every key gives itself.
        /// </summary>
        public static void Load(string languageName)
        {
            var dict = string.IsNullOrEmpty(languageName) ? null : Read(Path.Combine(LangDir, languageName + ".json"));
            var loaded = languageName;
            if (dict == null)
            {
                log.WarnFormat("Language file for '{0}' not found in {1}.", languageName, LangDir);
                dict = Read(Path.Combine(LangDir, "English.json"));
                loaded = dict != null ? "English" : languageName;
            }
            texts = dict ?? new Dictionary<string, string>();
            CurrentLanguage = loaded;
        }

        public static string Get(string key)
        {
            string text;
            if (key != null && texts.TryGetValue(key, out text))
                return text;
            return key;
        }

        /// <summary>
        /// The two flags of the maker's overload are not known; the callers pass false, false
        /// and get the plain text.
        /// </summary>
        public static string Get(string key, bool flag1, bool flag2)
        {
            return Get(key);
        }

        /// <summary>
        /// Texts of the shared (common) module; they live in the same language file.
        /// </summary>
        public static string GetComm(string key)
        {
            return Get(key);
        }

        public static bool IsCurrentLanguageChinese()
        {
            return CurrentLanguage != null && CurrentLanguage.StartsWith("Chinese", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Text for the stand-in windows of this library: the language file's text when it has
        /// the key, else the given English text.
        /// </summary>
        internal static string GetOrDefault(string key, string defaultText)
        {
            string text;
            return texts.TryGetValue(key, out text) ? text : defaultText;
        }

        private static Dictionary<string, string> Read(string file)
        {
            try
            {
                if (!File.Exists(file))
                    return null;
                var obj = JObject.Parse(File.ReadAllText(file));
                var dict = new Dictionary<string, string>();
                foreach (var p in obj.Properties())
                    dict[p.Name] = p.Value.Type == JTokenType.String ? (string)p.Value : p.Value.ToString();
                return dict;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error reading language file {0}: {1}", file, ex.Message);
                return null;
            }
        }
    }
}
