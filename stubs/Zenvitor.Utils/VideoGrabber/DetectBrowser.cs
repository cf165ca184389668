// Stand-in for the maker's embedded browser (Zenvitor.Utils.VideoGrabber), which shows web pages in
// the Detect page and hooks their network traffic. Here it is a plain control: an address box and
// the page, loaded over HTTP, shown as text.
using System;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoGrabber
{
    public class DetectBrowser : UserControl
    {
        private readonly TextBox address = new TextBox { Dock = DockStyle.Top };
        private readonly TextBox page = new TextBox { Dock = DockStyle.Fill, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical };
        private int loads;

        public DetectBrowser()
        {
            address.KeyDown += (s, e) =>
            {
                if (e.KeyCode == Keys.Enter)
                    Navigate(address.Text.Trim());
            };
            Controls.Add(page);
            Controls.Add(address);
        }

        /// <summary>The address last asked for.</summary>
        public string Url { get; private set; }

        /// <summary>The text of the page shown.</summary>
        public string PageText { get { return page.Text; } }

        /// <summary>Loads the address (http:// is added when no scheme is given) and shows its text.</summary>
        public void Navigate(string url)
        {
            if (string.IsNullOrEmpty(url))
                return;
            if (!url.Contains("://"))
                url = "http://" + url;
            Url = address.Text = url;
            page.Text = "Loading " + url + " ...";
            int load = ++loads;
            if (!IsHandleCreated)
                CreateHandle();
            Task.Run(() =>
            {
                try
                {
                    using (var client = new WebClient { Encoding = Encoding.UTF8 })
                        return ToText(client.DownloadString(url));
                }
                catch (Exception ex)
                {
                    return url + ": " + ex.Message;
                }
            }).ContinueWith(t => BeginInvoke((MethodInvoker)(() =>
            {
                if (load == loads)
                    page.Text = t.Result;
            })));
        }

        /// <summary>Scripts, styles and tags dropped, entities decoded, one line per block.</summary>
        private static string ToText(string html)
        {
            var text = Regex.Replace(html, @"<(script|style)\b.*?</\1\s*>", "", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            text = Regex.Replace(text, @"<[^>]*>", "\n");
            text = Regex.Replace(WebUtility.HtmlDecode(text), @"[ \t]*(\r?\n[ \t]*)+", "\r\n");
            return text.Trim();
        }
    }
}
