using System;
using System.Collections.Concurrent;
using AS = System.IO.Ports;
using System.Globalization;
using ASCOM;
using ASCOM.Utilities;

namespace ASCOM.MBox
{
    //
    // This class is used to save state and to provide a shared serial port.  
    //
    public static class SharedResources
    {
        // Object to use as a thread synchronization lock
        private static readonly object lockObject = new object();
        // The shared serial port.
        private static Serial s_sharedSerial = new Serial();        // Shared serial port
        /// <summary>
        /// Use count of drivers holding the link; the port is opened on the first connect and
        /// closed when it drops back to zero.
        /// </summary>
        private static int s_z = 0;
        /// <summary>
        /// Outgoing commands wait here and leave one per timer tick; it is null while no port is
        /// open.
        /// </summary>
        static ConcurrentQueue<string> SerialWrites = null;

        public static int connections
        {
            get { return s_z; }
            set { s_z = value; }
        }

        #region runtime vars
        internal static AS.SerialPort mySerialPort = null;
        public static string comPort = "Com1";
        internal static System.Timers.Timer writeTimer = null;

        
        /// <summary>
        /// Sentinel values reported when no valid reading exists; drivers compare against these
        /// rather than against zero.
        /// </summary>
        public static double invalid_value      = -1000000.0;
        public static double invalid_temperature = -273.15f;
        public static double invalid_dewpoint    = invalid_temperature;
        public static double invalid_pressure    = 0.0f;
        public static double invalid_humidity    = 0.0f;
        public static double invalid_firmware   = 0.0f;

        // sensor 
        public static double SensorTemp = invalid_temperature;
        public static double SensorPress = invalid_pressure;
        public static double SensorDewpoint = invalid_dewpoint;
        public static double SensorHumidity = invalid_humidity;
        public static double SensorHumOffset = invalid_value;
        public static double SensorTempOffset = invalid_value;
        public static double SensorPressOffset = invalid_value;
        public static double SensorFirmware = invalid_firmware;

        public static DateTime LastSensorUpdate = new DateTime();
        public static DateTime LastCalibrationUpdate = new DateTime();

        #endregion

        /// <summary>
        /// Reading tells whether the port is open, not how many drivers use it. Setting true
        /// increments the count and setting false decrements it, so every connect must be paired
        /// with one disconnect.
        /// </summary>
        public static bool Connected
        {
            get
            {
                return (mySerialPort != null && mySerialPort.IsOpen);
            }
            set
            {
                lock (lockObject)
                {
                    if (value)
                    {
                        // The port is opened only for the first user; later users just add to the
                        // count. A failed open throws before the count changes, so it stays at
                        // zero.
                        if (s_z == 0)
                        {//if not connected. Note: only rise max 1 thread in this code region at a time!
                            if (mySerialPort == null || !mySerialPort.IsOpen) // check if open, if not open, open it! else assume this has been done already by other thread!
                            {
                                if (!OpenPort(comPort))
                                {
                                    throw new DriverException("Failed to connect to com port " + comPort);
                                }
                            }
                        }
                        s_z++;
                    }
                    else
                    {// disconnect
                        s_z--;
                        // Closing happens at zero or below, and the count is reset to zero so that
                        // an extra disconnect cannot leave it negative.
                        if (s_z <= 0)
                        {//disconnect 
                            Disconnect();
                            s_z = 0; //double safety
                        }
                    }

                }
            }
        }

        /// <summary>
        /// Releases the port, the queue and the timer. It does not change the use count, so it is
        /// meant to be called from the disconnect path.
        /// </summary>
        public static void Disconnect()
        {
            if (mySerialPort != null)
            {
                mySerialPort.Close();
                // The handler is detached so a disposed port object cannot keep delivering events.
                mySerialPort.DataReceived -= DataReceivedHandler;
                mySerialPort.Dispose();
                mySerialPort = null;
            }
            if (SerialWrites != null)
            {
                SerialWrites = null;
            }
            if (writeTimer != null)
            {
                writeTimer.Stop();
                writeTimer.Dispose();
            }
            GC.Collect();
        }

