/*
 * Holds one process-wide connection to the device behind static methods that every caller shares.
 * Two flags keep the user's wish to be connected apart from whether the link is really open.
 * SendString reopens a dropped link once while that wish stands, tries a send up to three times,
 * and closes the link after all attempts fail, returning an empty string for any failure. Command
 * helpers wrap text in "!...#" framing. The log helpers append timestamped lines to one file per
 * day and prune old .log files on each write.
 */
using System;
using System.IO;

namespace ASCOM.GarviTia
{
    public static class Helper
    {

        /// <summary>
        /// Created by TryEnsureConnected and set to null whenever the link is closed or fails to
        /// open.
        /// </summary>
        static ASCOM.LocalServer.SharedResources.iSLPConnection _connection;
        
        // Connection state management
        static bool userWantsConnected = false;      // User's intention to be "connected"
        static bool physicallyConnected = false;     // Actual serial/network connection state
        
        // Retry configuration
        private const int maxSendRetries = 3;
        
        // Connection state property - indicates logical connection state
        public static bool ConnStatus
        {
            get { return userWantsConnected && physicallyConnected; }
        }
        
        // Simple connection methods
        public static bool Connect()
        {
            userWantsConnected = true;
            return TryEnsureConnected();
        }
        
        public static void Disconnect()
        {
            // Clearing the intention as well stops SendString from reopening the link on its own.
            userWantsConnected = false;
            physicallyConnected = false;
            if (_connection != null)
            {
                _connection.closeConnection();
                _connection = null;
            }
        }
        
        // Private - ensures physical connection exists
        private static bool TryEnsureConnected()
        {
            // Returns at once if the link is already open. Otherwise a new connection of type
            // Dome.connType is made: type 1 opens Dome.comPort, type 2 opens Dome.ip and
            // Dome.puerto, and any other type stays unconnected, so the object is dropped and
            // false is returned.
            if (physicallyConnected)
                return true;
            
            _connection = ASCOM.LocalServer.SharedResources.connection.generate(Dome.connType);
            bool connected = false;
            
            if (Dome.connType == 1)
            {
                connected = _connection.connectTo(Dome.comPort);
            }
            else if (Dome.connType == 2)
            {
                connected = _connection.connectTo(Dome.ip, Dome.puerto);
            }
            
            physicallyConnected = connected;
            if (!connected)
            {
                _connection = null;
            }
            
            return physicallyConnected;
        }
        
        public static string SendString(string message)
        {
            // Every failure, including not wanting a connection, yields an empty string, which
            // callers cannot tell apart from an empty reply.
            if (!userWantsConnected)
                return "";
            
            if (!physicallyConnected)
                TryEnsureConnected();  // Try once
            
            if (!physicallyConnected)
                return "";  // Connection failed
            
            // Send data with retries
            int attempts = maxSendRetries;
            // attempts-- > 0 runs the body three times (3, 2, 1). A null reply or an exception
            // counts as a failed attempt.
            while (attempts-- > 0)
            {
                try
                {
                    string response = _connection.sendAndRx(message);
                    if (response != null)
                        return response;
                }
                catch { }
            }
            
            // All attempts failed - disconnect
            physicallyConnected = false;
            // userWantsConnected stays set, so the next SendString tries to reconnect.
            if (_connection != null)
            {
                _connection.closeConnection();
                _connection = null;
            }
            return "";
        }

        public static bool IsCommandSupported(string message)
        {
            // False when no connection object exists.
            return _connection != null && _connection.isSupported(message);
        }

        public static string SendRoofCommand(string command)
        {
            return (SendString(CreateRoofCommand(command)));
        }

        public static string SendRoofCommand(string command, string value)
        {
            return (SendString(CreateRoofCommand(command, value)));
        }

        public static string SendGenericCommand(string command, bool raw)
        {
            if (raw == true)
            {
                return (SendString(command));
            }
            else
            {
                // Non-raw commands are framed, so "seletek tversion" becomes "!seletek tversion#".
                return (SendString("!" + command + "#"));
            }
        }

        public static void SendBytes(byte[] buffer) 
        {
            if (_connection != null)
                _connection.sendBytes(buffer);        
        }

        public static string TryOnceToRx(bool tolerateErrors = false) 
        {
            // Returns an empty string when the link is not open, the same value the firmware
            // upload treats as nothing received.
            if (physicallyConnected)
                return _connection.tryOnceToRx(tolerateErrors);
            else 
                return ("");
        }

        private static string CreateRoofCommand(string command)
        {
            return ("!shutter " + command + "#");
        }

        private static string CreateRoofCommand(string command, string value)
        {
            // A null or empty value is left out: ("open", null) gives "!shutter open#", while
            // ("speed", "5") gives "!shutter speed 5#".
            if ((value == "") || (value == null))
            {
                return ("!shutter " + command + "#");
            }
            else
            {
                return ("!shutter " + command + " " + value + "#");
            }
        }

        public static string LogGetFolder()
        {
            string strLogFilePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) +
                                Path.DirectorySeparatorChar + "Alnoria";
            return strLogFilePath;
        }


        public static void LogWrite(string logMessage)
        {
            // Manage file creation
            string strLogFilePath = LogGetFolder();
            // Creates the folder if needed before any file is listed or written.
            Directory.CreateDirectory(@strLogFilePath);

            try
            {
                int limitDays = SLP.limitDays;
                // Each write deletes .log files created more than SLP.limitDays ago. With 7 days,
                // a file created 8 days ago is removed.
                foreach (var fi in Directory.GetFiles(strLogFilePath, "*.log"))
                {
                    if (new FileInfo(fi).CreationTime.Add(TimeSpan.FromDays(limitDays)) < DateTime.Now)
                        File.Delete(fi);
                }

                // The yyyyMMdd prefix gives one file per day, and each call appends one line.
                string strAuxFileName = DateTime.Now.ToString("yyyyMMdd") + SLP.logFileName;
                using (StreamWriter sw = File.AppendText(strLogFilePath + Path.DirectorySeparatorChar + strAuxFileName))
                {
                    Log(logMessage, sw);
                }
            }
            catch (Exception ex)
            {
                // Errors inside the try are printed to the console and swallowed, so the caller
                // continues.
                Console.WriteLine("{0:dd/MM/yyyy HH:mm:ss} Error LogWrite: {1}", DateTime.Now.ToString(), ex.Message);
            }
        }

        public static void Log(string logMessage, TextWriter txtWriter)
        {
            try
            {
                txtWriter.WriteLine("{0:dd/MM/yyyy HH:mm:ss}: {1}", DateTime.Now.ToString(), logMessage);
            }
            catch (Exception ex)
            {
                Console.WriteLine("{0:dd/MM/yyyy HH:mm:ss} Error Log: {1}", DateTime.Now.ToString(), ex.Message);
            }
        }
        
        // Public access to user connection intention
        public static bool UserWantsConnected
        {
            get { return userWantsConnected; }
        }
    }
}
