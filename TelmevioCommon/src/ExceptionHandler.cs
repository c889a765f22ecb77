using System;
using System.Diagnostics;
using System.Windows.Forms;

namespace Telmevio.Common
{
    public static class ExceptionHandler
    {
        /// <summary>
        /// Logs the error and shows its message unless logOnly or suppress is set; rethrows it when
        /// asked.
        /// </summary>
        public static void HandleException(Exception ex, bool rethrow, bool logOnly = false, bool suppress = false)
        {
            Trace.TraceError(ex.ToString());
            if (!logOnly && !suppress)
                MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error);
            if (rethrow)
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex).Throw();
        }
    }
}
