/*
 * Runs a background worker that steps a rotator to counter the field rotation of an alt-az
 * telescope. StartDerotation launches the worker thread and StopDerotation signals it through a
 * shared volatile flag and then joins it. Each cycle the worker checks the telescope and rotator
 * state, derives a rotation rate from latitude, azimuth and altitude, and turns that rate and
 * StepSize into a delay. It then waits out the delay while publishing progress and moves the
 * rotator one step in the direction of the rate's sign. Listeners learn of state and progress
 * through events raised asynchronously on pool threads.
 */
using System;
using System.Linq;
using Optec;

namespace ASCOM.AltAzDS
{
    public class AltAzDerotation
    {
        #region Variables
        /// <summary>
        /// Marks when the current cycle began; the wait loop measures elapsed time from it, and
        /// StartTime exposes it.
        /// </summary>
        static DateTime startTime = DateTime.Now;
        /// <summary>
        /// Starts true so no cycle runs until StartDerotation clears it; the worker polls it at the
        /// loop head and during the wait.
        /// </summary>
        private static volatile bool stopDerotationThread = true;
        private static volatile bool derotationInProgress = false;
        /// <summary>
        /// Fraction of the current wait already elapsed, normally between 0 and 1; reset to 0
        /// whenever conditions fail or the worker stops.
        /// </summary>
        private static double progressToNextStep = 0.0;
        /// <summary>
        /// Degrees per rotator step, used as the divisor in GetDelayFromRate; it stays 0 until the
        /// StepSize setter runs.
        /// </summary>
        private static double stepSize = 0.0;
        private static double rotationRate = 0.0;
        private static System.Threading.Thread derotatorThread;
        #endregion

        #region Event Handlers
        /// <summary>
        /// Both events are raised through TriggerAnEvent with a null sender, so handlers run on
        /// pool threads, not on the worker thread.
        /// </summary>
        public static event EventHandler DerotProgressChanged;
        public static event EventHandler DerotatingStateChanged;
        #endregion

        #region Public Functions

        public static void StartDerotation()
        {
            EventLogger.LogInfo("Starting Derotation Thread...");

            // A start request is ignored while a derotation cycle is marked as running or the worker
            // thread is still alive.
            if (derotationInProgress || (derotatorThread != null && derotatorThread.IsAlive))
                return;

            // Cleared before the thread starts so the worker's loop condition already holds when
            // it begins running.
            stopDerotationThread = false;
            var derotatorThreadStart = new System.Threading.ThreadStart(derotateWorker);
            derotatorThread = new System.Threading.Thread(derotatorThreadStart);
            derotatorThread.Start();
        }

        public static void StopDerotation()
        {
            EventLogger.LogInfo("Stopping Derotation Thread");
            // After the flag is set, Join blocks the caller until the worker sees it, either at
            // its loop head or inside the wait loop. A rotator move that is already under way
            // finishes first.
            stopDerotationThread = true;
            if (derotatorThread != null)
                derotatorThread.Join();
            progressToNextStep = 0;
        }
        #endregion

        #region Utility Functions

        /// <summary>
        /// Checks run in a fixed order: telescope, rotator, tracking and slewing, then rotator
        /// motion. Any failure logs the reason, clears the in-progress flag and progress, and
        /// returns false. The caller then raises DerotatingStateChanged.
        /// </summary>
        private static bool checkDerotationConditionsOk()
        {
            if ((SharedResources.RealTelescope == null) || (SharedResources.RealTelescope.Connected == false))
            {
                EventLogger.LogInfo("Derotation is waiting - Telescope doesn't exist or isn't connected");
                derotationInProgress = false;
                progressToNextStep = 0;
                return false;
            }
            if ((SharedResources.RealRotator == null) || (SharedResources.RealRotator.Connected == false))
            {
                EventLogger.LogInfo("Derotation is waiting - Rotator doesn't exist or isn't connected");
                derotationInProgress = false;
                progressToNextStep = 0;
                return false;
            }
            // Uses the tracking and slewing state cached in SharedResources rather than querying
            // the telescope here.
            if (SharedResources.LastTrackingState == false || SharedResources.LastSlewingState == true)
            {
                EventLogger.LogInfo("Derotation is waiting - Telescope is either slewing and/or not tracking");
                derotationInProgress = false;
                progressToNextStep = 0;
                return false;
            }
            if (SharedResources.RealRotator.IsMoving == true)
            {
                EventLogger.LogInfo("Derotation is waiting - Rotator is moving");
                derotationInProgress = false;
                progressToNextStep = 0;
                return false;
            }
            return true;
        }

        private static double RADIANS(double degrees)
        {
            return degrees * Math.PI / 180;
        }
        #endregion

