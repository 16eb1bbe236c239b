// Stand-in for the OPC UA SDK base's StatusCode, StatusCodes (the standard code values),
// StatusException and DiagnosticInfo.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;

namespace NormeTra.UaBase
{
    /// <summary>A 32-bit OPC UA status code (severity in the top two bits), with an optional message.</summary>
    public struct StatusCode : IComparable, IFormattable
    {
        /// <summary>
        /// Models an OPC UA status code as a 32-bit value whose top two bits give the severity.
        /// Naming, CodeBits and SetCodeBits mask off the low 16 bits, while equality, hashing and
        /// comparison use all 32 bits. The constructors that take an exception but no code reuse a
        /// StatusException's own code, and otherwise fall back to BadUnexpectedError or the default
        /// given, so a code survives being wrapped and rethrown. GetBrowseName builds a
        /// value-to-name table on first use by reflecting over the uint constants of both
        /// StatusCodes parts. ToString uses that table and falls back to hex. DiagnosticInfo keeps
        /// string-table indexes, with -1 meaning absent, next to the raw texts.
        /// </summary>
        public StatusCode(uint code) { Code = code; Message = null; InnerException = null; DiagnosticInfo = null; }
        public StatusCode(uint code, string format, params object[] args) : this(code) { Message = args == null || args.Length == 0 ? format : string.Format(CultureInfo.InvariantCulture, format, args); }
        public StatusCode(StatusCode code, string format, params object[] args) : this(code.Code, format, args) { }
        public StatusCode(Exception e) : this(e is StatusException se ? se.StatusCode.Code : StatusCodes.BadUnexpectedError) { Message = e?.Message; InnerException = e; }
        public StatusCode(uint code, Exception e) : this(code) { Message = e?.Message; InnerException = e; }
        /// <summary>A code with the diagnostics of a server error: its symbolic id, text, additional info and inner status.</summary>
        public StatusCode(uint code, string symbolicId, string namespaceUri, LocalizedText localizedText, string additionalInfo, StatusCode innerStatus) : this(code)
        {
            Message = localizedText?.Text ?? additionalInfo ?? symbolicId;
            DiagnosticInfo = new DiagnosticInfo { AdditionalInfo = additionalInfo, InnerStatusCode = innerStatus, Text = localizedText, SymbolicIdText = symbolicId, NamespaceUriText = namespaceUri };
        }
        /// <summary>A code carrying the diagnostics of another error.</summary>
        public StatusCode(uint code, Diagnostics diagnostics) : this(code, diagnostics?.SymbolicId, diagnostics?.NamespaceUri, diagnostics?.LocalizedText, diagnostics?.AdditionalInfo, diagnostics?.InnerStatus ?? StatusCodes.Good) { }
        public StatusCode(Exception e, uint defaultCode, string format, params object[] args) : this(e, defaultCode, args == null || args.Length == 0 ? format : string.Format(format, args)) { }
        /// <summary>The exception's status (a StatusException's own code, else the default code), with the message given.</summary>
        public StatusCode(Exception e, uint defaultCode, string message) : this(e is StatusException se ? se.StatusCode.Code : defaultCode) { Message = message ?? e?.Message; InnerException = e; }
        public StatusCode(StatusCode code, DiagnosticInfo diagnosticInfo, IList<string> stringTable) : this(code.Code)
        {
            DiagnosticInfo = diagnosticInfo; Message = code.Message;
            if (diagnosticInfo != null && stringTable != null && diagnosticInfo.LocalizedText >= 0 && diagnosticInfo.LocalizedText < stringTable.Count) Message = stringTable[diagnosticInfo.LocalizedText];
        }
        public StatusCode(StatusCode code, int index, IList<DiagnosticInfo> diagnosticInfos, IList<string> stringTable)
            : this(code, diagnosticInfos != null && index >= 0 && index < diagnosticInfos.Count ? diagnosticInfos[index] : null, stringTable) { }

        public uint Code { get; set; }
        public string Message { get; set; }
        public Exception InnerException { get; set; }
        public DiagnosticInfo DiagnosticInfo { get; set; }

