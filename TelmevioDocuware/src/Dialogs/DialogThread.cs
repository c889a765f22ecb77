using System;
using System.Threading;

namespace Telmevio.Docuware.Dialogs
{
    /// <summary>Runs a dialog on a thread that can hold a window: the calling one if it is STA, else a new STA thread.</summary>
    internal static class DialogThread
    {
        public static T Run<T>(Func<T> dialog)
        {
            if (Thread.CurrentThread.GetApartmentState() == ApartmentState.STA)
                return dialog();
            T result = default(T);
            Exception failure = null;
            var thread = new Thread(() =>
            {
                try
                {
                    result = dialog();
                }
                catch (Exception ex)
                {
                    failure = ex;
                }
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            thread.Join();
            if (failure != null)
                throw new InvalidOperationException(failure.Message, failure);
            return result;
        }
    }
}
