using System;
using NormeTra.UaBase;

namespace NormeTra.UaClient
{
    /// <summary>
    /// A class that specifies request parameter
    /// </summary>
    public class RequestSettings
    {
        /// <summary>
        /// Initializes an instance with the default values.
        /// </summary>
        public RequestSettings()
        {
            // Timeout in milliseconds, so 30 seconds.
            OperationTimeout = 30000;
            DiagnosticsMasks = DiagnosticsMasks.ServiceSymbolicId
                | DiagnosticsMasks.ServiceLocalizedText
                | DiagnosticsMasks.OperationSymbolicId
                | DiagnosticsMasks.OperationLocalizedText;
            RequestId = 0;
            // Unlimited in practice; the value fits UInt32 but mirrors the 16 bit maximum of
            // 65535.
            MaxOperationsPerRequest = ushort.MaxValue;
        }

        /// <summary>
        /// Gets or sets the operation timeout.
        /// </summary>
        /// <value>The operation timeout in milliseconds. Default is 30000.</value>
        public int OperationTimeout { get; set; }

        /// <summary>
        /// Gets or sets the diagnostics information that should be returned.
        /// </summary>
        /// <value>The diagnostics masks.</value>
        public DiagnosticsMasks DiagnosticsMasks { get; set; }

        /// <summary>
        /// Gets or sets the request identifier. used by the Service Log.
        /// </summary>
        /// <value>The request identifier.</value>
        public UInt32 RequestId { get; set; }

        /// <summary>
        /// Gets or sets the maximum operations per request.
        /// </summary>
        /// <value>The maximum operations per request.</value>
        public UInt32 MaxOperationsPerRequest { get; set; }
    }
}
