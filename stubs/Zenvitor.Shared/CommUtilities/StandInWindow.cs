// Part of the stand-in for the maker's Zenvitor.CommUtilities: the plain window the stand-ins
// show in place of the maker's own windows (account, purchase, activation, trial limits,
// update result). A text, an optional two-column table and a Close button.
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.CommUtilities
{
    internal class StandInWindow : Form
    {
        public StandInWindow(string name, string title, string text, IList<string[]> rows)
        {
            Name = name;
            Text = title;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Font = Fonts.Font12;
            TopMost = Native.CommNative.CommWindowInfo.Topmost;
            var icon = CommInfo.WindowInfo != null ? CommInfo.WindowInfo.Icon : null;
            if (icon != null) Icon = icon;

            var layout = new TableLayoutPanel
            {
                AutoSize = true,
                AutoSizeMode = AutoSizeMode.GrowAndShrink,
                ColumnCount = rows != null && rows.Count > 0 ? 2 : 1,
                Padding = DpiHelper.GetScaledPadding(16, 16, 16, 12)
            };
            var maxWidth = DpiHelper.GetScaledValue(300, ScaleXY.X);
            if (!string.IsNullOrEmpty(text))
            {
                var label = new Label { Text = text, AutoSize = true, MaximumSize = new Size(maxWidth * 2, 0), Margin = DpiHelper.GetScaledPadding(0, 0, 0, 12) };
                layout.Controls.Add(label);
                layout.SetColumnSpan(label, layout.ColumnCount);
            }
            if (layout.ColumnCount == 2)
            {
                foreach (var row in rows)
                {
                    for (int i = 0; i < 2; i++)
                    {
                        layout.Controls.Add(new Label
                        {
                            Text = i < row.Length ? row[i] : "",
                            AutoSize = true,
                            MaximumSize = new Size(maxWidth, 0),
                            Margin = DpiHelper.GetScaledPadding(0, 2, 12, 2)
                        });
                    }
                }
            }
            var close = new Button { Text = Lang.GetOrDefault("close", "Close"), DialogResult = DialogResult.OK, AutoSize = true, Anchor = AnchorStyles.Right, Margin = DpiHelper.GetScaledPadding(0, 12, 0, 0) };
            layout.Controls.Add(close);
            layout.SetColumnSpan(close, layout.ColumnCount);
            Controls.Add(layout);
            ClientSize = layout.GetPreferredSize(Size.Empty);
            AcceptButton = CancelButton = close;
        }

        /// <summary>
        /// The main window the program handed to the comm module, as owner of these windows.
        /// </summary>
        internal static IWin32Window DefaultOwner
        {
            get
            {
                var handle = Native.Passport.Passport.OwnerHandle;
                if (handle == System.IntPtr.Zero && CommInfo.WindowInfo != null)
                    handle = CommInfo.WindowInfo.Handle;
                var owner = handle != System.IntPtr.Zero ? Control.FromHandle(handle) : null;
                return owner != null && owner.Visible ? owner : null;
            }
        }

        /// <summary>
        /// Shows the window, modal (waits until it is closed) or not.
        /// </summary>
        internal static void Open(string name, string title, string text, IList<string[]> rows, bool modal)
        {
            var window = new StandInWindow(name, title, text, rows);
            var owner = DefaultOwner;
            if (owner == null) window.StartPosition = FormStartPosition.CenterScreen;
            if (modal)
            {
                using (window)
                {
                    window.ShowDialog(owner);
                }
            }
            else
            {
                window.FormClosed += (s, e) => window.Dispose();
                window.Show(owner);
            }
        }
    }
}
