// Stand-in for the maker's "add to iTunes" window (Zenvitor.iTunes.iTunesForm); iTunes is not on
// this system: a plain window that says so and closes.
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.iTunes
{
    public class iTunesForm : Form
    {
        private iTunesForm()
        {
            Name = "iTunesForm";
            Text = "Add to iTunes";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(360, 120);
            var label = new Label { Text = "iTunes is not available on this system.", Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter };
            var close = new Button { Text = "Close", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
            Controls.Add(label);
            Controls.Add(close);
            AcceptButton = CancelButton = close;
        }

        public static void ShowForm(IWin32Window owner)
        {
            using (var form = new iTunesForm())
            {
                form.ShowDialog(owner);
            }
        }
    }
}
