/*
 * Drives the focuser over a serial line. Each command's text is sent and replies are read one
 * carriage-return-terminated line at a time; TransmitCommand skips lines that begin with "$". The
 * synchronous Execute methods send one command, check the reply against the command's success
 * string, and optionally parse an integer or decimal. ExecuteCommandAsync instead runs the command
 * on a worker task, which keeps storing streamed position numbers in Position until a non-numeric
 * line arrives; CancelAsync stops that worker, which then sends the halt command. The volatile
 * CommandExecuting flag is the busy marker shared by these paths: it is set before sending and
 * cleared in finally blocks. Connect opens the port, checks the version reply, and reads and
 * clamps MaxPosition.
 */
namespace ASCOM.SestoSenso.Communications
{
    using System;
    using System.Globalization;
    using System.Linq;
    using System.Text.RegularExpressions;
    using System.Threading;
    using System.Threading.Tasks;
    using ASCOM.SestoSenso.Commands;
    using ASCOM.SestoSenso.Settings;
    using ASCOM.Utilities;

    internal class ComPortDevice : ICommDevice, IDisposable
    {
        /// <summary>
        /// Replies are read up to a carriage return, and callers then trim it off along with other
        /// whitespace.
        /// </summary>
        private static readonly string ResponseTerminator = "\r";

        /// <summary>
        /// ASCOM serial wrapper. The constructor creates it, Connect opens it, and Dispose disposes
        /// it and sets the field to null.
        /// </summary>
        private Serial serial;

        /// <summary>
        /// Sent by Connect; its reply must look like digits, a dot and digits.
        /// </summary>
        private ICommand initCommand;

        /// <summary>
        /// Sent by the async worker when cancellation is requested, to stop the running command.
        /// </summary>
        private ICommand haltCommand;

        /// <summary>
        /// Optional. When null, Connect keeps the MaxPosition read from settings.
        /// </summary>
        private ICommand maxCommand;

        /// <summary>
        /// Holds the continuation rather than the worker itself, so waiting on it also waits until
        /// cts has been cleared.
        /// </summary>
        private Task asyncCommandTask;

        /// <summary>
        /// A new source is created for each async command. The continuation sets the field to null
        /// when the worker ends, which CancelAsync reads as "nothing to cancel".
        /// </summary>
        private CancellationTokenSource cts;

        private TraceLogger logger;

        private static readonly string LogSource = "ComPortDevice";

        /// <summary>
        /// Volatile because spin loops on other threads read it.
        /// </summary>
        private volatile bool commandExecuting;

        private bool disposedValue;

        private ComPortDevice()
        {
        }

        public ComPortDevice(
            DriverSettings settings,
            ICommand initCommand,
            ICommand maxCommand,
            ICommand haltCommand,
            TraceLogger logger)
        {
            // Builds the port but does not open it. Data bits are fixed at 8, and the other line
            // settings come from the driver settings.
            this.serial = new Serial
            {
                PortName = settings.CommunicationSettings.PortName,
                Speed = settings.CommunicationSettings.Speed,
                DataBits = 8,
                Parity = settings.CommunicationSettings.Parity,
                StopBits = settings.CommunicationSettings.StopBits,
                ReceiveTimeout = settings.CommunicationSettings.Timeout
            };

            this.initCommand = initCommand;
            this.maxCommand = maxCommand;
            this.haltCommand = haltCommand;
            this.logger = logger;

            // Starting value only; Connect replaces it with the device maximum when maxCommand is
            // set.
            this.MaxPosition = settings.StepperSettings.MaxPosition;
            this.Log("Constructed");
        }

        private void Log(string message)
        {
            this.logger.LogMessage(LogSource, message);
        }

        public bool CommandExecuting
        {
            get { return this.commandExecuting; }
            private set { this.commandExecuting = value; }
        }

        /// <summary>
        /// Updated only by the async worker from numeric reply lines; the synchronous methods leave
        /// it unchanged.
        /// </summary>
        public int Position { get; private set; }

        /// <summary>
        /// Returns at once. If the token is cancelled before the task starts, the worker never
        /// runs, but the continuation still runs and clears cts.
        /// </summary>
        public void ExecuteCommandAsync(ICommand command)
        {
            this.cts = new CancellationTokenSource();

            this.asyncCommandTask = Task.Factory.StartNew(() =>
            {
                this.ExecuteCommandAsyncWorker(command, this.cts.Token);
            }, this.cts.Token).ContinueWith<CancellationTokenSource>(t => { this.cts = null; return null; });
        }

