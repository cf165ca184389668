// Stand-in for the maker's Zenvitor.CommUtilities.ScreenHelper: the screen a control is on.
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.CommUtilities
{
    public static class ScreenHelper
    {
        /// <summary>
        /// Bounds of the screen holding the control: the screen under its centre when fromCenter
        /// is set, else the screen with the largest part of it.
        /// </summary>
        public static Rectangle GetControlInsideScreenBounds(Control control, bool fromCenter)
        {
            return GetScreen(control, fromCenter).Bounds;
        }

        public static Rectangle GetControlInsideScreenWorkingArea(Control control)
        {
            return GetScreen(control, false).WorkingArea;
        }

        private static Screen GetScreen(Control control, bool fromCenter)
        {
            if (control == null)
                return Screen.PrimaryScreen;
            if (fromCenter)
            {
                var r = control.RectangleToScreen(control.ClientRectangle);
                return Screen.FromPoint(new Point(r.Left + r.Width / 2, r.Top + r.Height / 2));
            }
            return Screen.FromControl(control);
        }
    }
}
