/*
 * Serial port wrapper that routes every port read and write through one background thread fed by a
 * queue of Transaction objects. Connecting creates the queue, opens the port and starts the
 * thread. Disconnecting or disposing completes the queue so the thread can end. For each
 * transaction the thread clears the buffers, writes the command, reads a counted or terminated
 * reply, and stores the reply or any exception. It then signals the waiting caller and pauses 100
 * ms. timeoutMs, the caller's wait limit, is kept one second above the receive timeout.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using ASCOM.Utilities;

namespace ASCOM.NiteCrawler
{
    partial class Serial : ASCOM.Utilities.Serial
    {
        private static BlockingCollection<Transaction> transmitQueue;
        private static Thread txTask;

        private Serial()
        {
            // Any caller wait is one second longer than the port's own receive timeout, so a port
            // timeout is reported before the caller gives up.
            timeoutMs = base.ReceiveTimeoutMs + 1000;
        }

        private bool Connected
        {
            get { return base.Connected; }
            set
            {
                // Setting the current state again does nothing, so a repeated connect never starts
                // a second transmit thread.
                if (value == base.Connected) return;
                if (value)
                {
                    LogMessage("Serial.Connect", "Port name {0}, speed {1}, timeout {2}", PortName, Speed, ReceiveTimeoutMs);
                    // The queue must exist before the thread starts, because TransmitTask takes
                    // its own reference to it on entry.
                    transmitQueue = new BlockingCollection<Transaction>();
                    base.Connected = true;
                    txTask = new Thread(TransmitTask);
                    txTask.Name = "TransmitTask";
                    txTask.IsBackground = true;
                    txTask.Start();
                    LogMessage("Serial.Connect", "done");
                }
                else
                {
                    // Completing the queue makes the thread's next Take fail, so the loop exits;
                    // the thread then also clears base.Connected.
                    transmitQueue.CompleteAdding();
                    base.Connected = false;
                }
            }
        }

        private void Dispose()
        {
            if (transmitQueue != null)
            {
                transmitQueue.CompleteAdding();
                if (txTask != null)
                {
                    // Waits up to timeoutMs so a transaction in progress can finish before the
                    // queue is disposed.
                    txTask.Join(timeoutMs);
                    txTask = null;
                }
                transmitQueue.Dispose();
                transmitQueue = null;
            }
            base.Connected = false;
            base.Dispose();
        }

        // timeout values gets thread-safety by being in the marshalling class

        private int ReceiveTimeout
        {
            get { return base.ReceiveTimeout; }
            set
            {
                base.ReceiveTimeout = value;
                // The value is in seconds: ReceiveTimeout = 1 gives timeoutMs = 2000.
                timeoutMs = value * 1000 + 1000;
            }
        }

        private int ReceiveTimeoutMs
        {
            get { return base.ReceiveTimeoutMs; }
            set
            {
                base.ReceiveTimeoutMs = value;
                timeoutMs = value + 1000;
            }
        }

        // marshal all serial port I/O through a transmit thread to avoid multithreading problems in .NET driver

        private void TransmitTask()
        {
            LogMessage("Serial.TransmitTask", "Start");
            // A local copy keeps the loop on this queue even after Dispose sets the static field
            // to null.
            BlockingCollection<Transaction> queue = transmitQueue;
            while (!queue.IsAddingCompleted)
            {
                Transaction tx = null;
                try
                {
                    tx = queue.Take();
                }
                catch (ObjectDisposedException) // thrown when the queue has been disposed
                {
                    break;
                }
                catch (InvalidOperationException) // thrown when CompleteAdding() is called and the queue is empty
                {
                    // The loop condition is then true, so the loop ends.
                    continue;
                }
                try
                {
                    try
                    {
                        // An empty command skips the port, but the finally block still signals its
                        // waiter.
                        if (tx == null || tx.Command.Length == 0)
                        {
                            continue; // check for forced terminate by CompleteAdding()
                        }
                        // Clearing the buffers discards stray bytes, such as a late reply to an
                        // earlier timed-out command.
                        ClearBuffers();
                        TransmitBinary(tx.Command);
                        // A count takes precedence over a terminator. With neither, Reply stays
                        // null and the command is only sent.
                        if (tx.Count > 0)
                        {
                            tx.Reply = ReceiveCountedBinary(tx.Count);
                        }
                        else if (tx.Terminator != null && tx.Terminator.Length > 0)
                        {
                            tx.Reply = ReceiveTerminatedBinary(tx.Terminator);
                        }
                    }
                    catch (Exception ex) // return exception to issuing thread
                    {
                        LogMessage("Serial.TransmitTask", "exception {0}", ex);
                        // The issuing thread rethrows this after its wait returns.
                        tx.Exception = ex;
                    }
                }
                finally
                {
                    tx.Event.Set(); // let the issuing thread collect the reply and process it
                    // The caller resumes right away, while the next transaction starts at least
                    // 100 ms later.
                    Thread.Sleep(100); // let the focuser respond before trying another transaction
                }
            }
            LogMessage("Serial.TransmitTask", "End");
            base.Connected = false;
        }

        private void LogMessage(string caller, string format, params object[] args)
        {
            base.LogMessage(caller, String.Format(format, args));
        }
    }
}
