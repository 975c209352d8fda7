using System;
using ASCOM.Helper;

namespace ASCOM.MaxMount
{
    //
    // The state shared by every Telescope of the process: the port and the one serial link to the mount.
    // Commands go out as ":XX#"; a string reply ends with '#', which is left off.
    //
    public static class SharedResources
    {
        // Port number (COMn), "" until it is read from the profile or guessed
        public static string mPort = "";
        public static Serial SharedSerial = new Serial();
        // While set, a failed connect or disconnect shows its message; the driver sets it before each attempt
        // and clears it after a failure
        public static bool mShowNextConnectException = true;

        public static void CommandBlind(string command)
        {
            lock (SharedSerial)
            {
                SharedSerial.ClearBuffers();
                SharedSerial.Transmit(command);
            }
        }

        // The mount answers '1' for a command it took, '0' for one it refused
        public static bool CommandBool(string command)
        {
            lock (SharedSerial)
            {
                CommandBlind(command);
                return SharedSerial.ReceiveByte() == (byte)'1';
            }
        }

        public static string CommandString(string command)
        {
            lock (SharedSerial)
            {
                CommandBlind(command);
                return readString();
            }
        }

        // A reply of one character
        public static byte CommandByte(string command)
        {
            lock (SharedSerial)
            {
                CommandBlind(command);
                return SharedSerial.ReceiveByte();
            }
        }

        // The rest of a reply, up to its '#'
        public static string readString()
        {
            return SharedSerial.ReceiveTerminated("#").TrimEnd('#');
        }
    }
}