        #region Derotation worker
        private static void derotateWorker()
        {
            try
            {
                EventLogger.LogInfo("Derotation Worker Thread Started");
                
                while (!stopDerotationThread)
                {
                    // While conditions fail, the worker polls every 100 ms and raises
                    // DerotatingStateChanged on each poll.
                    if(!checkDerotationConditionsOk())
                    {
                        TriggerAnEvent(DerotatingStateChanged);
                        System.Threading.Thread.Sleep(100);
                        continue;
                    }

                    derotationInProgress = true;
                    TriggerAnEvent(DerotatingStateChanged);

                    // The clock starts before the rate is computed, so the time spent computing
                    // and logging counts toward the delay.
                    startTime = DateTime.Now;
                    EventLogger.LogInfo("Derotation calculation started @ " + DateTime.Now.ToString());

                    //the constant 0.00417807419... is the Earth's sidereal rotation rate in degrees per second
                    double constantAngle = 0.004178074216476255;

                    EventLogger.LogVerbose("Earth Rotation Rate = " + constantAngle.ToString());

                    EventLogger.LogVerbose("Calculating derotation rate...");
                    EventLogger.LogVerbose("   using Lat: " + SharedResources.LatestLatitude.ToString());
                    EventLogger.LogVerbose("   using Azi: " + SharedResources.LatestAzimuth.ToString());
                    EventLogger.LogVerbose("   using Alt: " + SharedResources.LatestAltitude.ToString());
     
                    // Example: latitude 40, azimuth 0 and altitude 40 give 0.004178 × cos40 × 1 /
                    // cos40 = 0.004178 deg/s. Azimuth 180 flips the sign, and altitudes near 90
                    // make the cosine divisor small and the rate large.
                    rotationRate = constantAngle * Math.Cos(RADIANS(SharedResources.LatestLatitude)) * Math.Cos(RADIANS(SharedResources.LatestAzimuth)) / Math.Cos(RADIANS(SharedResources.LatestAltitude));

                    EventLogger.LogInfo("Calculated Field Rotation Rate = " + rotationRate.ToString());
                    // With stepSize 0.1 and the rate above, the step rate is 0.04178 steps/s, so
                    // the delay is about 23.93 s.
                    double delay = GetDelayFromRate(rotationRate);


                    TimeSpan elapsedTime = (DateTime.Now).Subtract(startTime);
                    EventLogger.LogInfo("Calculated delay to next move: " + delay.ToString() + " seconds. Current pos = "+ SharedResources.RealRotator.Position);

                    // Each pass re-checks conditions and the stop flag and raises
                    // DerotProgressChanged, with no pause between passes.
                    while (elapsedTime.TotalSeconds < delay)
                    {
                        if (!checkDerotationConditionsOk())
                        {
                            TriggerAnEvent(DerotatingStateChanged);
                            // Leaving early falls through to the check further down, which skips
                            // the move and starts a new cycle if conditions still fail.
                            break;
                        }

                        progressToNextStep = elapsedTime.TotalSeconds / delay;

                        // Returning here exits through the finally block, which lets a pending
                        // StopDerotation Join complete.
                        if (stopDerotationThread)
                            return;
                        TriggerAnEvent(DerotProgressChanged);
                        elapsedTime = (DateTime.Now).Subtract(startTime);
                    }
                    EventLogger.LogInfo("Delay finished @ " + DateTime.Now.ToString());

                    bool clockwise;
                    // The sign of the rate picks the direction; a rate of exactly 0 counts as
                    // negative.
                    if (rotationRate > 0)
                        clockwise = true;
                    else
                        clockwise = false;

                    // Conditions are checked again after the wait, so no move is sent if they
                    // changed while waiting.
                    if (!checkDerotationConditionsOk())
                    {
                        EventLogger.LogError("Rotator was unable to perform derotation move.");
                        
                        continue;
                    }

                    // The driver flag selects between sending special absolute-move values and a
                    // relative Move by the rotator's own StepSize.
                    if (SharedResources.DriverIsOriginalPyxis)
                    {
                        EventLogger.LogVerbose("Old Pyxis with low resolution detected");
                        try
                        {
                            if (clockwise)
                            {
                                EventLogger.LogVerbose("Sending special command to move old pyxis positive one step.");
                                // These values are passed to MoveAbsolute as they stand; the log
                                // messages describe each one as a single-step command.
                                SharedResources.RealRotator.MoveAbsolute(-12346);
                            }
                            else
                            {
                                EventLogger.LogVerbose("Sending special command to move old pyxis negative one step.");
                                SharedResources.RealRotator.MoveAbsolute(-12347);
                            }
                        }
                        catch (Exception ex)
                        {
                            EventLogger.LogMessage(ex, "Error moving old Pyxis one step");
                        }
                    }
                    else
                    {
                        // An exception from a move is logged, and the outer loop goes on to the
                        // next cycle.
                        try
                        {
                            if (clockwise)
                            {
                                EventLogger.LogInfo("Requesting positive rotation of size " + SharedResources.RealRotator.StepSize.ToString() + ". Current position = " + SharedResources.RealRotator.Position.ToString());
                                SharedResources.RealRotator.Move(SharedResources.RealRotator.StepSize);
                            }
                            else
                            {
                                EventLogger.LogInfo("Requesting negative rotation of size " + SharedResources.RealRotator.StepSize.ToString() + ". Current position = " + SharedResources.RealRotator.Position.ToString());
                                SharedResources.RealRotator.Move(-1 * SharedResources.RealRotator.StepSize);
                            }
                        }
                        catch (Exception ex)
                        {
                            EventLogger.LogMessage(ex, "Error moving rotator while trying to perform derotation step");
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // An exception that escapes the loop ends the thread; the flag is cleared and the
                // event raised so listeners see that derotation stopped.
                EventLogger.LogMessage(ex, "Derotation thread stopped due to an error");
                derotationInProgress = false;
                TriggerAnEvent(DerotatingStateChanged);
            }
            finally
            {
                // Runs on every exit, whether by stop request, return or error, and resets the
                // shared state.
                progressToNextStep = 0;
                stopDerotationThread = false;
                derotationInProgress = false;
                EventLogger.LogInfo("Exiting Derotation Thread");
            }
        }

        private static double GetDelayFromRate(double Rate_DegPerSec)
        {
            EventLogger.LogVerbose("Calculating Delay based on Rate");
            EventLogger.LogVerbose("  using Rate: " + Rate_DegPerSec.ToString());
            EventLogger.LogVerbose("  and step size: " + AltAzDerotation.stepSize.ToString());

            // If stepSize is 0, StepsPerSec is infinite and the delay becomes 0. If the rate is 0,
            // the delay becomes infinite, so the wait ends only on a condition failure or a stop
            // request.
            double StepsPerSec = Rate_DegPerSec / AltAzDerotation.stepSize;
            EventLogger.LogVerbose("  steps per second: " + StepsPerSec.ToString());
            // Abs makes the delay positive for either direction; the sign is read separately from
            // rotationRate.
            return Math.Abs(1 / StepsPerSec);
        }
        #endregion

        #region Event Functions
        private static void TriggerAnEvent(EventHandler EH)
        {
            // Copying to a local keeps the null check and the invocation on the same delegate
            // instance.
            EventHandler threadSafeEvent = EH;
            if (threadSafeEvent == null)
                return;
            Delegate[] invocationList = threadSafeEvent.GetInvocationList();
            if (invocationList != null)
            {
                for (int index = 0; index < invocationList.Count<Delegate>(); ++index)
                {
                    EventHandler thisDelegate = (EventHandler)invocationList[index];
                    object[] asyncState = new object[0];
                    // Each handler is started on its own with BeginInvoke, so the worker never
                    // waits for listeners.
                    thisDelegate.BeginInvoke(null, EventArgs.Empty, new AsyncCallback(EndAsyncEvent), asyncState);
                }
            }
        }

        /// <summary>
        /// Completion callback for each handler; EndInvoke rethrows any handler exception, which is
        /// caught and written to the console.
        /// </summary>
        private static void EndAsyncEvent(IAsyncResult iar)
        {
            var ar = (System.Runtime.Remoting.Messaging.AsyncResult)iar;
            var invokedMethod = (EventHandler)ar.AsyncDelegate;

            try
            {
                invokedMethod.EndInvoke(iar);
            }
            catch
            {
                Console.WriteLine("An event listener went kaboom!");
            }
        }

        #endregion

        #region Properties
        public static DateTime StartTime
        {
            get { return startTime; }
        }
        public static double ProgressToNextStep
        {
            get { return progressToNextStep; }
        }
        public static double RotationRate
        {
            get { return rotationRate; }
        }
        
        public static bool DerotationInProgress
        {
            get 
            {
                // Reports false whenever no rotator exists, whatever the internal flag holds.
                if(SharedResources.RealRotator == null)
                {
                    return false;
                }
                else
                {
                    return derotationInProgress; 
                }
            }
        }

        public static double StepSize
        {
            get 
            {
                return stepSize;
            }

            // The new value takes effect on the worker's next cycle, because GetDelayFromRate
            // reads stepSize each time it runs.
            set
            {
                stepSize = value;
                EventLogger.LogVerbose("Alt-Az derot step size set to " + value);
            }
        }

        #endregion
    }
}