        public static readonly StatusCode Good = new StatusCode(StatusCodes.Good);
        /// <summary>The code without its info bits (the low 16 bits).</summary>
        public uint CodeBits => Code & 0xFFFF0000;
        public StatusCode SetCodeBits(uint bits) => new StatusCode((bits & 0xFFFF0000) | (Code & 0x0000FFFF));
        public StatusCode WithoutAdditionalInfo() => new StatusCode(CodeBits);
        public DiagnosticInfo Diagnostics => DiagnosticInfo;
        public bool IsGood() => (Code & 0xC0000000) == 0;
        public bool IsBad() => (Code & 0x80000000) != 0;
        public bool IsUncertain() => (Code & 0xC0000000) == 0x40000000;
        public bool IsNotGood() => !IsGood();
        public bool IsNotBad() => !IsBad();
        public static bool IsGood(StatusCode code) => code.IsGood();
        public static bool IsBad(StatusCode code) => code.IsBad();
        public static bool IsUncertain(StatusCode code) => code.IsUncertain();
        public static bool IsNotGood(StatusCode code) => !code.IsGood();
        public static bool IsNotBad(StatusCode code) => !code.IsBad();

        public override string ToString()
        {
            string name = StatusCodes.GetBrowseName(Code);
            string text = name ?? string.Format(CultureInfo.InvariantCulture, "0x{0:X8}", Code);
            return string.IsNullOrEmpty(Message) ? text : text + " [" + Message + "]";
        }
        public string ToString(string format, IFormatProvider formatProvider) => ToString();
        /// <summary>With the message and the code in hex, or the name alone.</summary>
        public string ToString(bool detailed) => detailed ? ToString() + string.Format(CultureInfo.InvariantCulture, " (0x{0:X8})", Code) : (StatusCodes.GetBrowseName(Code) ?? string.Format(CultureInfo.InvariantCulture, "0x{0:X8}", Code));
        public int CompareTo(object obj) => obj is StatusCode s ? Code.CompareTo(s.Code) : obj is uint u ? Code.CompareTo(u) : 1;
        public override bool Equals(object obj) => obj is StatusCode s ? s.Code == Code : obj is uint u && u == Code;
        public override int GetHashCode() => Code.GetHashCode();
        public static bool operator ==(StatusCode a, StatusCode b) => a.Code == b.Code;
        public static bool operator !=(StatusCode a, StatusCode b) => a.Code != b.Code;
        public static bool operator ==(StatusCode a, uint b) => a.Code == b;
        public static bool operator !=(StatusCode a, uint b) => a.Code != b;
        public static implicit operator StatusCode(uint code) => new StatusCode(code);
        public static explicit operator uint(StatusCode code) => code.Code;
    }

