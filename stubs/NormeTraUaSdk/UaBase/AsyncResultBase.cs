// Stand-in for the OPC UA SDK base's AsyncResultBase: the IAsyncResult behind every Begin/End
// pair; completes once, with a result or a fault, and times out after its timeout.
using System;
using System.Threading;

namespace NormeTra.UaBase
{
    public class AsyncResultBase : IAsyncResult, IDisposable
    {
        private readonly AsyncCallback m_callback;
        private readonly ManualResetEvent m_event = new ManualResetEvent(false);
        private readonly int m_timeout;
        private Exception m_exception;
        private int m_completed;

        public AsyncResultBase(AsyncCallback callback, object userData, int timeout)
        {
            m_callback = callback; AsyncState = userData; m_timeout = timeout;
        }

        public object AsyncState { get; }
        public WaitHandle AsyncWaitHandle => m_event;
        public bool CompletedSynchronously => false;
        public bool IsCompleted => m_completed != 0;
        public Exception Exception => m_exception;
        public int Timeout => m_timeout;

        /// <summary>Marks the operation done and calls the callback; false when it was already done.</summary>
        public bool OperationCompleted()
        {
            if (Interlocked.Exchange(ref m_completed, 1) != 0) return false;
            m_event.Set();
            m_callback?.Invoke(this);
            return true;
        }

        public bool Fault(Exception e) { m_exception = e; return OperationCompleted(); }
        public bool Fault(StatusCode statusCode) => Fault(new StatusException(statusCode));
        public bool Fault(uint statusCode) => Fault(new StatusException(statusCode));
        public bool Fault(uint statusCode, string format, params object[] args) => Fault(new StatusException(statusCode, format, args));

        /// <summary>Waits for the operation; throws its fault, or TimeoutException when it does not finish in time.</summary>
        public static void WaitForComplete(IAsyncResult result)
        {
            if (!(result is AsyncResultBase ar)) throw new ArgumentException("Not an AsyncResultBase.", nameof(result));
            int timeout = ar.m_timeout > 0 ? ar.m_timeout : System.Threading.Timeout.Infinite;
            if (!ar.IsCompleted && !ar.m_event.WaitOne(timeout))
            {
                ar.Fault(new TimeoutException("The operation did not complete within " + timeout + " ms."));
            }
            if (ar.m_exception != null)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ar.m_exception).Throw();
            }
        }

        public void Dispose() => m_event.Dispose();
    }
}
