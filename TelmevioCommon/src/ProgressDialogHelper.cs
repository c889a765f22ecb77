/*
 * Keeps one shared progress window for the application. Show always closes any previous window
 * before building a new one, so at most one is open. SetProgress and Close work on that current
 * window. Application.DoEvents lets the window paint while the caller keeps working on the UI
 * thread.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Telmevio.Common
{
    /// <summary>The one wait and progress window of the application.</summary>
    public static class ProgressDialogHelper
    {
        public static ProgressDialog Dialog { get; } = new ProgressDialog();
    }

    public class ProgressDialog
    {
        private Form _form;
        private ProgressBar _bar;
        private Label _text;

        public void Show()
        {
            Show(0, IntPtr.Zero);
        }

        public void Show(IntPtr owner)
        {
            Show(0, owner);
        }

        /// <summary>Shows the window; without a maximum it only shows that work is going on.</summary>
        public void Show(int maximum, IntPtr owner)
        {
            Close();
            _text = new Label { Location = new Point(12, 12), Size = new Size(376, 20), AutoEllipsis = true };
            // A maximum of 0 or less gives a marquee bar with Maximum 1, so later SetProgress
            // values clamp to 0 or 1.
            _bar = new ProgressBar { Location = new Point(12, 40), Size = new Size(376, 20), Maximum = Math.Max(maximum, 1), Style = maximum > 0 ? ProgressBarStyle.Blocks : ProgressBarStyle.Marquee };
            _form = new Form
            {
                Text = Application.ProductName,
                ClientSize = new Size(400, 72),
                FormBorderStyle = FormBorderStyle.FixedDialog,
                ControlBox = false,
                ShowInTaskbar = false,
                StartPosition = FormStartPosition.CenterScreen,
                TopMost = true,
            };
            _form.Controls.AddRange(new Control[] { _text, _bar });
            _form.Show();
            // Pumps pending messages so the new window paints before the caller's work continues.
            Application.DoEvents();
        }

        public void SetProgress(int value, string text)
        {
            // Does nothing until Show has run or after Close.
            if (_form == null)
                return;
            // Clamps the value into range, so with a maximum of 10 a value of 15 shows 10 and a
            // value of -3 shows 0.
            _bar.Value = Math.Max(_bar.Minimum, Math.Min(value, _bar.Maximum));
            _text.Text = text;
            Application.DoEvents();
        }

        /// <summary>Closes the window if one is shown.</summary>
        public void Close()
        {
            // Calling this with no window open does nothing.
            _form?.Close();
            _form?.Dispose();
            _form = null;
        }
    }
}
