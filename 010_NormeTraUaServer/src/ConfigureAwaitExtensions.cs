using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Provides internal services used by the OPC UA stack.
    /// </summary>
    internal static class ConfigureAwaitExtensions
    {
        /// <summary>
        /// Shortcut for ConfigureAwait(true). 
        /// This allows servers to reuse the current ExecutionContext when calling an async method
        /// </summary>
        /// <typeparam name="T">The type of task</typeparam>
        /// <param name="task">The task to be awaited on.</param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static ConfiguredTaskAwaitable<T> KeepContext<T>(this Task<T> task)
        {
            // Passing true makes the await resume on the captured synchronization context rather
            // than a thread-pool thread, so code after the await runs where the caller started.
            return task.ConfigureAwait(true);
        }

        /// <summary>
        /// Shortcut for ConfigureAwait(true). 
        /// This allows servers to reuse the current ExecutionContext when calling an async method
        /// </summary>
        /// <param name="task">The task to be awaited on.</param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static ConfiguredTaskAwaitable KeepContext(this Task task)
        {
            // Same as the generic overload: true resumes on the captured context, unlike the
            // ConfigureAwait(false) calls used by the dispatchers.
            return task.ConfigureAwait(true);
        }
    }
}
