// Stand-in for the OPC UA SDK base's tracing (TraceBase<TModule>, TraceBlock, the trace levels):
// messages go to System.Diagnostics.Trace when the level allows them.
using System;
using System.Globalization;
using System.Text;
using NormeTra.UaSchema;

namespace NormeTra.UaBase
{
    /// <summary>Names a trace module; the SDK has one a library (client, server, base).</summary>
    public interface ITraceModuleInfo { string Name { get; } }

    /// <summary>The level all modules trace at, and an event that receives every message.</summary>
    public static class TraceControl
    {
        /// <summary>
        /// Filters every message against the one process-wide TraceControl.Level.
        /// TraceBase&lt;TModule&gt; formats the message, keeping the raw format string when
        /// formatting throws, and appends the exception's type and message. It then passes the
        /// text, with the module name read once from a new TModule, to TraceControl.Write, which
        /// raises MessageWritten before writing a timestamped line. Data blocks gather lines in a
        /// TraceBlock with no level check and are written as one Data message at EndDataBlock.
        /// TraceModuleInfo's statics forward to TraceBase&lt;TraceModuleInfo&gt;.
        /// </summary>
        public static TraceLevel Level { get; set; } = TraceLevel.Warning;
        public static event Action<TraceLevel, string, string> MessageWritten;
        internal static void Write(TraceLevel level, string module, string text)
        {
            MessageWritten?.Invoke(level, module, text);
            System.Diagnostics.Trace.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture) + " [" + module + "] " + level + ": " + text);
        }
    }

    public class TraceBlock
    {
        internal readonly StringBuilder Text = new StringBuilder();
    }

    public class TraceBase<TModule> where TModule : ITraceModuleInfo, new()
    {
        private static readonly string s_name = new TModule().Name;

        public static bool IncludeError => TraceControl.Level >= TraceLevel.Error;
        public static bool IncludeWarning => TraceControl.Level >= TraceLevel.Warning;
        public static bool IncludeSystemInfo => TraceControl.Level >= TraceLevel.SystemInfo;
        public static bool IncludeInfo => TraceControl.Level >= TraceLevel.Info;
        public static bool IncludeInterfaceCall => TraceControl.Level >= TraceLevel.InterfaceCall;
        public static bool IncludeData => TraceControl.Level >= TraceLevel.Data;
        public static bool IncludeProgramFlow => TraceControl.Level >= TraceLevel.ProgramFlow;

        private static string Format(string format, object[] args)
        {
            if (args == null || args.Length == 0) return format;
            try { return string.Format(CultureInfo.InvariantCulture, format, args); } catch (FormatException) { return format; }
        }

        private static void Write(TraceLevel level, Exception e, string format, object[] args)
        {
            if (TraceControl.Level < level) return;
            string text = Format(format, args);
            if (e != null) text += " " + e.GetType().Name + ": " + e.Message;
            TraceControl.Write(level, s_name, text);
        }

        public static void Error(string format, params object[] args) => Write(TraceLevel.Error, null, format, args);
        public static void Error(Exception e, string format, params object[] args) => Write(TraceLevel.Error, e, format, args);
        public static void Error(StatusCode statusCode) => Error(statusCode, "{0}", statusCode.Message ?? string.Empty);
        public static void Error(StatusCode statusCode, string format, params object[] args) => Write(TraceLevel.Error, null, "[" + statusCode + "] " + format, args);
        public static void Warning(string format, params object[] args) => Write(TraceLevel.Warning, null, format, args);
        public static void Warning(Exception e, string format, params object[] args) => Write(TraceLevel.Warning, e, format, args);
        public static void SystemInfo(string format, params object[] args) => Write(TraceLevel.SystemInfo, null, format, args);
        public static void Info(string format, params object[] args) => Write(TraceLevel.Info, null, format, args);
        public static void Info(Exception e, string format, params object[] args) => Write(TraceLevel.Info, e, format, args);
        public static void InterfaceCall(string format, params object[] args) => Write(TraceLevel.InterfaceCall, null, format, args);
        public static void ProgramFlow(string format, params object[] args) => Write(TraceLevel.ProgramFlow, null, format, args);
        public static void Data(string format, params object[] args) => Write(TraceLevel.Data, null, format, args);

        public static TraceBlock StartDataBlock() => new TraceBlock();
        public static void Data(TraceBlock block, string format, params object[] args) { if (block != null) block.Text.AppendLine(Format(format, args)); }
        public static void EndDataBlock(TraceBlock block) { if (block != null) Write(TraceLevel.Data, null, block.Text.ToString(), null); }
    }

    /// <summary>Base of the trace modules; its statics trace under the base name, as TraceBase does for a module.</summary>
    public class TraceModuleInfo : ITraceModuleInfo
    {
        public string Name { get; protected set; } = "NormeTra";
        public static bool IncludeError => TraceBase<TraceModuleInfo>.IncludeError;
        public static bool IncludeWarning => TraceBase<TraceModuleInfo>.IncludeWarning;
        public static bool IncludeSystemInfo => TraceBase<TraceModuleInfo>.IncludeSystemInfo;
        public static bool IncludeInfo => TraceBase<TraceModuleInfo>.IncludeInfo;
        public static bool IncludeInterfaceCall => TraceBase<TraceModuleInfo>.IncludeInterfaceCall;
        public static bool IncludeData => TraceBase<TraceModuleInfo>.IncludeData;
        public static bool IncludeProgramFlow => TraceBase<TraceModuleInfo>.IncludeProgramFlow;
        public static void Error(string format, params object[] args) => TraceBase<TraceModuleInfo>.Error(format, args);
        public static void Error(Exception e, string format, params object[] args) => TraceBase<TraceModuleInfo>.Error(e, format, args);
        public static void Warning(string format, params object[] args) => TraceBase<TraceModuleInfo>.Warning(format, args);
        public static void Warning(Exception e, string format, params object[] args) => TraceBase<TraceModuleInfo>.Warning(e, format, args);
        public static void SystemInfo(string format, params object[] args) => TraceBase<TraceModuleInfo>.SystemInfo(format, args);
        public static void Info(string format, params object[] args) => TraceBase<TraceModuleInfo>.Info(format, args);
        public static void InterfaceCall(string format, params object[] args) => TraceBase<TraceModuleInfo>.InterfaceCall(format, args);
        public static void ProgramFlow(string format, params object[] args) => TraceBase<TraceModuleInfo>.ProgramFlow(format, args);
        public static void Data(string format, params object[] args) => TraceBase<TraceModuleInfo>.Data(format, args);
        public static TraceBlock StartDataBlock() => TraceBase<TraceModuleInfo>.StartDataBlock();
        public static void Data(TraceBlock block, string format, params object[] args) => TraceBase<TraceModuleInfo>.Data(block, format, args);
        public static void EndDataBlock(TraceBlock block) => TraceBase<TraceModuleInfo>.EndDataBlock(block);
    }

    public class TraceStackModuleInfo : TraceModuleInfo { public TraceStackModuleInfo() { Name = "NormeTra.Stack"; } }
}
