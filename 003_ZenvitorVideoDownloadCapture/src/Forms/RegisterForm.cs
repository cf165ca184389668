/*
 * Asks for an email (unless RegisterMgr.OnlyLicenseCode) and a licence code, and stays open until
 * RegisterMgr.Register accepts them, then closes with OK.
 */
using System.Windows.Forms;
using Zenvitor.CommUtilities;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Email and licence code entry, checked by RegisterMgr.Register.
    /// </summary>
    public class RegisterForm : DialogForm
    {
        private readonly TextBox tbEmail = new TextBox { Name = "tbEmail", Width = 320 };
        private readonly TextBox tbCode = new TextBox { Name = "tbCode", Width = 320 };

        public RegisterForm()
        {
            Text = Lang.Get("register");
            // tbEmail is created even when it is not shown, so Register then receives an empty
            // email.
            if (!RegisterMgr.OnlyLicenseCode)
            {
                AddLabel(Lang.Get("register_email"));
                Body.Controls.Add(tbEmail);
            }
            AddLabel(Lang.Get("register_code"));
            Body.Controls.Add(tbCode);
            AddButton(Lang.Get("cancel"), DialogResult.Cancel);
            // None keeps the dialog open on click; only a successful Register sets OK and closes
            // it, so a rejected entry can be corrected and tried again.
            var ok = AddButton(Lang.Get("button_register"), DialogResult.None);
            ok.Click += (s, e) =>
            {
                if (RegisterMgr.Register(tbEmail.Text.Trim(), tbCode.Text.Trim()))
                {
                    MessageBoxForm.Show(Lang.Get("register_success"), App.Name, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    DialogResult = DialogResult.OK;
                }
                else
                {
                    MessageBoxForm.Show(Lang.Get("register_failed"), App.Name, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            };
            // Enter runs the same register handler.
            AcceptButton = ok;
        }
    }
}
