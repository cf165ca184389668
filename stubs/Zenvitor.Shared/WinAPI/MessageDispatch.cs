// Part of the stand-in for the maker's Zenvitor.WinAPI: hands a window message to a form's
// WndProc on its UI thread, as Windows' SendMessage/PostMessage would. Under Mono there is no
// way to message a window from outside, so the message is built here and given to the form's
// own message handler (Control.WindowTarget, which calls WndProc).
using System;
using System.Windows.Forms;

namespace Zenvitor.WinAPI
{
    internal static class MessageDispatch
    {
        /// <summary>
        /// The control that owns the handle; when no control of this process has it (for example a
        /// handle saved by an earlier run), the application's first open form.
        /// </summary>
        public static Control FindTarget(IntPtr hWnd)
        {
            Control target = null;
            try
            {
                target = Control.FromHandle(hWnd);
            }
            catch
            {
            }
            if (target == null || target.IsDisposed)
            {
                var forms = Application.OpenForms;
                target = forms.Count > 0 ? forms[0] : null;
            }
            return target;
        }

        /// <summary>
        /// Delivers the message on the target's UI thread and waits until WndProc has returned.
        /// lParam must stay valid until then.
        /// </summary>
        public static bool Send(Control target, int msg, IntPtr wParam, IntPtr lParam)
        {
            if (target == null || target.IsDisposed || !target.IsHandleCreated)
                return false;
            MethodInvoker deliver = () => Deliver(target, msg, wParam, lParam);
            if (target.InvokeRequired)
                target.Invoke(deliver);
            else
                deliver();
            return true;
        }

        /// <summary>
        /// Queues the message for the target's UI thread and returns at once.
        /// </summary>
        public static bool Post(Control target, int msg, IntPtr wParam, IntPtr lParam)
        {
            if (target == null || target.IsDisposed || !target.IsHandleCreated)
                return false;
            target.BeginInvoke((MethodInvoker)(() => Deliver(target, msg, wParam, lParam)));
            return true;
        }

        private static void Deliver(Control target, int msg, IntPtr wParam, IntPtr lParam)
        {
            if (target.IsDisposed) return;
            var m = Message.Create(target.Handle, msg, wParam, lParam);
            target.WindowTarget.OnMessage(ref m);
        }
    }
}
