using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture.Controls
{
    /// <summary>
    /// A grid whose check column (CheckColumnIndex) shows which rows are selected; a click in that
    /// column selects the row, and SelectRowOnRightClick lets a right click select it too.
    /// HeaderCheckboxDropDownMenu, when set, opens from the check column's header.
    /// </summary>
    public class DataGridViewWithCustomSelect : DataGridView
    {
        public int CheckColumnIndex { get; set; } = -1;
        public ContextMenuStrip HeaderCheckboxDropDownMenu { get; set; }
        public bool SelectRowOnRightClick { get; set; }

        protected override void OnCellMouseDown(DataGridViewCellMouseEventArgs e)
        {
            if (e.RowIndex >= 0 && e.Button == MouseButtons.Right && SelectRowOnRightClick)
            {
                ClearSelection();
                Rows[e.RowIndex].Selected = true;
            }
            else if (e.RowIndex < 0 && e.ColumnIndex == CheckColumnIndex && e.ColumnIndex >= 0 && HeaderCheckboxDropDownMenu != null)
            {
                HeaderCheckboxDropDownMenu.Show(this, GetCellDisplayRectangle(e.ColumnIndex, -1, false).Location);
            }
            base.OnCellMouseDown(e);
        }

        protected override void OnSelectionChanged(System.EventArgs e)
        {
            base.OnSelectionChanged(e);
            if (CheckColumnIndex >= 0 && CheckColumnIndex < ColumnCount)
                InvalidateColumn(CheckColumnIndex);
        }
    }

    /// <summary>Column of check boxes that follow the row selection.</summary>
    public class DataGridViewCustomCheckColumn : DataGridViewColumn
    {
        public DataGridViewCustomCheckColumn() : base(new DataGridViewCustomCheckCell())
        {
        }
    }

    public class DataGridViewCustomCheckCell : DataGridViewCell
    {
        public override System.Type FormattedValueType { get { return typeof(string); } }

        protected override void Paint(Graphics graphics, Rectangle clipBounds, Rectangle cellBounds, int rowIndex, DataGridViewElementStates cellState,
            object value, object formattedValue, string errorText, DataGridViewCellStyle cellStyle, DataGridViewAdvancedBorderStyle advancedBorderStyle, DataGridViewPaintParts paintParts)
        {
            using (var back = new SolidBrush(cellStyle.BackColor))
                graphics.FillRectangle(back, cellBounds);
            int size = System.Math.Min(14, System.Math.Min(cellBounds.Width, cellBounds.Height) - 2);
            var box = new Rectangle(cellBounds.X + (cellBounds.Width - size) / 2, cellBounds.Y + (cellBounds.Height - size) / 2, size, size);
            bool selected = (cellState & DataGridViewElementStates.Selected) != 0;
            using (var pen = new Pen(selected ? Color.FromArgb(42, 130, 228) : Color.FromArgb(180, 186, 194)))
                graphics.DrawRectangle(pen, box);
            if (selected)
            {
                using (var pen = new Pen(Color.FromArgb(42, 130, 228), 2))
                    graphics.DrawLines(pen, new[] { new Point(box.Left + 3, box.Top + size / 2), new Point(box.Left + size / 2 - 1, box.Bottom - 4), new Point(box.Right - 3, box.Top + 3) });
            }
        }
    }

    /// <summary>Column of cells showing a text followed by an image.</summary>
    public class DataGridViewTextImageColumn : DataGridViewColumn
    {
        public DataGridViewTextImageColumn() : base(new DataGridViewTextImageCell())
        {
        }
    }

    public class DataGridViewTextImageCell : DataGridViewTextBoxCell
    {
        public string TextShow { get; set; }
        public Image ImageShow { get; set; }

        public override object Clone()
        {
            var cell = (DataGridViewTextImageCell)base.Clone();
            cell.TextShow = TextShow;
            cell.ImageShow = ImageShow;
            return cell;
        }

        protected override void Paint(Graphics graphics, Rectangle clipBounds, Rectangle cellBounds, int rowIndex, DataGridViewElementStates cellState,
            object value, object formattedValue, string errorText, DataGridViewCellStyle cellStyle, DataGridViewAdvancedBorderStyle advancedBorderStyle, DataGridViewPaintParts paintParts)
        {
            using (var back = new SolidBrush((cellState & DataGridViewElementStates.Selected) != 0 ? cellStyle.SelectionBackColor : cellStyle.BackColor))
                graphics.FillRectangle(back, cellBounds);
            var text = TextShow ?? (formattedValue as string) ?? "";
            var textRect = new Rectangle(cellBounds.X + cellStyle.Padding.Left, cellBounds.Y, cellBounds.Width - cellStyle.Padding.Left, cellBounds.Height);
            TextRenderer.DrawText(graphics, text, cellStyle.Font, textRect, cellStyle.ForeColor, TextFormatFlags.Left | TextFormatFlags.VerticalCenter);
            if (ImageShow != null)
            {
                int width = TextRenderer.MeasureText(graphics, text, cellStyle.Font).Width;
                int size = System.Math.Min(16, cellBounds.Height - 4);
                graphics.DrawImage(ImageShow, textRect.X + width + 4, cellBounds.Y + (cellBounds.Height - size) / 2, size, size);
            }
        }
    }
}
