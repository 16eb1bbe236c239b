using System.Security.Cryptography.X509Certificates;

namespace System.Xml
{
    #region XmlWriter Extensions

    /// <summary>
    /// Provides extensions for instances of the XmlReader and XmlWriter classes.
    /// </summary>
    public static class Extensions
    {
        /// <summary>
        /// Closes a reader.
        /// </summary>
        /// <param name="reader">The reader.</param>
        public static void Close(this XmlReader reader)
        {
            // These helpers let code written against Close() compile on .NET Standard 2.0; a null
            // reader is ignored instead of throwing.
            if (reader != null)
            {
                reader.Dispose();
            }
        }

        /// <summary>
        /// Closes a writer.
        /// </summary>
        /// <param name="writer">The writer.</param>
        public static void Close(this XmlWriter writer)
        {
            // A null writer is ignored; disposing is what flushes and releases the writer here.
            if (writer != null)
            {
                writer.Dispose();
            }
        }
    }

    #endregion
}

namespace System.Net.Sockets
{
    /// <summary>
    /// Provides extensions methods for sockets.
    /// </summary>
    public static class Extensions
    {
        /// <summary>
        /// Closes a socket.
        /// </summary>
        /// <param name="socket">The socket.</param>
        public static void Close(this Socket socket)
        {
            // A null socket is a no-op, so cleanup paths can call this on a socket that was never
            // created.
            if (socket != null)
            {
                socket.Dispose();
            }
        }
    }
}

namespace System.IO
{
    /// <summary>
    /// Provides extensions methods for streams.
    /// </summary>
    public static class Extensions
    {
        /// <summary>
        /// Closes a memory stream.
        /// </summary>
        /// <param name="stream">The stream to close.</param>
        public static void Close(this MemoryStream stream)
        {
            // This overload matches MemoryStream directly, so calls on a MemoryStream bind here
            // rather than to the Stream overload.
            if (stream != null)
            {
                stream.Dispose();
            }
        }

        /// <summary>
        /// Closes a stream.
        /// </summary>
        /// <param name="stream">The stream to close.</param>
        public static void Close(this Stream stream)
        {
            // A null stream is ignored, so this can run unconditionally in cleanup code.
            if (stream != null)
            {
                stream.Dispose();
            }
        }

        /// <summary>
        /// Closes a text writer.
        /// </summary>
        /// <param name="stream">The stream to close.</param>
        public static void Close(this TextWriter stream)
        {
            // A null writer is ignored; disposing the writer also disposes whatever it wraps, as
            // the base library defines.
            if (stream != null)
            {
                stream.Dispose();
            }
        }

        /// <summary>
        /// Closes a binary reader.
        /// </summary>
        /// <param name="stream">The stream to close.</param>
        public static void Close(this BinaryReader stream)
        {
            // Disposing the reader also disposes its underlying stream unless it was created to
            // leave it open.
            if (stream != null)
            {
                stream.Dispose();
            }
        }

        /// <summary>
        /// Closes a binary writer.
        /// </summary>
        /// <param name="stream">The stream to close.</param>
        public static void Close(this BinaryWriter stream)
        {
            // Disposing the writer also disposes its underlying stream unless it was created to
            // leave it open.
            if (stream != null)
            {
                stream.Dispose();
            }
        }
    }


}
