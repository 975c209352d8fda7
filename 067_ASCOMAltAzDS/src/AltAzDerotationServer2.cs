/*
 * Keeps a rotator on an alt-az mount turning against field rotation. A worker thread works out the
 * rotation rate from the site latitude and the telescope's current altitude and azimuth, waits as
 * long as one adjustment of stepsPerAdj rotator steps should take, then commands the rotator.
 * StartDerotation starts the worker, and StopDerotation sets a volatile flag and joins it. The
 * worker's finally block clears both flags on every exit, so a later start begins clean. The
 * telescope, the rotator and the tracking, slewing and low-resolution flags all come from
 * SharedResources.
 */
using System;
using System.Linq;
using ASCOM.DriverAccess;
using Optec;
using System.Threading;

namespace ASCOM.AltAzDS
{
    public class AltAzDerotationServer2
    {
        /// <summary>
        /// Set by StopDerotation on the caller's thread and polled by the worker, so it is
        /// volatile; the worker clears it again on exit.
        /// </summary>
        private volatile bool stopDerotation;
        /// <summary>
        /// Starts true, so DerotationIsInProgress reports false before any start.
        /// </summary>
        private volatile bool rotationIsStopped = true;
        private Thread derotationThread;
        /// <summary>
        /// Signed; the sign picks the direction of each adjustment and the single-step command.
        /// </summary>
        private double rate;                    // in deg/sec
        private double stepsPerAdj;

        /// <summary>
        /// Static, so it counts across all instances; it is raised in the constructor and lowered
        /// only when the finalizer runs.
        /// </summary>
        private static int instances;
        /// <summary>
        /// Static and shared by all instances: the number of loop passes whose scheduled step time
        /// had already passed.
        /// </summary>
        private static int timeoutCount;

        private double currentAltitude;
        private double currentAziumth;

        /// <summary>
        /// A sidereal day of 86164.09 s gives about 0.0041781 deg/sec.
        /// </summary>
        const double earthRotationRate = 360.0 / (23.0 * 3600.0 + 56.0 * 60.0 + 4.09);        // deg/sec