    /// <summary>The standard status code values (OPC UA Part 4/6).</summary>
    public static partial class StatusCodes
    {
        public const uint Good = 0x00000000;
        public const uint Uncertain = 0x40000000;
        public const uint Bad = 0x80000000;
        public const uint GoodSubscriptionTransferred = 0x002D0000;
        public const uint GoodCompletesAsynchronously = 0x002E0000;
        public const uint GoodOverload = 0x002F0000;
        public const uint GoodClamped = 0x00300000;
        public const uint GoodNoData = 0x00A50000;
        public const uint GoodMoreData = 0x00A60000;
        public const uint GoodPasswordChangeRequired = 0x00EF0000;
        public const uint UncertainLastUsableValue = 0x40900000;
        public const uint UncertainInitialValue = 0x40920000;
        public const uint UncertainNoCommunicationLastUsableValue = 0x408F0000;
        public const uint BadUnexpectedError = 0x80010000;
        public const uint BadInternalError = 0x80020000;
        public const uint BadOutOfMemory = 0x80030000;
        public const uint BadResourceUnavailable = 0x80040000;
        public const uint BadCommunicationError = 0x80050000;
        public const uint BadEncodingError = 0x80060000;
        public const uint BadDecodingError = 0x80070000;
        public const uint BadEncodingLimitsExceeded = 0x80080000;
        public const uint BadUnknownResponse = 0x80090000;
        public const uint BadTimeout = 0x800A0000;
        public const uint BadServiceUnsupported = 0x800B0000;
        public const uint BadShutdown = 0x800C0000;
        public const uint BadServerNotConnected = 0x800D0000;
        public const uint BadServerHalted = 0x800E0000;
        public const uint BadNothingToDo = 0x800F0000;
        public const uint BadTooManyOperations = 0x80100000;
        public const uint BadDataTypeIdUnknown = 0x80110000;
        public const uint BadCertificateInvalid = 0x80120000;
        public const uint BadSecurityChecksFailed = 0x80130000;
        public const uint BadUserAccessDenied = 0x801F0000;
        public const uint BadIdentityTokenInvalid = 0x80200000;
        public const uint BadIdentityTokenRejected = 0x80210000;
        public const uint BadSecureChannelIdInvalid = 0x80220000;
        public const uint BadNonceInvalid = 0x80240000;
        public const uint BadSessionIdInvalid = 0x80250000;
        public const uint BadSessionClosed = 0x80260000;
        public const uint BadSessionNotActivated = 0x80270000;
        public const uint BadSubscriptionIdInvalid = 0x80280000;
        public const uint BadRequestHeaderInvalid = 0x802A0000;
        public const uint BadTimestampsToReturnInvalid = 0x802B0000;
        public const uint BadNoCommunication = 0x80310000;
        public const uint BadWaitingForInitialData = 0x80320000;
        public const uint BadNodeIdInvalid = 0x80330000;
        public const uint BadNodeIdUnknown = 0x80340000;
        public const uint BadAttributeIdInvalid = 0x80350000;
        public const uint BadIndexRangeInvalid = 0x80360000;
        public const uint BadNotReadable = 0x803A0000;
        public const uint BadNotWritable = 0x803B0000;
        public const uint BadOutOfRange = 0x803C0000;
        public const uint BadNotSupported = 0x803D0000;
        public const uint BadNotFound = 0x803E0000;
        public const uint BadObjectDeleted = 0x803F0000;
        public const uint BadNotImplemented = 0x80400000;
        public const uint BadMonitoredItemIdInvalid = 0x80420000;
        public const uint BadMonitoredItemFilterInvalid = 0x80430000;
        public const uint BadContinuationPointInvalid = 0x804A0000;
        public const uint BadNoContinuationPoints = 0x804B0000;
        public const uint BadReferenceTypeIdInvalid = 0x804C0000;
        public const uint BadBrowseDirectionInvalid = 0x804D0000;
        public const uint BadSecurityModeRejected = 0x80540000;
        public const uint BadSecurityPolicyRejected = 0x80550000;
        public const uint BadTooManySessions = 0x80560000;
        public const uint BadTypeMismatch = 0x80740000;
        public const uint BadMethodInvalid = 0x80750000;
        public const uint BadArgumentsMissing = 0x80760000;
        public const uint BadNoSubscription = 0x80790000;
        public const uint BadSecureChannelClosed = 0x80860000;
        public const uint BadConfigurationError = 0x80890000;
        public const uint BadNotConnected = 0x808A0000;
        public const uint BadOutOfService = 0x808D0000;
        public const uint BadNoData = 0x809B0000;
        public const uint BadInvalidArgument = 0x80AB0000;
        public const uint BadConnectionRejected = 0x80AC0000;
        public const uint BadDisconnect = 0x80AD0000;
        public const uint BadConnectionClosed = 0x80AE0000;
        public const uint BadInvalidState = 0x80AF0000;
        public const uint BadOperationAbandoned = 0x80B30000;
        public const uint BadSyntaxError = 0x80B60000;
        public const uint BadSecurityModeInsufficient = 0x80E60000;

        private static Dictionary<uint, string> s_names;

        /// <summary>The symbolic name of a code (its low 16 bits ignored), or null.</summary>
        public static string GetBrowseName(uint code)
        {
            var names = s_names;
            if (names == null)
            {
                names = new Dictionary<uint, string>();
                foreach (var field in typeof(StatusCodes).GetFields(BindingFlags.Public | BindingFlags.Static))
                {
                    if (field.IsLiteral && field.FieldType == typeof(uint)) names[(uint)field.GetValue(null)] = field.Name;
                }
                s_names = names;
            }
            // Only the codes declared in StatusCodes get a name, so any other standard OPC UA code
            // prints as hex in this stub, while the full standard table would name it.
            return names.TryGetValue(code & 0xFFFF0000, out var name) ? name : null;
        }
    }

