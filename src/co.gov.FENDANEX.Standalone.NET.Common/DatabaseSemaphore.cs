/*
 * A single-slot SemaphoreSlim shared process-wide, so only one holder runs at a time.
 */
using System.Threading;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities
{
    public static class DatabaseSemaphore
    {
        public static readonly SemaphoreSlim Instance = new SemaphoreSlim(1, 1);
    }
}
