using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// The settings dialog (shell; the options issue adds its pages).
    /// </summary>
    public class OptionsForm : DialogForm
    {
        public enum PageIndex
        {
            General,
        }

        public OptionsForm(PageIndex page)
        {
            Text = Lang.Get("settings");
            AcceptButton = AddButton(Lang.Get("ok"), DialogResult.OK);
        }

        public static void ShowForm(IWin32Window owner, PageIndex page)
        {
            using (var form = new OptionsForm(page))
                form.ShowDialog(owner);
        }
    }
}
