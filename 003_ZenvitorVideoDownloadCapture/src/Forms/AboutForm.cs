/*
 * Builds the About dialog on DialogForm: the logo and three text labels go into Body in order, and
 * an OK button goes into the button row.
 */
using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// About box: logo, product name, version and company.
    /// </summary>
    public class AboutForm : DialogForm
    {
        public AboutForm()
        {
            Text = Lang.Get("about");
            Body.Controls.Add(new PictureBox { Image = ResMgr.Table.LogoAbout, SizeMode = PictureBoxSizeMode.AutoSize });
            AddLabel(App.Name);
            AddLabel(Lang.Get("version") + " " + App.Version);
            AddLabel(Application.CompanyName);
            AcceptButton = AddButton(Lang.Get("ok"), DialogResult.OK);
        }

        /// <summary>
        /// Shows the box modally over owner and disposes it once closed.
        /// </summary>
        public static void ShowForm(IWin32Window owner)
        {
            using (var form = new AboutForm())
                form.ShowDialog(owner);
        }
    }
}
