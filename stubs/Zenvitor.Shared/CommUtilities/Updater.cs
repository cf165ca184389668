// Stand-in for the maker's Zenvitor.CommUtilities.Updater. It reads the version the maker
// publishes from the address set as "UpdateUrl" in the program's .config file (<appSettings>);
// http(s), file:// or a local path. That document's first line is the version, an optional second
// line the download page. The version is compared with CommInfo.AppInfo.Version and the result
// said; with no address set there is nothing to check.
using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Zenvitor.CommUtilities
{
    public static class Updater
    {
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(Updater));

        internal class Result
        {
            public Version Current;
            public Version Published;
            public string DownloadUrl;
            public string Error;

            public bool IsNewer
            {
                get { return Current != null && Published != null && Published > Current; }
            }
        }

        /// <summary>
        /// Checks and says the result in a window, whatever it is.
        /// </summary>
        public static void Check()
        {
            var result = Fetch();
            var caption = Lang.GetOrDefault("check_updates", "Check for updates");
            if (result.Error != null)
            {
                MessageBoxForm.Show(result.Error, caption, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            else if (result.IsNewer)
            {
                ShowNewer(result, caption);
            }
            else
            {
                MessageBoxForm.Show(string.Format(Lang.GetOrDefault("update_latest", "You have the latest version ({0})."), result.Current),
                    caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Checks in the background; only a newer version is said (on the program's main window).
        /// </summary>
        public static void CheckSilent()
        {
            if (string.IsNullOrEmpty(UpdateUrl))
                return;
            var forms = Application.OpenForms;
            var owner = forms.Count > 0 ? forms[0] : null;
            Task.Run(() =>
            {
                var result = Fetch();
                if (result.Error != null)
                    log.Info(result.Error);
                else if (result.IsNewer && owner != null && !owner.IsDisposed && owner.IsHandleCreated)
                    owner.BeginInvoke((MethodInvoker)(() => ShowNewer(result, Lang.GetOrDefault("check_updates", "Check for updates"))));
            });
        }

        private static string UpdateUrl
        {
            get
            {
                // Read from the file at each check, so a changed address counts without a restart.
                try
                {
                    var map = new ExeConfigurationFileMap { ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile };
                    var setting = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None).AppSettings.Settings["UpdateUrl"];
                    return setting == null ? null : setting.Value;
                }
                catch (ConfigurationErrorsException)
                {
                    return null;
                }
            }
        }

        private static void ShowNewer(Result result, string caption)
        {
            var text = string.Format(Lang.GetOrDefault("update_available", "Version {0} is available; you have {1}."), result.Published, result.Current);
            if (string.IsNullOrEmpty(result.DownloadUrl))
            {
                MessageBoxForm.Show(text, caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            else if (MessageBoxForm.Show(text + Environment.NewLine + Lang.GetOrDefault("update_open_page", "Open the download page?"),
                caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
            {
                FileManager.OpenWebUrl(result.DownloadUrl);
            }
        }

        internal static Result Fetch()
        {
            var result = new Result();
            Version.TryParse(CommInfo.AppInfo != null ? CommInfo.AppInfo.Version : null, out result.Current);
            var url = UpdateUrl;
            if (string.IsNullOrEmpty(url))
            {
                result.Error = Lang.GetOrDefault("update_no_address", "No update address is set.");
                return result;
            }
            try
            {
                string text;
                Uri uri;
                if (Uri.TryCreate(url, UriKind.Absolute, out uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps))
                {
                    var request = (HttpWebRequest)WebRequest.Create(uri);
                    request.Timeout = 15000;
                    using (var response = request.GetResponse())
                    using (var reader = new StreamReader(response.GetResponseStream()))
                    {
                        text = reader.ReadToEnd();
                    }
                }
                else
                {
                    text = File.ReadAllText(uri != null && uri.IsFile ? uri.LocalPath : url);
                }
                var lines = text.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
                if (lines.Length == 0 || !Version.TryParse(lines[0].Trim(), out result.Published))
                    throw new FormatException("no version in " + url);
                if (lines.Length > 1)
                    result.DownloadUrl = lines[1].Trim();
            }
            catch (Exception ex)
            {
                result.Error = string.Format(Lang.GetOrDefault("update_failed", "Could not check for updates: {0}"), ex.Message);
            }
            return result;
        }
    }
}