        private void ExecuteCommandAsyncWorker(ICommand command, CancellationToken ct)
        {
            try
            {
                // Blocks until any other command finishes, then claims the line. The finally block
                // clears the flag even if the exchange throws.
                SpinWait.SpinUntil(() => !this.CommandExecuting);
                this.CommandExecuting = true;
                Log(string.Format("Executing {0} asynchronously.", command.ToString()));
                Log("Sending command text. " + command.GetCommandString());

                // Discards stale input, such as earlier position lines, so the first line read
                // belongs to this command.
                this.serial.ClearBuffers();
                this.serial.Transmit(command.GetCommandString());

                // Each pass reads one line. While the device streams numbers such as "1200" and
                // then "1350", each one becomes Position and the loop continues.
                bool done = false;
                while (!done)
                {
                    var recvd = this.serial.ReceiveTerminated(ResponseTerminator).Trim();
                    Log(string.Format("Received \"{0}\"", recvd));
                    var pos = 0;

                    if (int.TryParse(recvd, NumberStyles.Any, CultureInfo.InvariantCulture, out pos))
                    {
                        Log(string.Format("Parsed position {0}", pos));
                        this.Position = pos;
                    }
                    else 
                    {
                        // Any non-numeric line ends the loop. The exact success string breaks out
                        // as an acknowledgement. A line starting with "$", or any line for a
                        // command without a success string, ends the loop quietly. Anything else
                        // throws.
                        done = true;
                        if (command.HasSuccessString && command.SuccessString.Equals(recvd, StringComparison.Ordinal))
                        {
                            Log("Command acknowledged"); 
                            break;
                        }
                        else if (!recvd.StartsWith("$") && command.HasSuccessString)
                        {
                            // The catch below only logs this, so a caller of ExecuteCommandAsync
                            // never sees it.
                            throw new DriverException(string.Format(
                                "Unexpected data. Got \"{0}\" while waiting for \"{1}\"",
                                recvd,
                                command.SuccessString));
                        }
                    }

                    // Checked after each line that is not an acknowledgement, so a cancel takes
                    // effect once the next line arrives. An acknowledgement breaks out first and
                    // skips the halt.
                    if (ct.IsCancellationRequested)
                    {
                        Log("Cancellation requested.");
                        Thread.Sleep(20);
                        Log("Sending halt command.");
                        // TransmitCommand clears the buffers, sends the halt text and skips "$"
                        // lines, so this reply is the first other line.
                        recvd = this.TransmitCommand(this.haltCommand);
                        Log(string.Format("Received \"{0}\"", recvd));
                        bool cancelDone = false;
                        // Numbers keep updating Position while the focuser stops. The first
                        // non-numeric line ends the wait and is accepted if it is either the halt
                        // acknowledgement or the original command's acknowledgement.
                        while (!cancelDone)
                        {
                            {
                                if (int.TryParse(recvd, NumberStyles.Any, CultureInfo.InvariantCulture, out pos))
                                {
                                    Log(string.Format("Parsed position {0}", pos));
                                    this.Position = pos;
                                }
                                else 
                                {
                                    Log("Cancelled.");
                                    cancelDone = true;
                                    if (this.haltCommand.HasSuccessString && this.haltCommand.SuccessString.Equals(recvd, StringComparison.Ordinal))
                                    {
                                        Log("Halting command acknowledged.");
                                        break;
                                    }
                                    else if (command.HasSuccessString && command.SuccessString.Equals(recvd, StringComparison.Ordinal))
                                    {
                                        Log("GT command acknowledged.");
                                        break;
                                    }
                                    else if (!recvd.StartsWith("$") && this.haltCommand.HasSuccessString)
                                    {
                                        throw new DriverException(string.Format(
                                            "Unexpected data. Got \"{0}\" while waiting for \"{1}\"",
                                            recvd,
                                            this.haltCommand.SuccessString));
                                    }
                                }

                                // Reached only when no break occurred; it reads the line for the
                                // next pass.
                                recvd = this.serial.ReceiveTerminated(ResponseTerminator).Trim();
                                Log(string.Format("Received \"{0}\"", recvd));
                            }
                        }

                        // cancelDone is true whenever the inner loop exits, so a cancel always
                        // ends the outer loop as well.
                        if (cancelDone)
                        {
                            break;
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                // Errors are logged and not rethrown, because nothing reads this task's result.
                Log(ex.Message);
            }
            finally
            {
                this.CommandExecuting = false;
            }
        }

        public void CancelAsync()
        {
            Log("Cancelling async command.");

            try
            {
                // Copied to a local because the continuation may set the field to null on another
                // thread between the check and the Cancel call.
                var local = this.cts;

                if (local != null)
                {
                    local.Cancel();
                    // Waits on the continuation, so once this returns the worker has finished and
                    // released CommandExecuting.
                    this.asyncCommandTask.Wait();
                    this.cts = null;
                    this.asyncCommandTask = null;
                }
            }
            catch (AggregateException ex)
            {
                // Only the first inner exception is reported.
                Log(ex.InnerExceptions[0].Message);
                return;
            }
            catch (Exception ex)
            {
                Log(ex.Message);
            }
        }

        /// <summary>
        /// Sends one command and reads its reply line. A command with a success string must receive
        /// exactly that; otherwise any reply passes. Errors are logged and rethrown.
        /// </summary>
        public void ExecuteCommand(ICommand command)
        {
            Log(string.Format("Executing {0}", command.ToString()));
            try
            {
                SpinWait.SpinUntil(() => !this.CommandExecuting);
                this.CommandExecuting = true;
                string recvd = this.TransmitCommand(command);

                CheckReceived(command, recvd);

                Log("Done");
            }
            catch (Exception ex)
            {
                Log(ex.Message);
                throw;
            }
            finally
            {
                this.CommandExecuting = false;
            }
        }

        /// <summary>
        /// Returns the reply as an integer. When the command's value regex matches, only the
        /// "value" group is parsed; otherwise the whole line is. NumberStyles.Any allows a sign, so
        /// "-5" parses as -5, which is what lets Connect's negative check fire.
        /// </summary>
        public int ExecuteCommandReturnInt(ICommand command)
        {
            Log(string.Format("Executing {0}", command.ToString()));

            int result;
            try
            {
                // Like ExecuteCommand, this waits for a running command before setting
                // the flag, so it cannot overlap an async move.
                SpinWait.SpinUntil(() => !this.CommandExecuting);
                this.CommandExecuting = true;
                var recvd = this.TransmitCommand(command);
                CheckReceived(command, recvd);

                if (command.HasValueRegex)
                {
                    var m = command.ValueRegex.Match(recvd);
                    if (m.Success)
                    {
                        // For GetMaxCommand, "QM;50000!" becomes "50000" here. A reply the regex
                        // does not match is parsed unchanged.
                        recvd = m.Groups["value"].Value;
                    }
                }

                if (!int.TryParse(recvd, NumberStyles.Any, CultureInfo.InvariantCulture, out result))
                {
                    throw new DriverException(string.Format("Can not convert \"{0}\" to integer", recvd));
                }

                Log(string.Format("Result is {0}", result));
            }
            catch (Exception ex)
            {
                Log(ex.Message);
                throw;
            }
            finally
            {
                this.CommandExecuting = false;
            }

            return result;
        }

        /// <summary>
        /// Returns the raw reply line, with trailing whitespace removed, after the success-string
        /// check. Connect uses it to read the init command's version text.
        /// </summary>
        public string ExecuteCommandReturnString(ICommand command)
        {
            Log(string.Format("Executing {0}", command.ToString()));

            string result;
            try
            {
                this.CommandExecuting = true;
                result = this.TransmitCommand(command);
                CheckReceived(command, result);
                Log(string.Format("Result is {0}", result));
            }
            catch (Exception ex)
            {
                Log(ex.Message);
                throw;
            }
            finally
            {
                this.CommandExecuting = false;
            }

            return result;
        }

        /// <summary>
        /// Follows the same flow as ExecuteCommandReturnInt, but parses a decimal from the whole
        /// reply with no regex step. Invariant culture means "21.5" reads as 21.5 whatever the
        /// system locale.
        /// </summary>
        public decimal ExecuteCommandReturnDecimal(ICommand command)
        {
            Log(string.Format("Executing {0}", command.ToString()));

            decimal result;
            try
            {
                SpinWait.SpinUntil(() => !this.CommandExecuting);
                this.CommandExecuting = true;
                string recvd = this.TransmitCommand(command);

                CheckReceived(command, recvd);

                if (!decimal.TryParse(recvd, NumberStyles.Any, CultureInfo.InvariantCulture, out result))
                {
                    throw new DriverException(string.Format("Can not convert \"{0}\" to integer", recvd));
                }

                Log(string.Format("result is {0}", result));
            }
            catch (Exception ex)
            {
                Log(ex.Message);
                throw;
            }
            finally
            {
                this.CommandExecuting = false;
            }

            return result;
        }

        /// <summary>
        /// If the system does not list the port name, this shows a message and returns without
        /// opening the port or throwing, so Connected stays false. Any later failure closes the
        /// port and is rethrown as a DriverException that carries only the original message.
        /// </summary>
        public void Connect()
        {
            try
            {
                Log("Connect called.");

                var ports = System.IO.Ports.SerialPort.GetPortNames();

                if (!ports.Any(x => x == this.serial.PortName))
                {
                    System.Windows.Forms.MessageBox.Show(string.Format("Port {0} does not exist. Please configure the driver.", this.serial.PortName), "SestoSenso", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                    return;
                }


                this.serial.Connected = true;

                // No success string is checked, so the raw text is validated below.
                var version = this.ExecuteCommandReturnString(this.initCommand);

                // Accepts digits, a dot and digits, such as "1.05". Text like "v1.05" or "1.05.2"
                // is rejected and the port is closed.
                var regex = new Regex(@"^\d+\.\d+$");

                if (!regex.IsMatch(version))
                {
                    this.serial.Connected = false;
                    var msg = string.Format("Unknown FW version: \"{0}\"", version);
                    Log(msg);
                    throw new DriverException(msg);
                }



                // When no max command was supplied, MaxPosition keeps the settings value.
                if (this.maxCommand != null)
                {
                    var value = this.ExecuteCommandReturnInt(this.maxCommand);

                    // Out-of-range maxima are reported and then clamped: -10 becomes 0, and
                    // anything above Constants.MaxFocuserRange becomes that limit.
                    if (value < 0)
                    {
                        System.Windows.Forms.MessageBox.Show(string.Format("Focuser maximum position {0} is invalid. Focuser recalibration might be required", value), "Invalid settings", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        value = 0;
                    }
                    else if (value > Constants.MaxFocuserRange)
                    {
                        System.Windows.Forms.MessageBox.Show(string.Format("Focuser maximum position {0} is invalid. Focuser recalibration might be required", value), "Invalid settings", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        value = Constants.MaxFocuserRange;
                    }

                    this.MaxPosition = value;
                }
            }
            catch (Exception ex)
            {
                // Closing here keeps a half-finished connect from leaving the port open. This also
                // rewraps the DriverException thrown for a bad version.
                this.serial.Connected = false;
                throw new DriverException(ex.Message);
            }
        }

        /// <summary>
        /// Closes the port; Dispose additionally cancels any async command first.
        /// </summary>
        public void Disconnect()
        {
            Log("Disconnect");
            this.serial.Connected = false;
        }

        /// <summary>
        /// Reports the port state, so it is false after a failed or skipped Connect.
        /// </summary>
        public bool Connected
        {
            get
            {
                return this.serial.Connected;
            }
        }

        public int MaxPosition { get; set; }

        /// <summary>
        /// Commands without a success string accept any reply. Others need an exact ordinal match,
        /// so "gtok!" fails where "GTok!" is expected.
        /// </summary>
        private static void CheckReceived(ICommand command, string recvd)
        {
            if (command.HasSuccessString && !recvd.Equals(command.SuccessString, StringComparison.Ordinal))
            {
                throw new DriverException(string.Format(
                   "Unexpected data. Got \"{0}\" while waiting for \"{1}\"",
                   recvd,
                   command.SuccessString));
            }
        }

        /// <summary>
        /// Sends one command and returns its first reply line that does not begin with "$"; lines
        /// that do are logged and skipped.
        /// </summary>
        private string TransmitCommand(ICommand command)
        {
            string cmd; 

            cmd = command.GetCommandString();
            Log(string.Format("Sending {0}", cmd));

            string recvd = string.Empty;

            // Clearing first drops leftover lines, such as positions streamed after an earlier
            // move, so they are not taken as this reply.
            this.serial.ClearBuffers();

            this.serial.Transmit(cmd);

            do
            {
                // TrimEnd removes the carriage return and trailing whitespace but keeps leading
                // whitespace, unlike the worker's Trim.
                recvd = this.serial.ReceiveTerminated(ResponseTerminator).TrimEnd();
                Log(string.Format("Received \"{0}\"", recvd));
            }
            while (recvd.StartsWith("$"));
            return recvd;
        }

        #region IDisposable Support
        /// <summary>
        /// Cancels any async command before closing the port, so the worker is not left reading
        /// from a disposed port. A failure while closing is ignored so that disposal still happens,
        /// and disposedValue makes later calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    this.CancelAsync();

                    try
                    {
                        this.serial.Connected = false;
                    }
                    catch
                    {
                    }

                    this.serial.Dispose();
                    this.serial = null;
                }

                disposedValue = true;
            }
        }

        /// <summary>
        /// No finalizer is declared, so only an explicit Dispose call releases the port.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }
        #endregion
    }
}
