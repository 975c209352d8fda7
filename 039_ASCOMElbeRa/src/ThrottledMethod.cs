using System;

namespace ASCOM.ElbeRa
{
    /// <summary>
    /// Allow rate limited execution. If the frequency of access is too high then execute at a slower rate (the Interval).
    /// This is useful for communication with devices where you want to retrieve the result regularly, but don't 
    /// want to retrieve it every time it is requested.
    /// </summary>
    class ThrottledMethod
    {
        /// <summary>
        /// Reset sets the next update time to the minimum, so the first Update call always runs the
        /// updater.
        /// </summary>
        internal ThrottledMethod(string name, TimeSpan interval, UpdateMethod updater)
        {
            this.name = name;
            Interval = interval;
            this.updateMethod = updater;

            Reset();
        }

        /// <summary>
        /// Call an update routine if the performance limit has not been exceeded.
        /// </summary>
        /// <param name="forceRead">Force an update.</param>
        internal void Update(bool forceRead = false)
        {
            // A forced read runs even inside the interval and still restarts the interval from
            // now.
            if (DateTime.Now >= nextUpdateTime || forceRead)
            {
                try
                {
                    updateMethod();
                    Log.Message(name, "update, count {0}", count);
                }
                catch (Exception e)
                {
                    // Failures are logged and swallowed, so callers never see an exception from
                    // the updater.
                    Log.Issue(name, "Throttled Update Error {0}", e);
                }
                finally
                {
                    // Set in finally so a failing updater is still throttled, not retried on every
                    // call.
                    nextUpdateTime = DateTime.Now + Interval;
                    count = 0;
                }
            }
            // Counts calls since the last real update, including the one that just ran it.
            count++;
        }

        /// <summary>
        /// Reset the refresh cycle
        /// </summary>
        internal void Reset()
        {
            nextUpdateTime = DateTime.MinValue;
            count = 0;
        }

        /// <summary>
        /// Update the throttle limit
        /// </summary>
        internal TimeSpan Interval { get; set; }

        private DateTime nextUpdateTime = DateTime.MinValue;
        private UpdateMethod updateMethod;
        private int count;
        private string name;

        internal delegate void UpdateMethod();
    }
}
