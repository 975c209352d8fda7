/*
 * Drives pulse guiding for the mount. A pulse sets a guide rate on one axis through an auxiliary
 * command, and a thread-pool task waits out the pulse, then restores tracking (RA) or stops the
 * motion (Dec). Guide checks connection, capability and park state before TimeGuide picks the
 * axis, message and rate. Per-axis flags, read by IsGuiding, are set when a pulse starts and
 * cleared when its task ends or fails. Rates are loaded from the ASCOM profile in the static
 * constructor and saved by a one-shot timer one second after the last change.
 */
using System;
using System.Threading;

using ASCOM.Astrometry;
using ASCOM.DeviceInterface;
using ASCOM.Exceptions;
using ASCOM.Utilities;

namespace ASCOM.ElbeRa
{
    static class PulseGuide
    {
        static PulseGuide()
        {
            // Created with no due time, so the timer does not fire until weakUpdate arms it.
            timer = new Timer(new TimerCallback(updateTask));
            using (Profile p = new Utilities.Profile()) {
                p.DeviceType = "Telescope";
                ReadProfile(p);
            }
        }

        static internal double GuideRateDeclination
        {
            get
            {
                ElbeRaMount.CheckConnected("GuideRateDeclination");
                // Stored values are integers scaled by guideRateScale (14400); dividing turns them
                // back into the ASCOM rate, e.g. the profile default 30 reads as about 0.00208.
                return guideRateDeclination / guideRateScale;
            }
            set
            {
                ElbeRaMount.CheckConnected("GuideRateDeclination");
                if (!CanPulseGuide) throw new PropertyNotImplementedException("GuideRateDeclination", true);
                // The cast truncates toward zero: 0.0041667 gives 60, but 0.002 gives 28.8, stored
                // as 28, which reads back as 28/14400.
                int i = (int)(value * arcsecPerHour * pulsesPerArcsec);
                // Only a real change writes the field and re-arms the save timer.
                if (i != guideRateDeclination)
                {
                    guideRateDeclination = i;
                    weakUpdate();
                }
                
            }
        }
        static internal double GuideRateRightAscension
        {
            get
            {
                ElbeRaMount.CheckConnected("GuideRateRightAscension");
                return guideRateRightAscension / guideRateScale;
            }
            set
            {
                ElbeRaMount.CheckConnected("GuideRateRightAscension");
                if (!CanPulseGuide) throw new PropertyNotImplementedException("GuideRateRightAscension", true);
                // Same scaling as Dec; TimeGuide later adds this value to, or subtracts it from, a
                // base of 60.
                int i = (int)(value * arcsecPerHour * pulsesPerArcsec);
                if (i != guideRateRightAscension)
                {
                    guideRateRightAscension = i;
                    weakUpdate();
                }
            }
        }
        internal static bool CanPulseGuide
        {
            get
            {
                // Computed on the first read and cached in the nullable field; nothing in this
                // class resets it, so later changes of hand controller or track mode are not
                // picked up.
                if (canPulseGuide == null)
                {
                    canPulseGuide = ElbeRaMount.HcMinimumOrMore && ElbeRaMount.TrackMode != TrackMode.altAz;
                    Log.Message("CanPulseGuide", "set HC {0}, Track mode {1}, CanPulseGuide {2}", ElbeRaMount.HcVersion, ElbeRaMount.TrackMode, canPulseGuide);
                }
                return (bool)canPulseGuide;
            }
        }
        static readonly double arcsecPerHour = 3600.0;
        static readonly double pulsesPerArcsec = 4.0; //pulses per second for 1x guide speed = 4arcsec/second (ref. 130_SSGT Prog Interface div II)
        static readonly double guideRateScale = pulsesPerArcsec * arcsecPerHour; //60 arcsec is g * 240 pulses a sec; 1 arcsec is g * 4 pulses/sec; 1 hr is g*4*3600 pulses/arcsec/hour 
        static bool? canPulseGuide;
        static bool isAltGuiding;
        static bool isAzmGuiding;
        static int guideRateDeclination;
        static int guideRateRightAscension;
        static CancellationTokenSource cancelAltTask = new CancellationTokenSource();
        static CancellationTokenSource cancelAzmTask = new CancellationTokenSource();
        static Timer timer;

