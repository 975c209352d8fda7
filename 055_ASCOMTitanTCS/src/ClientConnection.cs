/*
 * Carries telescope serial commands over a named-pipe client pool. Open connects the pipe. When
 * the pipe reports authentication, AuthenticatedEvent asks for the chosen serial port, and the
 * ConnectedSERIAL reply sets the SerialConnected flag that Open polls. Each query goes through
 * SendCommandWithResponse, which under a lock writes a numbered packet, registers the wait, polls
 * the pool for the matching reply, then pops it and cuts it at the last delimiter. The Query_
 * methods wrap that path with fixed command strings and convert the token, dividing most results
 * by 3600.
 */
using System;
using System.Globalization;
using System.Threading;

namespace ASCOM.TitanTCS
{
    public class ClientConnection
    {
        /// <summary>
        /// Three states: 0 means the serial attach is still pending, 1 means the server echoed the
        /// requested port, and -1 means refused, closed or pipe dropped. _IsConnected reports true
        /// only when the value is positive.
        /// </summary>
        private int SerialConnected { get; set; }

        private ASCOM.Utilities.Util utilities = new ASCOM.Utilities.Util();

        private ClientPool pipeClient;
        private System.Threading.Timer PollingTimer;

        /// <summary>
        /// Counted in 1 ms sleeps by WaitResponse, so 1000 gives a wait of at least about one
        /// second.
        /// </summary>
        private int ResponseTimeout = 1000;
        /// <summary>
        /// Last sequence number issued; 0 is kept free so that callers can treat it as "not sent".
        /// </summary>
        uint SeqNo;
        /// <summary>
        /// Set in the constructor; it makes the send, wait and pop cycle run one request at a time
        /// per instance.
        /// </summary>
        readonly object lockResponse = null;

        FileLogger fl;

        /// <summary>
        /// The port name sent in the attach request and compared against the server's echo in
        /// DataReceivedEvent.
        /// </summary>
        string comPort = "";

        public ClientConnection(FileLogger fl)
        {
            this.fl = fl;
            fl.WriteLine(LogType.Transaction, "ClientConnection::ClientConnection({0}, {1}, {2}, {3})", comPort, ".", TitanPipe.PipeName(), TitanPipe.AuthCode());

            pipeClient = new ClientPool(fl, ".", TitanPipe.PipeName(), TitanPipe.AuthCode());
            // Handlers are attached before any Connect, so the authentication event can send the
            // serial attach request.
            pipeClient.DataReceived += DataReceivedEvent;
            pipeClient.PipeClosed += PipeClosedEvent;
            pipeClient.Authenticated += AuthenticatedEvent;
            lockResponse = new object();
            comPort = "";
        }

        private UInt32 WriteString(msgType type, string str)
        {
            fl.WriteLine(LogType.Transaction, "ClientConnection::WriteString({0}, {1})", type, str);
            if (pipeClient != null)
            {
                // In the default unchecked context the counter wraps from 4294967295 to 0, and the
                // next check bumps it to 1, so a real packet never carries 0. The number is used
                // up even if the write below fails.
                SeqNo++;
                if (SeqNo == 0)
                {
                    SeqNo = 1;
                }
                if (pipeClient.WriteString(type, SeqNo, str))
                {
                    return SeqNo;
                }
            }
            return 0;
        }

        private void DataReceivedEvent(object sender, PipeEventArgs e)
        {
            fl.WriteLine(LogType.Transaction, "ClientConnection::DataReceivedEvent({0}, {1})", sender, e);

            PacketHdr hdr = e.Hdr;
            string str = e.String;

            // Other packet types are ignored here; command replies are fetched through HasResponse
            // and PopResponse instead.
            if (hdr.Type == msgType.ConnectedSERIAL)
            {
                // Any string other than the requested port sets -1 and closes the pipe, which also
                // ends Open's wait loop early.
                if (str == comPort)
                {
                    SerialConnected = 1;
                }
                else
                {
                    SerialConnected = -1;
                    Close();
                }
            }
        }

