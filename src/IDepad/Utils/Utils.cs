using IDepad.Enums;

namespace IDepad.Utils
{
    internal static class Utils
    {
        /// <summary>
        /// Executes an action with a retry mechanism. Retries the action up to a specified number of times with a delay between attempts.
        /// </summary>
        /// <typeparam name="T">The return type of the action.</typeparam>
        /// <param name="action">The action to execute.</param>
        /// <param name="maxRetries">The maximum number of retries.</param>
        /// <param name="delayMilliseconds">The delay between retries in milliseconds.</param>
        /// <returns>The result of the action if successful.</returns>
        /// <exception cref="DeviceException">Thrown when the retry limit is exceeded.</exception>
        public static T Retry<T>(Func<T> action, int maxRetries, int delayMilliseconds)
        {
            // The loop has no exit except a return or a throw; with maxRetries 2 the action runs
            // at most 3 times.
            int retries = 0;

            while (true)
            {
                try
                {
                    return action.Invoke();
                }
                catch
                {
                    retries++;
                    // When the limit is exceeded, the last exception is discarded and not kept as
                    // the inner exception.
                    if (retries > maxRetries)
                    {
                        throw new DeviceException(ErrorCode.RetryLimitExceeded);
                    }

                    // The calling thread is blocked during the delay, which is 500 ms in both
                    // callers here.
                    Thread.Sleep(delayMilliseconds);
                }
            }
        }
    }
}
