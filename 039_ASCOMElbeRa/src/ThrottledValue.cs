using System;

namespace ASCOM.ElbeRa
{
    /// <summary>
    /// Allow rate limited reading of a value. If the frequency of access is too fast then use a previously read value from time in the past.
    /// This is useful for communication with devices where you want to retrieve the result regularly, but don't want to retrieve it
    /// as acccessed.
    /// </summary>
    class ThrottledValue<T>
    {
        /// <summary>
        /// The interval is a TimeSpan despite the parameter name; Reset makes the first read always
        /// call the updater.
        /// </summary>
        internal ThrottledValue(string name, TimeSpan intervalMs, UpdateFunction updater)
        {
            this.name = name;
            Interval = intervalMs;
            this.updateValue = updater;

            Reset();
        }

        internal T Value
        {
            get
            {
                // Within the interval the cached value is returned without touching the device.
                if (DateTime.Now >= nextReadTime)
                {
                    try
                    {
                        currentValue = updateValue();
                        Log.Message(name, "get {0}, count {1}", currentValue, count);
                    }
                    catch (Exception e)
                    {
                        // On failure the previous value, or default(T) before any success, is
                        // returned.
                        Log.Issue(name, "ThrottledValue Error {0}", e);
                    }
                    finally
                    {
                        // Set in finally so a failing read waits a full interval before trying
                        // again.
                        nextReadTime = DateTime.Now + Interval;
                        count = 0;
                    }
                }
                count++;
                return currentValue;
            }

            set
            {
                // Writing a value counts as a fresh read, so it is served from cache for one
                // interval.
                currentValue = value;
                nextReadTime = DateTime.Now + Interval;
                count = 0;
            }
        }

        /// <summary>
        /// Returns the cached value without triggering a read or changing the count.
        /// </summary>
        internal T current { get { return currentValue; } }

        /// <summary>
        /// Reset the refresh cycle
        /// </summary>
        internal void Reset()
        {
            nextReadTime = DateTime.MinValue;
            count = 0;
        }

        /// <summary>
        /// Update the throttle limit
        /// </summary>
        internal TimeSpan Interval { get; set; }

        private DateTime nextReadTime = DateTime.MinValue;
        private T currentValue;
        private UpdateFunction updateValue;
        private int count;
        private string name;

        internal delegate T UpdateFunction();
    }
}
