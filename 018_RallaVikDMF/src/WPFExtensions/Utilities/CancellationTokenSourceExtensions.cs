using System;
using System.Threading;

namespace RallaVik.DMF.Utilities.DMFExtensions
{
    public static class CancellationTokenSourceExtensions
    {
        /// <summary>
        /// Cancels unless the source has already been disposed.
        /// </summary>
        public static void TryCancel(this CancellationTokenSource source)
        {
            try
            {
                source.Cancel();
            }
            catch (ObjectDisposedException)
            {
            }
        }
    }
}
