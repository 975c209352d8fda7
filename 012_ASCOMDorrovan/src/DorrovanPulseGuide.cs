using System;
using System.Threading;
using ASCOM.DeviceInterface;

namespace ASCOM.Dorrovan
{
    /// <summary>
    /// Pulse guiding through the motor controllers (aux commands), at the mount's guide rates. A mount that is no
    /// German equatorial times the pulses in its motors (MTR_AUX_GUIDE: signed rate in percent of sidereal, time in
    /// 10 ms, at most 2.55 s a command); on a German mount the axis runs at the guide rate (RA: the tracking rate
    /// plus or minus it) until the time is up and then goes back to tracking. North and West are the positive
    /// directions. A pulse runs on its own thread; a new pulse on an axis takes over from the one running there,
    /// and Halt ends both.
    /// </summary>
    static class DorrovanPulseGuide
    {
        const double sidereal = 360.0 / 86400 / 0.9972695677;   // deg/s
        static readonly object sync = new object();
        static DateTime raEnd = DateTime.MinValue, decEnd = DateTime.MinValue;

        internal static bool CanAuxGuide
        {
            get { return DorrovanMount.AlignmentMode != AlignmentModes.algGermanPolar; }
        }

        internal static bool IsGuiding
        {
            get { return DateTime.Now < raEnd || DateTime.Now < decEnd; }
        }

        internal static void Guide(GuideDirections direction, int duration)
        {
            bool ra = direction == GuideDirections.guideEast || direction == GuideDirections.guideWest;
            if (!ra && direction != GuideDirections.guideNorth && direction != GuideDirections.guideSouth)
                throw new InvalidValueException("PulseGuide", direction.ToString(), "guideNorth, guideSouth, guideEast, guideWest");
            DorrovanMount.CheckParked("PulseGuide");
            double rate = ra ? DorrovanMount.guideRateRaT.Value : DorrovanMount.guideRateDecT.Value;
            if (direction == GuideDirections.guideSouth || direction == GuideDirections.guideEast) rate = -rate;
            DateTime end = DateTime.Now.AddMilliseconds(duration);
            lock (sync)
            {
                if (ra) raEnd = end; else decEnd = end;
                Monitor.PulseAll(sync);
            }
            Log.LogMessageFormat("PulseGuide", "{0} {1} ms at {2} deg/s", direction, duration, rate);
            new Thread(() => Pulse(ra, rate, end)) { IsBackground = true }.Start();
        }

        internal static void Halt()
        {
            bool ra = DateTime.Now < raEnd, dec = DateTime.Now < decEnd;
            lock (sync)
            {
                raEnd = decEnd = DateTime.MinValue;
                Monitor.PulseAll(sync);
            }
            if (ra) Stop(true);
            if (dec) Stop(false);
            Log.LogMessageFormat("PulseGuide", "Halt");
        }

        static bool Current(bool ra, DateTime end)
        {
            return (ra ? raEnd : decEnd) == end;
        }

        static void Pulse(bool ra, double rate, DateTime end)
        {
            DeviceId id = ra ? DeviceId.azm : DeviceId.alt;
            try
            {
                if (!CanAuxGuide) Move(id, ra ? sidereal + rate : rate);
                lock (sync)
                {
                    while (Current(ra, end) && DateTime.Now < end)
                    {
                        int ms = (int)Math.Min((end - DateTime.Now).TotalMilliseconds, 2550);
                        if (CanAuxGuide)
                            DorrovanMount.AuxCommand(id, MessageId.MTR_AUX_GUIDE, 0, (byte)(sbyte)Math.Round(rate / sidereal * 100), (byte)(ms / 10));
                        Monitor.Wait(sync, Math.Max(ms, 1));
                    }
                }
                if (Current(ra, end) && !CanAuxGuide) Stop(ra);
            }
            catch (Exception ex)
            {
                Log.LogIssueFormat("PulseGuide", "{0} axis: {1}", id, ex.Message);
            }
        }

        /// <summary>An axis rate in deg/s, sent as MoveAxis sends it (1/1024 arc-seconds a second, 3 bytes).</summary>
        static void Move(DeviceId id, double rate)
        {
            int value = (int)(rate * 3600 * 1024);
            if (DorrovanMount.trackMode == E_TRACK_MODE.eqS) value = -value;
            MessageId msg = value >= 0 ? MessageId.MC_SET_POS_GUIDERATE : MessageId.MC_SET_NEG_GUIDERATE;
            value = Math.Abs(value);
            DorrovanMount.AuxCommand(id, msg, 0, (byte)(value >> 16), (byte)(value >> 8), (byte)value);
        }

        static void Stop(bool ra)
        {
            if (CanAuxGuide) DorrovanMount.AuxCommand(ra ? DeviceId.azm : DeviceId.alt, MessageId.MTR_AUX_GUIDE, 0, 0, 0);
            else if (ra) DorrovanMount.TrackingRate = DorrovanMount.TrackingRate;
            else Move(DeviceId.alt, 0);
        }
    }
}
