/*
 * Runs a background task that polls the focuser temperature every CheckInterval seconds. When the
 * reading moves at least Hysteresis away from a reference value, it sends a Move command scaled by
 * Parameter. Start creates the cancellation source and task, Stop cancels the task and waits for
 * it, and Dispose calls Stop. The worker thread writes Temperature, which is guarded by a lock,
 * and Position, which is volatile, and other threads read them. CheckInterval is captured once per
 * start, while the other compensation values are re-read from the shared settings object on every
 * cycle.
 */
using ASCOM.SestoSenso.Commands;
using ASCOM.SestoSenso.Communications;
using ASCOM.SestoSenso.Settings;
using ASCOM.Utilities;
using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;

namespace ASCOM.SestoSenso.Workers
{
    class TemperatureCompensationWorker : IDisposable
    {
        object tempMonitor = new object();
        ICommDevice device;
        Task workerTask;
        CancellationTokenSource cts;
        decimal temperature;
        /// <summary>
        /// Written only by the worker thread and read through Position from other threads, hence
        /// volatile.
        /// </summary>
        volatile int previousPosition;
        DriverSettings settings;
        TraceLogger logger;
        CommandFactory commandFactory;

        TemperatureCompensationWorker()
        {
        }

        /// <summary>
        /// Holds the latest reading, or 0 before the first one. Reads and writes of decimal are not
        /// atomic in .NET, so the lock keeps a reader from seeing a half-written value.
        /// </summary>
        public decimal Temperature
        {
            get
            {
                decimal tempCopy = 0;
                lock (tempMonitor)
                {
                    tempCopy = temperature;
                }
                return tempCopy;
            }
            private set
            {
                lock (tempMonitor)
                {
                    temperature = value;
                }
            }
        }

        /// <summary>
        /// Holds the position from the first reading or after the last compensation move. The
        /// worker does not refresh it when the focuser is moved by any other path.
        /// </summary>
        public int Position => previousPosition;

        public TemperatureCompensationWorker(ICommDevice device, 
                                             DriverSettings settings, 
                                             TraceLogger logger)
        {
            this.device = device;
            this.settings = settings;
            this.logger = logger;
            this.commandFactory = new CommandFactory();
        }
        
        void Log(string message)
        {
            logger.LogMessage("Temp Compensation", message);
        }

        /// <summary>
        /// workerTask holds the continuation rather than DoWork itself. The continuation runs
        /// whatever the outcome of DoWork and clears cts, so once the work ends, Stop sees null and
        /// does nothing. Waiting on this task does not rethrow errors from DoWork.
        /// </summary>
        public void Start()
        {
            Log("Start called");
            cts = new CancellationTokenSource();
            workerTask = Task.Factory.StartNew(() => DoWork(cts.Token), cts.Token)
                .ContinueWith((t) => cts = null);
            Log("Started");
        }
        
        public void Stop()
        {
            try
            {
                // A local copy is used because the continuation may set the field to null at the
                // same time.
                CancellationTokenSource cts = this.cts;

                if (cts != null && !cts.IsCancellationRequested)
                {
                    Log("Stop called.");
                    cts.Cancel();
                    // Blocks until DoWork notices the token, within roughly 100 ms in its sleep
                    // loops, and the continuation finishes.
                    workerTask.Wait();
                    this.cts = null;
                    workerTask = null;
                }
            }
            catch (AggregateException aex)
            {
                Log(aex.InnerExceptions[0].Message);
            }
            catch (Exception ex)
            {
                Log(ex.Message);
            }
        }

        public bool IsRunning
        {
            get
            {
                // True while the continuation has been created but not yet finished: created,
                // waiting or running.
                return workerTask != null && workerTask.Status != TaskStatus.Canceled && workerTask.Status != TaskStatus.Faulted && workerTask.Status != TaskStatus.RanToCompletion;
            }
        }

