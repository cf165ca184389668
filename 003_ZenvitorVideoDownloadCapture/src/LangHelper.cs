/*
 * Keeps the UI language: it loads the saved one at start, and on a change it saves the setting,
 * reloads the strings and raises LanguageChanged; the menu helper fills a context menu from
 * Lang.LangInfos.
 */
using System;
using System.Windows.Forms;
using Zenvitor.CommUtilities;
using Zenvitor.VideoDownloadCapture.Controls;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Loads the language file named by AppSettings.Language and switches it at run time.
    /// </summary>
    public static class LangHelper
    {
        /// <summary>
        /// Starts with an empty handler, so raising it needs no null check.
        /// </summary>
        public static event Action LanguageChanged = () => { };

        public static void Initilize()
        {
            Lang.Load(AppSettings.Language);
        }

        public static void ChangeLanguage(string langName)
        {
            // Null, empty or the current language changes nothing: no save, no reload and no
            // event.
            if (string.IsNullOrEmpty(langName) || langName == AppSettings.Language)
                return;
            AppSettings.Language = langName;
            AppSettings.Save();
            Lang.Load(langName);
            // Raised after Lang.Load, so handlers read the new strings.
            LanguageChanged();
        }

        /// <summary>
        /// One checked-when-current item per language file; a click switches to it.
        /// </summary>
        public static void LoadUILangItems(ContextMenuStrip menu)
        {
            menu.Items.Clear();
            foreach (var info in Lang.LangInfos)
            {
                var item = new ToolStripMenuItemEx { Text = info.DisplayName, Tag = info.Name };
                // The language name travels in Tag and is read back from the clicked item.
                item.Click += (s, e) => ChangeLanguage((string)((ToolStripItem)s).Tag);
                menu.Items.Add(item);
            }
            // The checks are set again on each opening, so they follow changes made elsewhere.
            menu.Opening += (s, e) =>
            {
                foreach (ToolStripMenuItem item in menu.Items)
                    item.Checked = (string)item.Tag == AppSettings.Language;
            };
        }
    }
}
