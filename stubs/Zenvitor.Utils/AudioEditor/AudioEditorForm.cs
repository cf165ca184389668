// Stand-in for the maker's audio editor (Zenvitor.AudioEditor.AudioEditorForm), another program
// of the maker that is not part of this one: a plain window that says so and closes.
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.AudioEditor
{
    public class AudioEditorForm : Form
    {
        public AudioEditorForm()
        {
            Name = "AudioEditorForm";
            Text = "Audio Editor";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(360, 120);
            var label = new Label { Text = "The audio editor is not part of this program.", Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter };
            var close = new Button { Text = "Close", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
            Controls.Add(label);
            Controls.Add(close);
            AcceptButton = CancelButton = close;
        }
    }
}