        /// <summary>
        /// tempNow is the reference temperature, and it changes only after a move, so small drifts
        /// add up until they pass the hysteresis. Example: with Hysteresis 0.5, Parameter 20 and a
        /// reference of 10.0, a reading of 10.3 causes no move. A reading of 10.6 gives round(0.6 ×
        /// 20) = 12, so the focuser moves to previousPosition + 12, or − 12 when Reverse is set.
        /// </summary>
        void DoWork(CancellationToken token)
        {
            Log("Worker thread started");
            int checkInterval = settings.TemperatureCompensationSettings.CheckInterval;
            try
            {
                var tempNow = GetTemperature();
                Temperature = tempNow;
                previousPosition = GetPosition();
                Log($"First reading: t={tempNow}, pos={previousPosition}");
                Stopwatch sw = new Stopwatch();
                while (true)
                {
                    // Waits in 100 ms slices so that cancellation is seen quickly; the stopwatch
                    // counts only the sleep time. A CheckInterval of 5 gives 5000 ms, about 50
                    // slices.
                    sw.Reset();
                    bool tokenWasCanceled = token.IsCancellationRequested;
                    while (sw.ElapsedMilliseconds < checkInterval * 1000 && !tokenWasCanceled)
                    {
                        sw.Start();
                        Thread.Sleep(100);
                        tokenWasCanceled = token.IsCancellationRequested;
                        sw.Stop();
                    }
                    // Returning ends DoWork normally rather than with a Canceled status.
                    if (tokenWasCanceled) return;

                    var tempNew = GetTemperature();
                    Log($"New reading t={tempNew}");

                    Temperature = tempNew;
                    var tempDiff = Math.Abs(tempNew - tempNow);
                    if (tempDiff >= settings.TemperatureCompensationSettings.Hysteresis)
                    {
                        var posDiff = Convert.ToInt32(Math.Round((tempNew - tempNow) * settings.TemperatureCompensationSettings.Parameter * (settings.TemperatureCompensationSettings.Reverse ? -1 : 1)));
                        var newPos = previousPosition + posDiff;
                        Log($"Threshold exceeded ({tempNow} -> {tempNew}). Moving to {newPos}.");
                        // Clamps the target to MaxPosition. For example, previousPosition 995 plus
                        // 12 with MaxPosition 1000 gives 1000.
                        if (newPos > settings.StepperSettings.MaxPosition) 
                        {
                            newPos = settings.StepperSettings.MaxPosition;
                            Log($"New position is greater than max position. Move limited to {newPos}");
                        }

                        var command = commandFactory.GetCommand(Commands.Commands.Move);
                        command.Parameter = newPos;

                        // The move is started without waiting on its result. After a 100 ms pause,
                        // CommandExecuting is polled until the move ends or cancellation is
                        // requested.
                        device.ExecuteCommandAsync(command);
                        Thread.Sleep(100);

                        tokenWasCanceled = token.IsCancellationRequested;
                        while (device.CommandExecuting && !tokenWasCanceled)
                        {
                            Thread.Sleep(100);
                            tokenWasCanceled = token.IsCancellationRequested;
                        }
                        
                        // The position is read back from the device rather than assumed to be
                        // newPos. After a cancelled move, the next loop pass returns without
                        // sleeping.
                        previousPosition = GetPosition();
                        Log($"Finished moving. New position is {previousPosition}.");
                        // update last temperature
                        tempNow = tempNew;
                    }
                }
            }
            catch (Exception ex)
            {
                // Logs the error and rethrows it, which faults the DoWork task; the continuation
                // still clears cts.
                Log(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// A synchronous position query through the comm device, used for the first reading and
        /// after each move.
        /// </summary>
        int GetPosition()
        {
            return device.ExecuteCommandReturnInt(commandFactory.GetCommand(Commands.Commands.GetPosition));
        }

        decimal GetTemperature()
        {
            return device.ExecuteCommandReturnDecimal(commandFactory.GetCommand(Commands.Commands.Temperature));
        }

        #region IDisposable Support
        /// <summary>
        /// Ensures the cleanup in Dispose(bool) runs only once.
        /// </summary>
        private bool disposedValue = false;

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    Stop();
                }

                disposedValue = true;
            }
        }

        /// <summary>
        /// Disposal stops the worker. No finalizer is declared, so Dispose(false) is never called
        /// here.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }
        #endregion
    }
}