        //Azm and Alt axes

        static internal bool IsGuiding
        {
            get
            {
                if (!CanPulseGuide) return false;   //RemoteControl firmware 6.25 or higher with a mount such as eqm et all
                bool b = isAzmGuiding || isAltGuiding;
                Log.Message("IsGuiding", "isGuiding ({0} || {1}) = {2}", isAzmGuiding, isAltGuiding, b);
                return b;
            }
        }

        internal static void Guide(GuideDirections direction, int duration)
        {
            ElbeRaMount.CheckConnected("PulseGuide");
            if (!CanPulseGuide)
            {
                Log.Message("PulseGuide", "Not Implemented");
                throw new MethodNotImplementedException("PulseGuide");
            }
            Log.Message("PulseGuide", "{0}, {1} msec", direction, duration);
            // The request is logged before the park check, so refused pulses still appear in the
            // log.
            ElbeRaMount.CheckParked("PulseGuide is not allowed when the mount is parked");
            TimeGuide(direction, duration);
        }

        static void TimeGuide(GuideDirections direction, int duration)
        {
            DeviceId axis;
            MessageId msgId = MessageId.MC_SET_POS_GUIDERATE;
            int rate;
            CancellationToken cancellationToken;
            //azm is RA or Az
            //alt is Dec or Alt
            //altAz tracking not implmented in this driver
            switch (direction)
            {
            case GuideDirections.guideNorth:
            case GuideDirections.guideSouth: //axis alt talks to Dec motor
                // North uses the positive guide-rate message and South the negative one, both at
                // the Dec rate.
                msgId = (direction == GuideDirections.guideNorth) 
                    ?           MessageId.MC_SET_POS_GUIDERATE : MessageId.MC_SET_NEG_GUIDERATE;
                axis = DeviceId.alt;
                rate = guideRateDeclination;
                // The flag is set before the task is queued, so IsGuiding reports true at once.
                isAltGuiding = true;
                cancellationToken = cancelAltTask.Token;
                break;
            case GuideDirections.guideEast:
            case GuideDirections.guideWest:
                // For RA the message depends only on the hemisphere sign of the latitude; East or
                // West is expressed through the rate instead.
                msgId = (Location.Latitude >= 0.0) ? MessageId.MC_SET_POS_GUIDERATE : MessageId.MC_SET_NEG_GUIDERATE;
                axis = DeviceId.azm;
                // With the default stored rate 30, East sends 60 - 30 = 30 and West sends 60 + 30
                // = 90, i.e. slower or faster than the base 60.
                rate = direction == GuideDirections.guideEast 
                    ? 60 - guideRateRightAscension      //60 is default guide speed when this RA != Azm
                    : 60 + guideRateRightAscension;
                isAzmGuiding = true;
                cancellationToken = cancelAzmTask.Token;
                break;
            default:
                throw new InvalidValueException("Guide direction", direction.ToString(), "0,3");
            }

            Log.Message("TimeGuide", "{0}, duration {1}, axis {2}, rate {3}", direction, duration, axis, rate);

            try
            {
                // Duration is in milliseconds and becomes the wait time of timeGuideTask.
                if (duration > 0)
                {
                    //ticks = mSec 
                    ThreadPool.QueueUserWorkItem(new WaitCallback(timeGuideTask), new GuideData(axis, msgId, rate, duration, cancellationToken));
                }
                else
                {
                    // A zero or negative duration ends guiding at once and starts no timed task.
                    EndGuide(axis, msgId);
                }
            }
            catch (Exception ex)
            {
                // If queuing or ending fails, tracking is switched back on after a short pause,
                // ignoring errors from that, and both flags are cleared.
                Log.Issue("PulseGuide", "TimeGuide error {0}", ex);
                //emergency restore
                Thread.Sleep(200);
                try { ElbeRaMount.Tracking = true; }
                catch { }
                isAzmGuiding = isAltGuiding = false;
            }

        }

