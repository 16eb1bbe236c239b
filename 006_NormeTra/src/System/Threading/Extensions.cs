using System.Threading;
using System.Net.Sockets;

namespace System.Threading
{
    /// <summary>
    /// .NET Standard 2.0 backport for Thread Extensions and close helpers for synchronization objects and tcp clients.
    /// </summary>
    public static class Extensions
    {
        /// <summary>
        /// Abort has no function on Microsoft.NETCore.
        /// </summary>
        /// <param name="thread"></param>
        public static void Abort(this Thread thread) { }

        /// <summary>
        /// Close the event.
        /// </summary>
        /// <param name="e"></param>
        public static void Close(this ManualResetEvent e)
        {
            // A null event is ignored, so cleanup can run after a failed or skipped creation.
            if (e != null)
            {
                e.Dispose();
            }
        }

        /// <summary>
        /// Close the semaphore.
        /// </summary>
        /// <param name="e"></param>
        public static void Close(this Semaphore e)
        {
            // A null semaphore is ignored; any waiters still blocked are not released by this
            // call.
            if (e != null)
            {
                e.Dispose();
            }
        }

        /// <summary>
        /// Closes a tcp client.
        /// </summary>
        /// <param name="e">Client to close</param>
        public static void Close(this TcpClient e)
        {
            // Disposing the client also releases its socket and network stream.
            if (e != null)
            {
                e.Dispose();
            }
        }
    }
}
