using System;

namespace ASCOM.Dorrovan
{
    /// <summary>
    /// A value read from the mount at most once an interval; in between the last value is returned. Setting Value
    /// counts as a read (the next one waits an interval at least); moving nextReadTime holds off or forces reads.
    /// </summary>
    public class ThrottledValue<T>
    {
        private readonly string name;
        private readonly TimeSpan interval;
        private readonly Func<T> read;
        public DateTime nextReadTime = DateTime.MinValue;

        internal ThrottledValue(string name, TimeSpan interval, Func<T> read)
        {
            this.name = name;
            this.interval = interval;
            this.read = read;
        }

        /// <summary>The last value, without a read.</summary>
        internal T current { get; private set; }

        internal T Value
        {
            get
            {
                if (DateTime.Now >= nextReadTime)
                {
                    // A failed read keeps the last value and waits an interval before the next try.
                    nextReadTime = DateTime.Now + interval;
                    try { current = read(); }
                    catch (Exception ex) { Log.LogIssueFormat(name, "read failed: {0}", ex.Message); }
                }
                return current;
            }
            set
            {
                current = value;
                if (nextReadTime < DateTime.Now + interval) nextReadTime = DateTime.Now + interval;
            }
        }

        internal void Reset() { nextReadTime = DateTime.MinValue; }
    }

    /// <summary>
    /// A method that reads the mount, run at most once an interval; Reset makes the next Update run it.
    /// </summary>
    public class ThrottledMethod
    {
        private readonly string name;
        private readonly TimeSpan interval;
        private readonly Action update;
        private DateTime nextUpdateTime = DateTime.MinValue;

        internal ThrottledMethod(string name, TimeSpan interval, Action update)
        {
            this.name = name;
            this.interval = interval;
            this.update = update;
        }

        internal void Update()
        {
            if (DateTime.Now < nextUpdateTime) return;
            nextUpdateTime = DateTime.Now + interval;
            try { update(); }
            catch (Exception ex) { Log.LogIssueFormat(name, "update failed: {0}", ex.Message); }
        }

        internal void Reset() { nextUpdateTime = DateTime.MinValue; }
    }

    /// <summary>
    /// Sidereal time in hours, read at most once an interval; in between it runs on from the last reading at the
    /// sidereal rate, within 0 to 24 hours.
    /// </summary>
    internal class ThrottledHours : ThrottledValue<double>
    {
        private DateTime readTime;

        internal ThrottledHours(string name, TimeSpan interval, Func<double> read) : base(name, interval, read) { }

        internal new double Value
        {
            get
            {
                if (DateTime.Now >= nextReadTime) readTime = DateTime.Now;
                double hours = base.Value + (DateTime.Now - readTime).TotalHours * 1.00273790935;
                return hours % 24.0;
            }
        }
    }
}