        private void PipeClosedEvent(object sender, EventArgs e)
        {
            fl.WriteLine(LogType.Transaction, "ClientConnection::PipeClosedEvent({0}, {1})", sender, e);
            // Setting -1 makes _IsConnected false and lets Open's wait loop end at once.
            SerialConnected = -1;
        }

        private void AuthenticatedEvent(object sender, EventArgs e)
        {
            fl.WriteLine(LogType.Transaction, "ClientConnection::AuthenticatedEvent({0}, {1})", sender, e);
            // A direct cast throws InvalidCastException for a sender of another type; the null
            // check only covers a null sender.
            ClientPipe tmpPipe = (ClientPipe)sender;
            if (tmpPipe == null)
            {
                return;
            }

            // Sent with sequence 0, outside the normal numbering; the answer comes back as
            // ConnectedSERIAL in DataReceivedEvent.
            tmpPipe.WriteString(msgType.ConnectSERIAL, 0, comPort);
        }

        public bool Open(string PortName, int bps)
        {
            fl.Write(LogType.Transaction, "ClientConnection::Open({0}, {1})", PortName, bps);
            // Close resets the timer, the flag and the pipe first. comPort must be set before
            // Connect because AuthenticatedEvent reads it.
            Close();
            comPort = PortName;

            try
            {
                // Reset to 0 so that the loop below waits for a fresh reply and not a stale state.
                SerialConnected = 0;
                pipeClient.Connect();
                // Polls up to 2000 times with 2 ms sleeps, at least about 4 s, until the flag
                // leaves 0. The log line after the loop is written whether or not it timed out;
                // the real outcome is _IsConnected.
                for (Int32 n = 0; n < 2000; n++)
                {
                    if (SerialConnected != 0)
                    {
                        break;
                    }
                    Thread.Sleep(2);
                }

                fl.WriteLine(LogType.Transaction, " => Success!");
            }
            catch (Exception e)
            {
                Close();
                fl.WriteLine(LogType.Transaction, " => Fail! : {0}", e.ToString());
            }

            return _IsConnected;
        }

        public void Close()
        {
            fl.WriteLine(LogType.Transaction, "ClientConnection::Close()");

            if (PollingTimer != null)
            {
                PollingTimer.Dispose();
                PollingTimer = null;
            }
            // Marked -1 before the pipe closes, so pending waits see the link as down.
            SerialConnected = -1;

            if (pipeClient._IsConnected)
            {
                pipeClient.Close();
            }
        }

        public UInt32 SendCommand(msgType type, string outString)
        {
            fl.Write(LogType.Transaction, "ClientConnection::SendCommand({0}, {1})", type, outString);
            try
            {
                // Returns the sequence number only after a successful write. Only then does
                // AddWait register it with the pool, so that HasResponse and PopResponse can find
                // the reply. Any exception closes the connection and yields 0.
                UInt32 seqNo = WriteString(type, outString);
                if (seqNo > 0)
                {
                    fl.WriteLine(LogType.Transaction, " => Success!");
                    pipeClient.AddWait(seqNo, outString);
                    return seqNo;
                }
            }
            catch (Exception e)
            {
                fl.WriteLine(LogType.Transaction, " => Fail! : {0}", e.ToString());
                Close();
            }

            return 0;
        }

        public bool _IsConnected
        {
            get
            {
                // True only if the pipe is connected and the serial attach was confirmed. A
                // pending 0 is logged as an unexpected state.
                bool connected = pipeClient._IsConnected;
                if (connected)
                {
                    if (SerialConnected < 0)
                    {
                        connected = false;
                    }
                    else if (SerialConnected == 0)
                    {
                        connected = false;
                        fl.WriteLine(LogType.Transaction, "ClientConnection::_IsConnected() : SerialConnected ??? => {0}", SerialConnected);
                    }
                }

                fl.WriteLine(LogType.Transaction, "ClientConnection::_IsConnected() => {0}", connected);
                return connected;
            }
        }

