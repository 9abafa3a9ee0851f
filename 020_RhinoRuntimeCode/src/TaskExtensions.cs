/*
 * Provides extension methods that block until an async delegate finishes on the thread pool, and
 * that await a task while discarding whatever exception it ends with.
 */
using System;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code
{
    public static class TaskExtensions
    {
        /// <summary>
        /// Task.Run starts the delegate on the thread pool, so its awaits do not resume on the
        /// blocked caller's context; GetResult rethrows the original exception rather than an
        /// AggregateException.
        /// </summary>
        public static void RunSync(this Func<Task> function) => Task.Run(function).GetAwaiter().GetResult();
        public static TResult RunSync<TResult>(this Func<Task<TResult>> function) => Task.Run(function).GetAwaiter().GetResult();
        public static async Task AwaitCancel(this Task task)
        {
            try
            {
                // Cancellation and every other exception are swallowed, so the returned task
                // always completes successfully.
                await task.ConfigureAwait(false);
            }
            catch (OperationCanceledException)
            {
            }
            catch
            {
            }
        }
    }
}