        /// <summary>
        /// Only names that start with uppercase "COM" are accepted; any other name returns false
        /// without touching the port.
        /// </summary>
        public static bool OpenPort(string port)
        {
            if (port.StartsWith("COM"))
            {
                //create new serial port object
                if (mySerialPort == null)
                {
                    mySerialPort = new qfoc.SerialPort();
                }
                if (SerialWrites == null)
                {
                    SerialWrites = new ConcurrentQueue<string>();
                    // Empties the queue before first use so no stale command is sent to a freshly
                    // opened box.
                    ClearWriteQueue();
                }
                // Fixed link settings of 38400 baud, 8 data bits, no parity, one stop bit and no
                // handshake.
                mySerialPort.BaudRate = 38400; /* MBox baudrate */
                mySerialPort.Parity = System.IO.Ports.Parity.None;     // Set the read/write parity
                mySerialPort.StopBits = System.IO.Ports.StopBits.One; // Set the number of stopbits
                mySerialPort.DataBits = 8; // Set the number of databits
                mySerialPort.Handshake = System.IO.Ports.Handshake.None;// Set the hardware control  
                mySerialPort.PortName = port; // Set the name of the port


                // The handler is attached before Open so that no line received right after opening
                // is missed.
                mySerialPort.DataReceived += new AS.SerialDataReceivedEventHandler(DataReceivedHandler);

                try
                {
                    mySerialPort.Open();             // Very important! :) 
                    // This only queues the request; it is sent on the first timer tick, about a
                    // second after opening.
                    GetCalibrationData();           // request calibration data and save this globally
                }
                catch (Exception e)
                {
                    Console.WriteLine("Failed to connected to MBox on  Port: " + port + "\r\n");
                    // port could not be opened. dont throw exception or the ACP will crash!
                    mySerialPort.Close();
                    // A failure returns false instead of throwing, and the Connected setter turns
                    // that false into a DriverException.
                    return false;
                }
                Console.WriteLine("Successfully connected to MBox on  Port: " + port + "\r\n");


                // The timer is created only after a successful open, so nothing is dequeued while
                // the port is closed.
                writeTimer = new System.Timers.Timer();
                writeTimer.Interval = 1000;

                writeTimer.Elapsed += new System.Timers.ElapsedEventHandler(SerialWriteTimerEvent);
                writeTimer.Start();
                return true;
            }

            return false;
        }

        //Most important function, for reading from the serial port from MBox
        //Rarely causes "sharing violation on path COMx" error => Try catch really needed!
        private static void DataReceivedHandler(object sender, System.IO.Ports.SerialDataReceivedEventArgs e)
        {
            // The handler runs on a serial port thread; ReadLine blocks until a full line arrives.
            AS.SerialPort Sp = (AS.SerialPort)sender;
            
            if ( !Sp.IsOpen )
                return; /* <== */
           
            try
            {
                //no safe way to save last message, since the sender could be on another thread... whatever:
                //just read it right away then. 
                String data = Sp.ReadLine();

                Console.WriteLine("Receiving: " + data + "\r\n");
                ProcessTicket(data);
            }
            catch (Exception ExceptionObj)
            {
                string message = string.Format("Error:\r\n\r\n{0}",
                                                    ExceptionObj.Message);
                Console.WriteLine(ExceptionObj.Message + "\r\n");
            }
        }