        public bool SendCommandWithResponse(string message, ref string sToken, ref string sInput, char delimeter, int minLen)
        {
            fl.Write(LogType.Transaction, "ClientConnection::SendCommandWithResponse({0}, {1}, {2}, {3}, {4})", message, sToken, sInput, delimeter, minLen);
            bool ret = false;
            ElapseTick et = new ElapseTick();

            fl.Write(LogType.Debug, "1 : start ");
            // The lock keeps replies from concurrent callers from being matched to the wrong
            // request. The wait runs only after a nonzero sequence number.
            lock (lockResponse)
            {
                try
                {
                    fl.Write(LogType.Debug, "2 : {0}ms  ", et.ms2);
                    UInt32 seqNo = SendCommand(msgType.SerialStr, message);
                    fl.Write(LogType.Debug, "3 : {0}ms  ", et.ms2);

                    if ((seqNo > 0) && (WaitResponse(seqNo)))
                    {
                        fl.Write(LogType.Debug, "4 : {0}ms  ", et.ms2);
                        ret = GetToken(seqNo, ref sToken, ref sInput, delimeter, minLen);
                        fl.Write(LogType.Debug, "5 : {0}ms  ", et.ms2);
                    }
                }
                catch (Exception e)
                {
                    Close();
                    fl.Write(LogType.Fatal, "ClientConnection::SendCommandWithResponse({0}, {1}, {2}, {3}, {4}) => Fail!", message, sToken, sInput, delimeter, minLen);
                    fl.Write(LogType.Fatal, "  {0}", e.ToString());
                }
            }
            fl.WriteLine(LogType.Transaction, "6 : {0}ms, Tot : {1}ms  ", et.ms2, et.ms);
            return ret;
        }

        private bool WaitResponse(UInt32 SeqNo)
        {
            fl.Write(LogType.Transaction, "ClientConnection::WaitResponse({0})", SeqNo);
            // Skips polling if the link is already down, which saves the full timeout.
            if (!_IsConnected)
            {
                return false;
            }

            for (Int32 n = 0; n < ResponseTimeout; n++)
            {
                if (pipeClient.HasResponse(SeqNo))
                {
                    fl.WriteLine(LogType.Transaction, " => true");
                    return true;
                }
                Thread.Sleep(1);
            }
            fl.WriteLine(LogType.Transaction, " => false");
            return false;
        }

        private bool GetToken(UInt32 SeqNo, ref string sToken, ref string sInput, char delimeter, int minLen)
        {
            fl.Write(LogType.Transaction, "ClientConnection::GetToken({0}, {1}, {2}, {3}, {4})", SeqNo, sToken, sInput, delimeter, minLen);
            // Removes the reply from the pool, so a given sequence number can be read only once.
            sInput = pipeClient.PopResponse(SeqNo);

            fl.WriteLine(LogType.Data, sInput);

            // With delimiter '#' and reply "+12*34:56#", LastIndexOf gives 9 and the token becomes
            // "+12*34:56". pos <= 0 rejects a missing delimiter (-1) as well as a reply that is
            // only the delimiter (0). With '\0', sToken keeps the caller's value.
            if (delimeter > 0)
            {
                int pos = sInput.LastIndexOf(delimeter);
                if (pos <= 0)
                {
                    fl.WriteLine(LogType.Transaction, " => true ({0}, {1}, {2}, {3}, {4})", SeqNo, sToken, sInput, delimeter, minLen);
                    return false;
                }
                sToken = sInput.Substring(0, pos);
            }
            // Guards the parsers against short replies, for example under 5 characters for
            // declination.
            if (sToken.Length < minLen)
            {
                fl.WriteLine(LogType.Transaction, " => false ({0}, {1}, {2}, {3}, {4})", SeqNo, sToken, sInput, delimeter, minLen);
                return false;
            }

            fl.WriteLine(LogType.Transaction, " => true ({0}, {1}, {2}, {3}, {4})", SeqNo, sToken, sInput, delimeter, minLen);
            return true;
        }

        public bool Query_Declination(ref double result)
        {
            ElapseTick et = new ElapseTick();
            bool success = false;
            string sToken = "";
            string sInput = "";
            if (SendCommandWithResponse("#:GD#", ref sToken, ref sInput, '#', 5))
            {
                // result changes only when the helper reports success; otherwise the caller's
                // value survives and false is returned.
                double ts = MyUtil.GetDecVal_DMS(sToken, ref success) / 3600.0;
                if (success)
                {
                    result = ts;
                }
            }
            fl.WriteLine(LogType.Transaction, "ClientConnection::Query_Declination() '{0}' => {1}, {2} ms, result {3}", sInput, utilities.DegreesToDMS(result, ":", ":", ""), et.ms, success.ToString());
            return success;
        }