        /// <summary>
        /// Carries one pulse's axis, message, rate, wait time in ms and cancellation token to the
        /// thread-pool task.
        /// </summary>
        class GuideData
        {
            internal DeviceId axis { get; private set; }
            internal MessageId msgId { get; private set; }
            internal int rate { get; private set; }
            internal int ticks { get; private set; }
            internal CancellationToken cancellationToken;
            internal GuideData(DeviceId axis, MessageId msgId, int rate, int ticks, CancellationToken cancellationToken)
            {
                this.axis = axis;
                this.msgId = msgId;
                this.rate = rate;
                this.ticks = ticks;
                this.cancellationToken = cancellationToken;
            }
        }
        /// <summary>
        /// Ends guiding on one axis: RA goes back to the tracking rate, Dec gets a zero rate. The
        /// axis's guiding flag is cleared even when the mount command fails.
        /// </summary>
        static void EndGuide(DeviceId axis, MessageId msgId)
        {
            try
            {
                if (axis == DeviceId.azm) ElbeRaMount.TrackingRate = ElbeRaMount.trackingRate;
                else ElbeRaMount.AuxCommand(axis, msgId, 0, 0);
            }
            finally
            {
                if (axis == DeviceId.azm) isAzmGuiding = false;
                else isAltGuiding = false;
            }
        }

        static void timeGuideTask(object data)
        {
            try
            {
                GuideData d = (GuideData)data;
                
                // Starts motion at the chosen rate; the wait below begins only after this command
                // returns.
                ElbeRaMount.AuxCommand(d.axis, d.msgId, 0, d.rate); //start the guide rate 
                // do waiting outside SG AuxCommand operation.
                d.cancellationToken.WaitHandle.WaitOne(d.ticks);
                switch (d.axis)
                {
                    case DeviceId.azm:
                        // The flag is cleared before the restore command, so IsGuiding can report
                        // false while the rate is still being restored.
                        isAzmGuiding = false;
                        //Start tracking
                        ElbeRaMount.TrackingRate = ElbeRaMount.trackingRate;
                        break;
                    case DeviceId.alt:
                        isAltGuiding = false;
                        //Stop the slew
                        ElbeRaMount.AuxCommand(d.axis, d.msgId,0, 0);
                        break;
                }
            }
            catch (Exception ex)
            {
                Log.Issue("timeGuideTask","Exception {0}", ex);
                // Falls back to EndGuide to restore the axis; its errors are swallowed so the pool
                // thread does not throw.
                GuideData d = (GuideData)data;
                try { EndGuide(d.axis, d.msgId); }
                catch { }
            }
        }

        static void ReadProfile(Profile p)
        {
            // Values are the raw scaled integers, not ASCOM rates; the default 30 reads as
            // 30/14400 through the property getters.
            guideRateDeclination = p.GetValue(ElbeRaMount.driverID,"GuideRateDeclination", 30);
            guideRateRightAscension = p.GetValue(ElbeRaMount.driverID, "GuideRateRightAscension", 30);

        }
        static void SaveProfile(Profile profile)
        {
            profile.WriteValue(ElbeRaMount.driverID, "GuideRateDeclination", guideRateDeclination);
            profile.WriteValue(ElbeRaMount.driverID, "GuideRateRightAscension", guideRateRightAscension);
        }
        static void weakUpdate()
        {
            // Each call restarts a one-shot 1000 ms countdown, so several rate changes in quick
            // succession lead to a single profile save.
            timer.Change(1000, Timeout.Infinite);
        }
        static void updateTask(object state)
        {
            // Runs on a timer thread and writes both current scaled rates.
            using (Profile p = new Utilities.Profile()) {
                p.DeviceType = "Telescope";
                SaveProfile(p);
            }
            Log.Message("updatePG", "done");
        }
    }
}