    public class StatusException : Exception
    {
        public StatusException(StatusCode statusCode) : base(statusCode.Message ?? statusCode.ToString(), statusCode.InnerException) { StatusCode = statusCode; }
        public StatusException(uint code) : this(new StatusCode(code)) { }
        public StatusException(uint code, string format, params object[] args) : this(new StatusCode(code, format, args)) { }
        public StatusException(StatusCode code, string format, params object[] args) : this(new StatusCode(code.Code, format, args)) { }
        public StatusException(uint code, Exception e) : this(new StatusCode(code, e)) { }
        /// <summary>The exception's status where it is a StatusException, else the code given.</summary>
        public StatusException(Exception e, uint defaultCode, string format, params object[] args) : this(new StatusCode(e, defaultCode, format, args)) { }
        public StatusException(Exception e, uint defaultCode) : this(new StatusCode(e, defaultCode, e?.Message)) { }
        public StatusCode StatusCode { get; }
        public override string Message => StatusCode.ToString();
        public string SymbolicId { get; set; }
        public string NamespaceUri { get; set; }
        public LocalizedText LocalizedText { get; set; }
        public string AdditionalInfo { get; set; }
        public StatusCode InnerStatus { get; set; }
    }

    public class DiagnosticInfo
    {
        public DiagnosticInfo() { }

        /// <summary>The diagnostics the masks ask for (service- or operation-level) of the code, its strings kept in the table.</summary>
        public DiagnosticInfo(StatusCode statusCode, DiagnosticsMasks masks, bool serviceLevel, IList<string> stringTable)
        {
            // Only the symbolic-id and additional-info bits of the masks take effect in this stub.
            // The OPC UA diagnostics masks also select namespace, localized text, inner status
            // code and inner diagnostics, which this constructor never fills.
            var symbolic = serviceLevel ? DiagnosticsMasks.ServiceSymbolicId : DiagnosticsMasks.OperationSymbolicId;
            var additional = serviceLevel ? DiagnosticsMasks.ServiceAdditionalInfo : DiagnosticsMasks.OperationAdditionalInfo;
            if ((masks & symbolic) != 0 && stringTable != null)
            {
                var name = StatusCodes.GetBrowseName(statusCode.Code) ?? statusCode.Code.ToString("X8", CultureInfo.InvariantCulture);
                int index = stringTable.IndexOf(name);
                if (index < 0) { stringTable.Add(name); index = stringTable.Count - 1; }
                SymbolicId = index;
            }
            if ((masks & additional) != 0) AdditionalInfo = statusCode.Message;
        }

        public int SymbolicId { get; set; } = -1;
        public int NamespaceUri { get; set; } = -1;
        public int Locale { get; set; } = -1;
        public int LocalizedText { get; set; } = -1;
        public string AdditionalInfo { get; set; }
        public StatusCode InnerStatusCode { get; set; }
        /// <summary>The texts before they are put into a response's string table.</summary>
        public LocalizedText Text { get; set; }
        public string SymbolicIdText { get; set; }
        public string NamespaceUriText { get; set; }
        public DiagnosticInfo InnerDiagnosticInfo { get; set; }
    }
}

namespace NormeTra.UaBase
{
    public static partial class StatusCodes
    {
        public const uint BadCertificateTimeInvalid = 0x80140000;
        public const uint BadCertificateHostNameInvalid = 0x80160000;
        public const uint BadCertificateUriInvalid = 0x80170000;
        public const uint BadCertificateUntrusted = 0x801A0000;
        public const uint BadCertificateRevoked = 0x801D0000;
        public const uint BadDataUnavailable = 0x80FD0000;
        public const uint BadLicenseExpired = 0x810E0000;
        public const uint BadLicenseLimitsExceeded = 0x810F0000;
        public const uint BadLicenseNotAvailable = 0x81100000;
    }
}

namespace NormeTra.UaBase
{
    /// <summary>The diagnostics of an error: symbolic id, namespace, text, additional info and inner status.</summary>
    public class Diagnostics
    {
        public Diagnostics(string symbolicId, string namespaceUri, LocalizedText localizedText, string additionalInfo, StatusCode innerStatus)
        {
            SymbolicId = symbolicId; NamespaceUri = namespaceUri; LocalizedText = localizedText; AdditionalInfo = additionalInfo; InnerStatus = innerStatus;
        }
        public string SymbolicId { get; }
        public string NamespaceUri { get; }
        public LocalizedText LocalizedText { get; }
        public string AdditionalInfo { get; }
        public StatusCode InnerStatus { get; }
    }
}
