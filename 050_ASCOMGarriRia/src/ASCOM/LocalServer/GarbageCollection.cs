/*
 * Forces a full garbage collection, then waits for the interval or for cancellation, repeating
 * until the token is cancelled, with one last collection on exit.
 */
using System;
using System.Threading;

namespace ASCOM.LocalServer
{
    partial class GarbageCollection
    {
        private readonly int _interval;

        public GarbageCollection(int interval) // Interval in milliseconds
        {
            _interval = interval;
        }

        public void GCWatch(CancellationToken token) // Runs until cancellation
        {
            bool timednOut = false;
            while (timednOut == false)
            {
                GC.Collect();
                // WaitOne returns true as soon as the token is cancelled, so the loop ends early
                // instead of sleeping out the interval.
                timednOut = token.WaitHandle.WaitOne(_interval);
            }
            GC.Collect();
        }
    }
}