        public bool Query_RightAscension(ref double result)
        {
            ElapseTick et = new ElapseTick();
            bool success = false;
            string sToken = "";
            string sInput = "";
            if (SendCommandWithResponse("#:GR#", ref sToken, ref sInput, '#', 5))
            {
                double ts = MyUtil.GetRaVal_HMS(sToken, ref success) / 3600.0;
                if (success)
                {
                    result = ts;
                }
            }
            fl.WriteLine(LogType.Transaction, "ClientConnection::Query_RightAscension Get - '{0}' => {1}, {2} ms, result {3}", sInput, utilities.DegreesToDMS(result, ":", ":", ""), et.ms, success.ToString());
            return success;
        }

        public bool Query_Longitude(ref double result)
        {
            ElapseTick et = new ElapseTick();
            bool success = false;
            string sToken = "";
            string sInput = "";
            if (SendCommandWithResponse("#:Gg#", ref sToken, ref sInput, '#', 7))
            {
                // The integer result is divided by 3600.0, so the division is floating-point:
                // 45000 gives 12.5.
                int ts = MyUtil.GetDegreeFromString(sToken, ref success);
                if (success)
                {
                    result = ts / 3600.0;
                }
            }

            fl.WriteLine(LogType.Transaction, "ClientConnection::Query_Longitude() Get - '{0}' => {1}, {2} ms, result {3}", sInput, utilities.DegreesToDMS(result, ":", ":", ""), et.ms, success.ToString());

            return success;
        }

        public bool Query_Latitude(ref double result)
        {
            ElapseTick et = new ElapseTick();
            bool success = false;
            string sToken = "";
            string sInput = "";
            if (SendCommandWithResponse("#:Gt#", ref sToken, ref sInput, '#', 7))
            {
                int ts = MyUtil.GetDegreeFromString(sToken, ref success);
                if (success)
                {
                    result = ts / 3600.0;
                }
                // Unlike the other queries, this one logs only when a reply arrived.
                fl.WriteLine(LogType.Transaction, "ClientConnection::Query_Latitude() Get - '{0}' => {1}, {2} ms, result {3}", sInput, utilities.DegreesToDMS(result, ":", ":", ""), et.ms, success.ToString());
            }
            return success;
        }

        public bool Query_TimeZone(ref double result)
        {
            fl.WriteLine(LogType.Transaction, "ClientConnection::Query_TimeZone()");
            ElapseTick et = new ElapseTick();
            bool success = false;
            string sToken = "";
            string sInput = "";
            if (SendCommandWithResponse("#:GG#", ref sToken, ref sInput, '#', 1))
            {
                // A non-numeric token throws FormatException. That throw lies outside
                // SendCommandWithResponse's try, so it reaches the caller.
                result = Convert.ToDouble(sToken, CultureInfo.InvariantCulture);
                success = true;
                fl.WriteLine(LogType.Transaction, "ClientConnection::Query_TimeZone() Get - '{0}' => {1}, {2} ms, result {3}", sInput, result, et.ms, success.ToString());
            }
            return success;
        }

        public bool Query_String(string command, ref string result)
        {
            fl.WriteLine(LogType.Transaction, "ClientConnection::Query_String()");
            ElapseTick et = new ElapseTick();
            bool success = false;
            string sToken = "";
            string sInput = "";
            // The caller supplies the full command text; the result is the reply up to its last
            // '#', at least one character long.
            if (SendCommandWithResponse(command, ref sToken, ref sInput, '#', 1))
            {
                result = sToken;
                success = true;
                fl.WriteLine(LogType.Transaction, "ClientConnection::Query_String() Get - '{0}' => {1}, {2} ms, result {3}", sInput, result, et.ms, success.ToString());
            }
            return success;
        }
    }
}
