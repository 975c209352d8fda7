using System;
using System.Linq;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.Utilities;

namespace ASCOM.PyxisAG
{
    // Hardware interface class
    public class DeviceHardware
    {
        public string m_comPort;
        private bool m_lowPowerMode;
        private ASCOM.Utilities.Serial port;
        private ASCOM.Astrometry.AstroUtils.AstroUtils astroUtilities;
        private float rotatorPosition;
        private float m_targetPosition;
        private bool isMoving = false;

        ////////////////////////////////////////////////////////////////////////////
        // Construction and initialisation
        ////////////////////////////////////////////////////////////////////////////

        // for debugging
        int _count;
        internal int count
        {
            get
            { return _count; }
            set
            { _count = value; }
        }

        // Constructor
        internal DeviceHardware(string comPort, bool lowPowerMode)
        {
            count = 0;
            m_comPort = comPort;
            m_lowPowerMode = lowPowerMode;
            astroUtilities = new ASCOM.Astrometry.AstroUtils.AstroUtils();

            port = new Serial();
            port.PortName = comPort;
            port.Speed = SerialSpeed.ps19200;
            port.DataBits = 8;
            port.Parity = SerialParity.None;
            port.StopBits = SerialStopBits.One;
            port.ReceiveTimeoutMs = 5000;
        }

        // Dispose
        public void Dispose()
        {
            port.Dispose();
            port = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        ////////////////////////////////////////////////////////////////////////////
        // Low-level Serial Port Interface
        ////////////////////////////////////////////////////////////////////////////

        private void doSleep()
        {
            if (m_lowPowerMode)
            {
                port.Transmit("CSLEEP");
            }
        }

        // try reading a response to a wake message
        // catch any exception
        private void tryWake()
        {
            // send wake up message
            port.Transmit("CWAKUP");
            // wait for ! (exclamation point)
            try
            {
                // A timeout after five seconds lands in the catch and is swallowed, so Connect
                // goes on to send the link command regardless.
                port.ReceiveTerminated("!\n\r");
            }
            catch (System.Exception ex)
            {
            }
        }

        // read response to wake message and throw
        // exception if any problems
        private void doWake()
        {
            if (m_lowPowerMode)
            {
                // send wake up message
                port.Transmit("CWAKUP");
                // wait for ! (exclamation point)
                port.ReceiveTerminated("!\n\r");
            }
        }

        // Establish a link with the device
        public void Connect()
        {
            try
            {
                // connect to serial port
                port.Connected = true;

                // The device may already be awake or may not answer, so a missing reply to the
                // wake message is ignored here rather than failing the link.
                tryWake();

                // establish communication
                port.Transmit("CCLINK");
                // wait for exclamation mark
                string buffer = port.ReceiveTerminated("!\n\r");

                // get initial position
                port.Transmit("CGETPA");
                buffer = port.ReceiveTerminated("\n\r");

                // The position reply must be exactly three digits plus the two-character
                // terminator, e.g. "045\n\r"; anything else means the read failed or the device
                // answered out of step.
                if (buffer.Length != 5)
                {
                    throw new ASCOM.DriverException("rotator failed to report current position");
                }

                // chop off  </CR>
                buffer = buffer.Substring(0, 3);
                // store the initial position
                m_targetPosition = rotatorPosition = System.Convert.ToSingle(buffer);

                // Putting the device to sleep straight after linking means every later move must
                // wake it first.
                doSleep();
            }
            catch (ASCOM.DriverException ex)
            {
                throw;
            }
            catch (System.Exception ex)
            {
                // Every other failure is wrapped, so callers only ever see DriverException from
                // Connect.
                throw new ASCOM.DriverException(ex.Message, ex);
            }
        }

        // Disconnect from the device
        public void Disconnect()
        {
            port.Connected = false;
        }

        public bool IsMoving()
        {
            return isMoving;
        }

        // Move the rotator to a new position
        private void doMove(int newpos)
        {
            string buffer;

            buffer = string.Format("CPA{0:D3}", newpos);

            doWake();
            try
            {
                // here we go.
                isMoving = true;

                port.Transmit(buffer);
                // wait for F
                while (port.ReceiveByte() != 'F') { }
            }
            finally
            {
                // Cleared and the device sent back to sleep even when the transmit or the wait
                // throws, so IsMoving never stays stuck true.
                isMoving = false;
                doSleep();
            }
        }

        // round to the nearest whole degree, wrapping 360 back to 0
        private int round(float pos)
        {
            // Adds a half and truncates; callers pass values in [0, 360), so 359.6 rounds to 360
            // and wraps to 0.
            int ipos = (int)(pos + 0.5);
            if (ipos >= 360)
                ipos -= 360;
            return ipos;
        }

        // move to an absolute position
        private void doMoveAbs(float newpos)
        {
            m_targetPosition = newpos;

            int currentPos = round(newpos);
            int oldPos = round(rotatorPosition);
            // Moves that round to the same whole degree send nothing, yet the stored position
            // still takes the exact requested value.
            if (oldPos != currentPos)
            {
                doMove(currentPos);
            }

            // save the actual move position
            rotatorPosition = newpos;
        }

        // move relative to current position
        public void Move(float delta)
        {
            float newpos;
            // only one move at a time
            lock (this)
            {
                // Wraps into [0, 360): at 350 with a delta of 20 the new angle is 10.
                newpos = (float)astroUtilities.Range((rotatorPosition + delta), 0.0, true, 360.0, false);
                doMoveAbs(newpos);
            }
        }

        // move to an absolute position
        public void MoveAbsolute(float Position)
        {
            // Wrapped before taking the lock; the lock only serialises the move itself, including
            // the blocking wait for the device.
            float newpos = (float)astroUtilities.Range(Position, 0.0, true, 360.0, false);

            // one move at a time
            lock (this)
            {
                doMoveAbs(newpos);
            }
        }

        // return the last position we've been told to be at
        public float GetPosition()
        {
            lock (this)
            {
                // Read under the lock, so a caller blocks until any move in progress has finished.
                return rotatorPosition;
            }
        }

        public float GetTargetPosition()
        {
            return m_targetPosition;
        }
    }
}
