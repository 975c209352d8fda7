using System;
using System.Runtime.InteropServices;

namespace ASCOM.Dorrovan
{
    /// <summary>
    /// The mount's serial port: a command goes out as bytes (after what came in unasked is dropped) and its reply
    /// is read up to a terminator or as a number of bytes. A receive timeout comes out as the serial helper's
    /// COMException (ErrorCode 0x80040402), which the mount's detection and its hand-controller model probe wait for.
    /// </summary>
    internal class Serial : ASCOM.Utilities.Serial
    {
        private const int TimeoutError = unchecked((int)0x80040402);

        internal byte[] Command(byte[] command, byte[] terminator)
        {
            Command(command);
            return Timed(() => ReceiveTerminatedBinary(terminator));
        }

        internal byte[] Command(byte[] command, int count)
        {
            Command(command);
            return Timed(() => ReceiveCountedBinary(count));
        }

        internal void Command(byte[] command)
        {
            ClearBuffers();
            TransmitBinary(command);
        }

        internal new byte ReceiveByte()
        {
            return Timed(() => base.ReceiveByte());
        }

        private static T Timed<T>(Func<T> receive)
        {
            try { return receive(); }
            catch (TimeoutException ex) { throw new COMException(ex.Message, TimeoutError); }
        }
    }
}
