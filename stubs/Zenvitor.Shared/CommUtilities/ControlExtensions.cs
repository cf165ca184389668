// Stand-in for the maker's Zenvitor.CommUtilities control extension SafeInvokeCallback.
using System;
using System.Windows.Forms;

namespace Zenvitor.CommUtilities
{
    public static class ControlExtensions
    {
        /// <summary>
        /// Runs the callback on the control's UI thread (Invoke when called from another thread).
        /// Nothing runs once the control is disposed.
        /// </summary>
        public static void SafeInvokeCallback(this Control control, MethodInvoker callback)
        {
            if (control == null || callback == null || control.IsDisposed)
                return;
            if (control.InvokeRequired)
            {
                try
                {
                    control.Invoke(callback);
                }
                catch (ObjectDisposedException)
                {
                }
            }
            else
            {
                callback();
            }
        }
    }
}