        public AltAzDerotationServer2()
        {
            try
            {
                EventLogger.LogInfo("Constructing AltAzDerotation Server Instance.");
                ASCOM.Utilities.Profile p = new ASCOM.Utilities.Profile();
                p.DeviceType = "Rotator";
                // Falls back to "1" when the key is absent; a non-integer value makes int.Parse
                // throw, which is logged and rethrown below.
                string profileSteps = p.GetValue("ASCOM.AltAzDS.Rotator", "Derot Steps Per Adj", string.Empty, "1");
                this.stepsPerAdj = int.Parse(profileSteps);
                p.Dispose();

                // log an error if more than one instance of this server exists
                instances++;
                // Only logs; a second instance is still constructed.
                if (instances > 1)
                {
                    EventLogger.LogError("Error - Multiple instances of Alt-Az derotation server exist. Instance count = " + instances.ToString());
                }

            }
            catch (Exception ex)
            {
                EventLogger.LogMessage(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Runs only when the garbage collector finalizes the object, so the count can stay high
        /// for a while after an instance is dropped.
        /// </summary>
        ~AltAzDerotationServer2()
        {
            try
            {
                instances--;
            }
            catch (Exception ex)
            {
                EventLogger.LogInfo(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Thread responsible for calculating the needed derotation rate, waiting the appropriate amount of time
        /// then sending the next step command to the rotator. If the derotation is stopped or one of the drivers 
        /// is disconnected, this thread will kill itself.
        /// </summary>
        private void derotationThreadWorker()
        {

            try
            {
                // Each delay is added to the previous scheduled time rather than to DateTime.Now,
                // so time spent in the loop does not push later steps back.
                DateTime startTime = DateTime.Now;
                DateTime nextStepTime = startTime;
 
                // Cleared before the driver check, so a quick abort still passes through finally
                // and sets it back to true.
                rotationIsStopped = false;

                EventLogger.LogInfo("Attempting to start derotation. Steps per Adjustment = " + this.stepsPerAdj.ToString());

                // check to see if the drivers are ok
                if (!VerifyDriversAreConnected())
                {
                    EventLogger.LogInfo("Both drivers are not connected. Aborting derotation.");
                    return;	// quit silently since derotation was never started
                }

                // "here we go"
                double rotatorTargetPosition = 0.0;
                // The target starts at the rotator's present angle and is then moved by one
                // adjustment per loop pass.
                rotatorTargetPosition = SharedResources.RealRotator.Position;
                EventLogger.LogInfo("Derotation started at " + startTime.ToString() + " and position angle " + rotatorTargetPosition.ToString());
                
                // the following don't actually change 
                double latitude = SharedResources.RealTelescope.SiteLatitude;
                double degreesPerStep = 0.0;
                degreesPerStep = SharedResources.RealRotator.StepSize;

                while (!stopDerotation)
                {
                    currentAltitude = SharedResources.RealTelescope.Altitude;
                    currentAziumth = SharedResources.RealTelescope.Azimuth;

                    EventLogger.LogVerbose(
                          "Calculating derotation rate..." + Environment.NewLine
                        + "   using Lat: " + latitude.ToString() + Environment.NewLine
                        + "   using Azi: " + currentAziumth.ToString() + Environment.NewLine
                        + "   using Alt: " + currentAltitude.ToString()
                        );

                    // Field rotation rate = earth rate × cos(lat) × cos(az) / cos(alt). At lat 40,
                    // az 0, alt 50: 0.0041781 × 0.7660 / 0.6428 ≈ 0.00498 deg/sec. Near the zenith
                    // the rate grows large; near az 90 or 270 it tends to zero.
                    rate = earthRotationRate * Math.Cos(RADIANS(latitude)) * Math.Cos(RADIANS(currentAziumth)) / Math.Cos(RADIANS(currentAltitude));

                    double changeInDegs = degreesPerStep * stepsPerAdj;
                    // With a step size of 0.01 deg and 1 step per adjustment, the example rate
                    // gives about 2.01 s. The result takes the sign of rate and becomes infinite
                    // when rate is zero.
                    double timeOfNextStep = changeInDegs / rate;  // t = d/r

                    // A positive delay lowers the target and a negative one raises it; the delay
                    // itself is used as an absolute value below.
                    if (timeOfNextStep > 0)
                        rotatorTargetPosition -= changeInDegs;
                    else
                        rotatorTargetPosition += changeInDegs;

                    // Seconds become 100 ns ticks. A delay too large for DateTime, including an
                    // infinite one, clamps nextStepTime to DateTime.MaxValue instead of
                    // overflowing Add.
                    double delayTicks = Math.Abs(timeOfNextStep) * 1e7;
                    if (delayTicks >= (DateTime.MaxValue - nextStepTime).Ticks)
                        nextStepTime = DateTime.MaxValue;
                    else
                        nextStepTime = nextStepTime.Add(new TimeSpan((long)delayTicks));

                    // normalize rotatorTargetPostion
                    while (rotatorTargetPosition >= 360 - double.Epsilon || 
                        rotatorTargetPosition < 0.0)
                    {
                        // Wraps the target into 0 up to below 360. For example, -0.01 becomes
                        // 359.99 and 360.0 becomes 0.
                        if (rotatorTargetPosition >= 360.0 - double.Epsilon)
                            rotatorTargetPosition -= 360.0;
                        else if (rotatorTargetPosition < 0.0)
                            rotatorTargetPosition += 360;
                        else
                            break;
                    }

                    EventLogger.LogVerbose(
                        "Current Derotation Rate = " + rate.ToString() + " deg/sec" + Environment.NewLine
                        + "Calculated Delay = " + timeOfNextStep.ToString() + " seconds" + Environment.NewLine
                        + "Next Step Time = " + nextStepTime.ToString("(d) hh:mm:ss.ffff")
                        );


                    // is the timeout expired already (this could cause an exception if our delay is "in the past"
                    if (DateTime.Now > nextStepTime)
                    {
                        // The wait is skipped and the move is sent at once. nextStepTime keeps its
                        // schedule, so the following steps also come due quickly until the loop
                        // catches up.
                        timeoutCount++;
                        EventLogger.LogError("ERROR ERROR ERROR(" + timeoutCount.ToString() + ") - Next step time is in the past. Derotation cannot keep up. Skipping delay loop");
                    }
                    else
                    {
                        // Waking 400 ms early leaves time for the move command. Polling every 100
                        // ms lets a stop request, a disconnect, tracking stopping, a slew or
                        // outside rotator motion end the worker within about 100 ms; each of these
                        // returns through finally.
                        DateTime sleepUntilThisTime = nextStepTime.Subtract(new TimeSpan(0, 0, 0, 0, 400));	// milliseconds
                        while (DateTime.Now < sleepUntilThisTime)
                        {
                            if (stopDerotation)
                            {
                                EventLogger.LogInfo("Exiting Derotation while waiting for next step. StopDerotation has been set.");
                                return;
                            }

                            if (!VerifyDriversAreConnected())
                            {
                                EventLogger.LogInfo("Exiting Derotation while waiting for next step. One of the drivers is no longer connected");
                                return;
                            }

                            if (!SharedResources.LastTrackingState)
                            {
                                EventLogger.LogInfo("Exiting Derotation while waiting for next step. Telescope is no longer tracking ");
                                return;
                            }

                            if (SharedResources.LastSlewingState)
                            {
                                EventLogger.LogInfo("Exiting Derotation while waiting for next step. Telescope is slewing ");
                                return;
                            }

                            if (SharedResources.RealRotator.IsMoving)
                            {
                                EventLogger.LogInfo("Exiting Derotation while waiting for next step. Rotator is moving");
                                return;
                            }

                            Thread.Sleep(100);	// milliseconds
                        }

                        EventLogger.LogVerbose("Derotation Delay Finished at " + DateTime.Now.TimeOfDay.ToString());
                    }
                    
                    // if this is got through, it is time to issue the next move command to the rotator
                    if (SharedResources.DriverIsLowResPyxis == false)
                    {
                        try
                        {
                            // MoveAbsolute is given a float, so the double target is narrowed
                            // here.
                            float rp = (float)rotatorTargetPosition;
                            EventLogger.LogInfo("Requesting rotator absolute move to "+rp.ToString() + " at " + DateTime.Now.TimeOfDay.ToString());

                            // A rotator already in motion ends the loop instead of queuing a move;
                            // finally then resets the flags.
                            if (!SharedResources.RealRotator.IsMoving)
                                SharedResources.RealRotator.MoveAbsolute(rp);
                            else
                            {
                                EventLogger.LogWarning("WARNING: Unable to move rotator. Rotator was already moving. Stopping derotation");
                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failed move is only logged. The target has already advanced, so
                            // the next pass aims one adjustment further on.
                            EventLogger.LogMessage(ex, "Error moving rotator while trying to perform derotation step");
                        }
                    }
                    else	// driver is for old style low-res pyxis
                    {
                        EventLogger.LogInfo("Old Pyxis with low resolution detected");
                        try
                        {
                            // This branch picks the direction only from the sign of rate and does
                            // not send the target position worked out above.
                            if (rate > 0.0)
                            { 
                                EventLogger.LogVerbose("Sending special command to move old pyxis positive one step.");
                                SharedResources.RealRotator.MoveAbsolute(-12346);  // special command for single positive step
                            }
                            else
                            {
                                EventLogger.LogVerbose("Sending special command to move old pyxis negative one step.");
                                SharedResources.RealRotator.MoveAbsolute(-12347);  // special command for single negative step
                            }
                        }
                        catch (Exception ex)
                        {
                            EventLogger.LogMessage(ex, "Error moving old Pyxis one step");
                        }
                    }

                    // Waits with no timeout for the move to finish, so the next pass does not find
                    // the rotator moving. The stop flag is not checked here, so StopDerotation's
                    // Join can block until motion ends.
                    while (SharedResources.RealRotator.IsMoving == true)
                    {
                        Thread.Sleep(50);
                    }
                }
            }
            catch (Exception ex)
            {
                // The finally block still runs before the exception leaves the worker thread.
                throw ex;
            }
            finally
            {
                // Runs on every exit: normal loop end, break, early return or exception.
                rotationIsStopped = true;
                stopDerotation = false;
            }
        }   // end of derotationThreadWorker()

        private static double RADIANS(double degrees)
        {
            return degrees * Math.PI / 180.0;
        }


        /// <summary>
        /// The null checks come first, so Connected is never read on a missing driver.
        /// </summary>
        private bool VerifyDriversAreConnected()
        {
            // see if the SharedResources pointers are null or if we just got disconneted
            if (SharedResources.RealTelescope == null || SharedResources.RealTelescope.Connected == false)
            {
                EventLogger.LogInfo("Derotation is waiting - Telescope doesn't exist or isn't connected");
                return false;
            }

            if (SharedResources.RealRotator == null || SharedResources.RealRotator.Connected == false)
            {
                EventLogger.LogInfo("Derotation is waiting - Rotator doesn't exist or isn't connected");
                return false;
            }

            return true;
        }


        /// <summary>
        /// starts the derotation thread worker registers timer
        /// if a derotation is already in progress (thread working)
        /// stops the tracking and will timeout and then start
        /// the derotation
        /// </summary>
        public void StartDerotation()
        {
            // When disabled, the call does nothing, even if a worker is running.
            if (SharedResources.DerotationDisabled)
                return;

            // see if the derotation is in progress
            if (DerotationIsInProgress)
            {
                // StopDerotation joins the worker, whose finally has already set
                // rotationIsStopped, so the nested call starts a fresh thread and does not recurse
                // again.
                StopDerotation();
                StartDerotation();
                return;
            }

            // clear the stop flag
            stopDerotation = false;

            // start derotation worker thread
            ThreadStart ts = new ThreadStart(derotationThreadWorker);
            // A new thread is made for every start; the previous one has already been joined or
            // has finished.
            derotationThread = new Thread(ts);
            derotationThread.Start();
        }

        public void StopDerotation()
        {
            // A stop after the worker has already exited leaves the flag set; StartDerotation
            // clears it before the next run.
            stopDerotation = true;

            // block until thread has actually stopped
            if (derotationThread != null)
                derotationThread.Join();
        }


        public int StepsPerAdjustment
        {
            // Stored as a double but always set from an int, so the cast does not lose a fraction.
            get { return (int)stepsPerAdj; }
            set
            {
                this.stepsPerAdj = value;
                EventLogger.LogInfo("Derotation StepsPerAdjustment property set to " + value.ToString());
            }
        }

        /// <summary>
        /// The last computed rate in deg/sec, signed; it keeps its value after derotation stops.
        /// </summary>
        public double DerotationRate
        {
            get { return rate; }
        }

        public bool DerotationIsInProgress
        {
            get { return !rotationIsStopped; }
        }

        /// <summary>
        /// Static, so every instance reports the same count.
        /// </summary>
        public int MissedSteps
        {
            get { return timeoutCount; }
        }

        internal void ResetMissedStepsCount()
        {
            AltAzDerotationServer2.timeoutCount = 0;
            EventLogger.LogInfo("Timeout Count (Missed Steps Count) reset to 0");
        }

        /// <summary>
        /// Values from the worker's most recent loop pass, read without locking.
        /// </summary>
        public double CurrentAltitude { get { return this.currentAltitude; } }
        public double CurrentAzimuth { get { return this.currentAziumth; } }
    }   // end of AltAzDerotationServer2



}   // end of namespace ASCOM.AltAzDS