        public static bool ProcessTicket(string ticket)
        {

            // Startup banners and identity replies carry no checksum, so they are accepted before
            // the checksum check would reject them.
            if (ticket.Contains("MBox") || ticket.Contains("norvetor")) // startup messages/id requests
            {
                //these messages are dead, just eat them without interpreting them
                return true; // <==
            }

            // A sentence that fails the checksum invalidates every reading and offset, not just
            // the fields it carried.
            if (IsValid(ticket)) // basic checksum test
            {
                int tickPos=0;
                if (ticket.IndexOf("$PXDR") > -1)
                { // sensor reading string
                    LastSensorUpdate = DateTime.Now;
                    // Fields are picked by comma count: the comma before the value opens the token
                    // and the next comma ends it.
                    for (int i = 0; i < ticket.Length; i++)
                    {
                        if (ticket[i] == ',')
                        {
                            tickPos++;
                            switch (tickPos)
                            {
                                // pressure
                                case 2: // start of pressure token, read until next comma
                                    // The dot is replaced with the current culture's decimal
                                    // separator so that TryParse works on comma locales. For
                                    // example, "101325" divided by 100 gives 1013.25.
                                    if (!double.TryParse(ticket.Substring(i + 1, ticket.IndexOf(',', i + 1) - i - 1).Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), out SensorPress))
                                        SensorPress = invalid_pressure;
                                    else
                                    {
                                        // The raw pressure value is divided by 100 before it is
                                        // stored.
                                        SensorPress = SensorPress / 100;
                                    }
                                    break;
                                case 6: // temp
                                    if (!double.TryParse(ticket.Substring(i + 1, ticket.IndexOf(',', i + 1) - i - 1).Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), out SensorTemp))
                                        SensorTemp = invalid_temperature;
                                    break;
                                case 10: // humidity
                                    if (!double.TryParse(ticket.Substring(i + 1, ticket.IndexOf(',', i + 1) - i - 1).Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), out SensorHumidity))
                                        SensorHumidity = invalid_humidity;
                                    break;
                                case 14: // dewpoint
                                    if (!double.TryParse(ticket.Substring(i + 1, ticket.IndexOf(',', i + 1) - i - 1).Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), out SensorDewpoint))
                                        SensorDewpoint = invalid_dewpoint;
                                    break;
                                case 17: // version
                                    // The last field ends at '*' rather than at a comma, because
                                    // the checksum follows it.
                                    if (!double.TryParse(ticket.Substring(i + 1, ticket.IndexOf('*', i + 1) - i - 1).Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), out SensorFirmware))
                                        SensorFirmware = 0;
                                    break;
                            }
                        }
                    }
                }
                else if (ticket.IndexOf("$PCAL") > -1)
                { // calibration data string
                    LastCalibrationUpdate = DateTime.Now;
                    for (int i = 0; i < ticket.Length; i++)
                    {
                        if (ticket[i] == ',')
                        {
                            tickPos++;
                            switch (tickPos)
                            {
                                // pressure
                                case 2: // start of pressure token, read until next comma
                                    // Offsets arrive in tenths; for example "-15" becomes -1.5. If
                                    // parsing fails, the previous value is not restored, and
                                    // TryParse leaves the field at 0.
                                    if (double.TryParse(ticket.Substring(i + 1, ticket.IndexOf(',', i + 1) - i - 1).Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), out SensorPressOffset))
                                        SensorPressOffset = SensorPressOffset / 10;
                                    break;
                                case 4: // temp
                                    if (double.TryParse(ticket.Substring(i + 1, ticket.IndexOf(',', i + 1) - i - 1).Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), out SensorTempOffset))
                                        SensorTempOffset = SensorTempOffset / 10;
                                    break;
                                case 6: // humidity
                                    // The search for '*' starts at the beginning of the sentence,
                                    // which is correct as long as '*' appears only once.
                                    if (double.TryParse(ticket.Substring(i + 1, ticket.IndexOf('*') - i - 1).Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator), out SensorHumOffset))
                                        SensorHumOffset = SensorHumOffset / 10;
                                    break;
                            }
                        }
                    }
                }
                return true; // <===
            }
            Console.WriteLine("Received invalid ticket!\r\n");
            Console.WriteLine(ticket);
            InvalidateTicket();
            return false;
        }

        /// <summary>
        /// The checksum is expected as the text between '*' and the final character, which is
        /// dropped. That final character is the line terminator left by ReadLine, as with a
        /// trailing '\r'.
        /// </summary>
        public static bool IsValid(string sentence)
        {
            int from = sentence.IndexOf("*") + 1;
            int to = sentence.Length - 1;
            if (sentence.Substring(from, to - from) != GetChecksum(sentence)) return false; //Check to see if we have to calculate the checksum
            return true;                                                                  //if so, send back if its valid or not (T/F)
        }

        /// <summary>
        /// XOR of every character strictly between '$' and '*', formatted as two uppercase hex
        /// digits. For example, "$AB*" gives 0x41 XOR 0x42 = 0x03, or "03".
        /// </summary>
        public static string GetChecksum(string sentence)
        {
            int cs = Convert.ToByte(sentence[sentence.IndexOf('$') + 1]); //Start to calucalte the checksum in btw 2 parts (marked by $*)
            for (int i = sentence.IndexOf('$') + 2; i < sentence.IndexOf('*'); i++)  //therefore there's some weird tricks below... 
                cs ^= Convert.ToByte(sentence[i]);       //as characters265 are read one by one, they are encoded and XOR'ed (cs stands for CheckSUM)
            return cs.ToString("X2");                    //and send back to calculate the total checksum in HEX
        }

        //invalidate sensor info on serial closeport. method same as with old sensor
        public static void InvalidateTicket()
        {
            SensorPress = SharedResources.invalid_pressure;
            SensorTemp = SharedResources.invalid_temperature;
            SensorDewpoint = SharedResources.invalid_dewpoint;
            SensorHumidity = SharedResources.invalid_humidity;
            SensorTempOffset = SharedResources.invalid_value;
            SensorPressOffset = SharedResources.invalid_value;
            SensorHumOffset = SharedResources.invalid_value;
            SensorFirmware = SharedResources.invalid_firmware;
                     
        }

        public static void SetTempOffset(double val)
        {
            if (mySerialPort != null)
            {
                //store calibration data
                Console.WriteLine("Updating Temperature Offset" + "\r\n");
                // Offsets are sent in tenths and truncated toward zero; for example 1.57 is sent
                // as 15 and -1.57 as -15.
                Write(":calt," + (int)(val * 10.0) + "*");
            }
        }
        public static void SetPressOffset(double val)
        {
            if (mySerialPort != null)
            {
                //store calibration data
                Console.WriteLine("Updating Temperature Offset" + "\r\n");
                Write(":calp," + (int)(val * 10.0) + "*");
            }
        }

        public static void SetHumidityOffset(double val)
        {
            if (mySerialPort != null)
            {
                //store calibration data
                Console.WriteLine("Updating Temperature Offset" + "\r\n");
                Write(":calh," + (int)(val * 10.0) + "*");
            }
        }

        public static void  GetCalibrationData()
        {
            Console.WriteLine("Getting calibration Data" + "\r\n");
            Write(":calget*");
        }
        
        #region threaded serial IO

  
        /// <summary>
        /// Sends at most one queued command per one-second tick, so a burst of commands goes out
        /// over several seconds.
        /// </summary>
        public static void SerialWriteTimerEvent(object sender, System.Timers.ElapsedEventArgs e)
        {
            if( mySerialPort == null )
                return;/* <==*/
            if (mySerialPort.IsOpen)
            {
                try
                {
                    // Holding the lock keeps the connect and disconnect paths from changing the
                    // port between dequeue and write.
                    lock (lockObject)
                    {
                        string messageOut = "";
                        if(SerialWrites.TryDequeue(out messageOut))
                        {
                            Console.WriteLine("Sending to Serial Port:" + messageOut + "\r\n");
                            mySerialPort.Write(messageOut);
                            mySerialPort.BaseStream.Flush();
                        }  
                    }
                }
                catch (Exception pe)
                {
                    Console.WriteLine("Failed to write to serial port: \r\n");
                    string message = string.Format("Error:\r\n\r\n{0}",
                                                        pe.Message);
                }
            }
            else
            { // port must be closed asynchronously driver(s) might be left without sensor readings... 
                // A port found closed drops pending commands and resets readings, so drivers see
                // invalid values instead of stale ones.
                ClearWriteQueue();
                InvalidateTicket();
                return; /* <==*/
            }
        }

        /// <summary>
        /// Throws if the queue is null, so it must only be called once the queue exists.
        /// </summary>
        public static void ClearWriteQueue()
        {
            string token;
            while (SerialWrites.TryDequeue(out token))
            {
            }
        }

        //for all custom serial traffic
        public static void Write(string str)
        {
            // Throws if no port has been opened yet, because the queue is still null.
            SerialWrites.Enqueue(str);
        }

        #endregion threaded io

    }
}
