using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Text;
using System.Threading;
using ASCOM.Utilities;

namespace ASCOM.NiteCrawler
{
    partial class Serial : ASCOM.Utilities.Serial
    {
        /// <summary>
        /// One queued request: the calling thread waits on Event while the transmit thread fills
        /// Reply or Exception.
        /// </summary>
        private class Transaction //this is an object which governs serial transmission
        {
            internal byte[] Command { get; private set; } // hex command data to send
            internal byte[] Reply { get; set; } // response to the command, set by Transmit task in issuing thread
            /// <summary>
            /// When Count is non-zero it takes priority and the terminator is ignored.
            /// </summary>
            internal byte[] Terminator { get; private set; } // non-empty: receive data ending with these bytes
            internal int Count { get; private set; } // non-zero: receive counted data for this long
            internal ManualResetEvent Event { get; private set; } // signals issuing thread that data is set and time to use it
            internal Exception Exception { get; set; } // synchronize any exception from server thread to calling thread
            internal Transaction(byte[] command, int count, byte[] terminator)
            {
                Command = command;
                Terminator = terminator;
                Count = count;
                Event = new ManualResetEvent(false);
                Exception = null;
            }
        }

        /// <summary>
        /// One port instance is shared by all clients; it is replaced after disconnect.
        /// </summary>
        private static Serial serial = new ASCOM.NiteCrawler.Serial();


        // helper methods highlight what is expected from the response
        private static void Command(byte[] command)
        {
            // With no count and no terminator the transmit thread reads nothing back and Reply
            // stays null.
            serial.Command(command, 0, null); // just transmit, asynchronous 
        }

        private byte[] Command(byte[] command, byte[] terminator)
        {
            return Command(command, 0, terminator); // receive terminated binary
        }

        private byte[] Command(byte[] command, int count)
        {
            return Command(command, count, null); // receive counted binary 
        }

        private static string Command(string command, string terminator) // terminated string
        {
            return serial.Command(command, 0, terminator);
        }

        private static string Command(string command, int count) // counted string
        {
            return serial.Command(command, count, null);
        }

        private string Command(string command, int count, string terminator)
        {
            byte[] outBuff = System.Text.Encoding.GetEncoding(1252).GetBytes(command);
            // A null or empty terminator becomes an empty array so the transmit thread reads no
            // reply.
            byte[] termBuff = (string.IsNullOrEmpty(terminator) ? new byte[0] : System.Text.Encoding.GetEncoding(1252).GetBytes(terminator));
            byte[] inBuff = this.Command(outBuff, count, termBuff);
            string result = System.Text.Encoding.GetEncoding(1252).GetString(inBuff);
            return result;
        }

        private byte[] Command(byte[] command, int count, byte[] terminator)  // full byte serial, queue and optionally wait for response
        {
            if (!Connected)
            {
                throw new NotConnectedException(String.Format("base.Connected() is false, attempting to send {0}", BitConverter.ToString(command)));
            }
            // make a work order (Transaction) for the transmit thread
            Transaction t = new Transaction(command, count, terminator);
            transmitQueue.Add(t);
            // The wait is one second longer than the receive timeout so the transmit thread
            // normally reports its own timeout first.
            if (!t.Event.WaitOne(timeoutMs))
            {
                string timeout = string.Format("WaitOne Timeout on command {0}, count {1}, terminator {2}", BitConverter.ToString(command), count, BitConverter.ToString(terminator));
                LogMessage("Serial.Command", timeout);
                throw new TimeoutException(timeout);
            }
            if (t.Exception != null)
            {
                // Rethrowing here moves a failure from the transmit thread to the caller; the
                // original stack trace is replaced.
                throw t.Exception;
            }
            return t.Reply;
        }
    }
}
