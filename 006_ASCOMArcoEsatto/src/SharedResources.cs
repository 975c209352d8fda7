/*
 * Runs all serial traffic and shared state for a focuser and a rotator that share one serial port
 * per side, with isSec choosing the primary or secondary side throughout. Device calls build a
 * star-separated command; CmdSerial nests it into a JSON request under req, SendMessage writes it
 * as one line and reads one reply line under a single lock, and ParseJData upper-cases the reply
 * and reads the same path under RES. ConnectFocuser and ConnectRotator both go through
 * Com_SetConnected, which opens the port only when neither connected flag for that side is set,
 * checks model and firmware, and closes the port on disconnect. Static fields hold the two ports,
 * four connected flags, cached positions and a lazily created trace logger. The other calls need
 * the port open first; with it closed, SendMessage returns the ERR sentinel.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO.Ports;
using System.Runtime.InteropServices;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using Newtonsoft.Json.Linq;

namespace ASCOM.ArcoEsatto
{
    /// <summary>
    /// Every member is static, so the primary and secondary devices share this one set of fields
    /// and the same lock; methods take isSec to choose which port and which flags they act on.
    /// </summary>
    public static class SharedResources
    {
        public static double driverVersion = 3.7;

        public static bool darkMode = false;

        /// <summary>
        /// One lock for both ports, so a request/reply exchange on the primary port and one on the
        /// secondary never overlap.
        /// </summary>
        private static readonly object lockObject = new object();
        private static TraceLogger traceLogger = null;
        /// <summary>
        /// Created on first access with Enabled taken from the trace setting at that moment; a
        /// later change to the setting has no effect until the logger is disposed on disconnect and
        /// the next access builds a fresh one.
        /// </summary>
        public static TraceLogger tl
        {
            get
            {
                if (traceLogger == null)
                {
                    traceLogger = new TraceLogger("", "JALLETIX_Focuser&Rotator");

                    if (LoggingEnabled)
                    {
                        traceLogger.Enabled = true;
                    }
                    else
                    {
                        traceLogger.Enabled = false;
                    }
                    
                }
                return traceLogger;
            }
            
        }
        public static bool LoggingEnabled
        {
            get
            {
                return Properties.Settings.Default.trace;
            }
        }
        /// <summary>
        /// Sentinel reply from SendMessage when the port is closed and from ParseJData when no
        /// value can be read; CmdSerial passes it through and callers compare against it by value.
        /// </summary>
        public static string ERR = "err";
        /// <summary>
        /// Compared with the number IsSwOld builds, where each dot-separated part is a base-100
        /// digit; Com_SetConnected uses MIN_VER_SS3 instead when the model name matches its check.
        /// </summary>
        public static int MIN_VER = 30521; //minimum version of primary fw accepted
        public static int MIN_VER_SS3 = 10000; //minimum version of secondary fw accepted

        #region cache

        /// <summary>
        /// Reply text paired with the Unix-millisecond time it was stored.
        /// </summary>
        private struct CachedMsg
        {
            public long Ts;
            public string Res;
            public CachedMsg(long ts, string res)
            {
                Ts = ts;
                Res = res;
            }

        }
        /// <summary>
        /// Keyed by the full star-separated command; AddMsgToCache overwrites any earlier entry for
        /// the same command.
        /// </summary>
        private static Dictionary<string, CachedMsg> cache = new Dictionary<string, CachedMsg>();
        public static bool DISABLED_CACHE = true;
        private static string NOCACHE = "cache not found";
        public static long CACHE_EXP_MS = 200;


        #endregion

        #region init

        /// <summary>
        /// Splits command strings such as get*MOT1*BKLASH into the path parts that CmdSerial nests
        /// as JSON objects.
        /// </summary>
        public const char SEP = '*';

        /// <summary>
        /// Per-side flags read by Com_SetConnected to tell whether the port is already held by the
        /// other device, and by ConnectRotator to decide whether disconnecting may close the port.
        /// </summary>
        public static bool isRotatorConnected = false;
        public static bool isFocuserConnected = false;

        public static bool isSecondaryRotatorConnected = false;
        public static bool isSecondaryFocuserConnected = false;

        /// <summary>
        /// Created once and never replaced, so every connect on a side reuses the same SerialPort
        /// object.
        /// </summary>
        static readonly SerialPort SharedSerial_primary = new SerialPort();
        static readonly SerialPort SharedSerial_secondary = new SerialPort();
        public static SerialPort PrimarySerial
        {
            get
            {
                return SharedSerial_primary;
            }
        }
        public static SerialPort SecondarySerial
        {
            get
            {
                return SharedSerial_secondary;
            }
        }

        /// <summary>
        /// Last position sent by FocuserMove or read by FocuserGetPosition for each side.
        /// </summary>
        static int FocuserPosition = 0;
        static int SecondaryFocuserPosition = 0;

        /// <summary>
        /// Bounds of the device-side rotator frame in degrees; IsRotInRange checks against them and
        /// the move methods wrap their targets into them.
        /// </summary>
        static int MaxAbsPos = 180;
        static int MinAbsPos = -180;

        /// <summary>
        /// Last angles from Rotator_getPosition, after negative device angles have been shifted up
        /// by 360.
        /// </summary>
        public static float rotatorPosition = 0;
        public static float secondaryRotatorPosition = 0;
        /// <summary>
        /// Targets recorded by the move methods: Rotator_move stores the wrapped device angle,
        /// while Rotator_moveAbs and Rotator_moveMech store the requested angle before conversion.
        /// </summary>
        public static float positionToReach = 0f;
        public static float secondaryPositionToReach = 0f;

        #endregion

        #region cache

        /// <summary>
        /// Rejects null or empty input and any SET or CMD command, so only read requests are
        /// stored. The type is the second star-separated part, e.g. get*MOT1*BKLASH gives GET, so
        /// the command must contain at least one star.
        /// </summary>
        public static void AddMsgToCache(string cmd, string res)
        {
            if (cmd == null)
            {
                tl.LogMessage("cacheLayer/add/ERROR:", "cmd is null!");
                return;
            }
            else if (cmd.Length < 1)
            {
                tl.LogMessage("cacheLayer/add/ERROR:", "cmd len < 1");
                return;
            }
            else if (res == null)
            {
                tl.LogMessage("cacheLayer/add/ERROR:", "res is null!");
                return;
            }
            else if (res.Length < 1)
            {
                tl.LogMessage("cacheLayer/add/ERROR:", "res len < 1");
                return;
            }

            string cmdType = cmd.Split(SEP)[1].ToUpper();
            if (cmdType == "SET" || cmdType == "CMD")
            {
                tl.LogMessage("cacheLayer/add/", "set cmd found, skipping cache");
                return;
            }

            //current time in ms
            CachedMsg cM = new CachedMsg(DateTimeOffset.Now.ToUnixTimeMilliseconds(), res);

            // The indexer assignment replaces an existing entry instead of throwing on a duplicate
            // command.
            cache[cmd] = cM;

        }

        #endregion

        #region serialComm

        /// <summary>
        /// Performs one request/reply exchange: trims the JSON text, writes it as a line and
        /// returns the next received line, trimmed. Returns ERR without writing when the port is
        /// closed; a missing reply surfaces as the port's read-timeout exception, which is not
        /// caught here.
        /// </summary>
        public static string SendMessage(string tmp, string plainCmd, bool enLogging, bool isSec)
        {
            string res = ERR;

            SerialPort port = PrimarySerial;
            if (isSec)
            {
                port = SecondarySerial;
            }

            // Holding the lock across both write and read keeps each reply paired with its own
            // request when several callers share the ports.
            lock (lockObject)
            {

                tmp = tmp.Trim();

                if (enLogging) tl.LogMessage("SendMessage", "sending to serial: " + tmp);

                if (!port.IsOpen)
                {
                    tl.LogMessage("SendMessage", "COM not connected");
                    return ERR;
                }

                // Stale bytes from an earlier or late reply are dropped so that ReadLine returns
                // the answer to this request.
                if (port.BytesToRead > 0)
                {
                    port.DiscardInBuffer();
                }

                // WriteLine appends the CRLF set in InitSerial; ReadLine waits for that same
                // terminator or for the 500 ms read timeout.
                port.WriteLine(tmp);
                res = port.ReadLine();

                res = res.Trim();

                if (enLogging) tl.LogMessage("SendMessage", "received from serial: " + res);

            }

            return res;
        }

        /// <summary>
        /// Opens the side's port under the name from settings. Returns early if the port is already
        /// open, before the name is checked, and throws InvalidValueException when the configured
        /// name is empty.
        /// </summary>
        public static void InitSerial(bool isSec)
        {

            SerialPort port = PrimarySerial;
            string comPort = Properties.Settings.Default.COMport;
            if (isSec)
            {
                port = SecondarySerial;
                comPort = Properties.Settings.Default.COMportSecondary;
            }

            tl.LogMessage("InitSerial", "connecting to com: " + comPort);

            if (port.IsOpen)
            {
                tl.LogMessage("InitSerial", "COM already connected, skipping init");
                return;
            }

            if (comPort.Length < 1)
            {
                throw new InvalidValueException("No COM port provided");
            }

            // 115200 baud, 8 data bits, no parity, one stop bit and no handshake; the 500 ms
            // timeouts bound every SendMessage exchange.
            port.PortName = comPort;
            port.BaudRate = 115200;
            port.Parity = Parity.None;
            port.StopBits = StopBits.One;
            port.DataBits = 8;
            port.Handshake = Handshake.None;
            port.ReadTimeout = 500;
            port.WriteTimeout = 500;
            port.NewLine = "\r\n";

            // Open can throw IOException or UnauthorizedAccessException, which Com_SetConnected
            // turns into SerialPortInUseException.
            port.Open();

        }

        /// <summary>
        /// Closes and disposes the chosen port without touching the connected flags;
        /// Com_SetConnected clears those on disconnect.
        /// </summary>
        public static void De_initSerial(bool isSec)
        {
            SerialPort port = PrimarySerial;
            if (isSec)
            {
                port = SecondarySerial;
            }
            port.Close();
            port.Dispose();

        }

        #endregion

        #region connectCommon
        /// <summary>
        /// The connect path opens the port unless the side already holds it, verifies the device by
        /// reading its model name and firmware version, and copies the device's LED dim state into
        /// the drkmd setting. It sets no connected flag itself; ConnectFocuser and ConnectRotator
        /// do that after their own checks. The disconnect path closes the port, clears both flags
        /// for the side and disposes the trace logger.
        /// </summary>
        public static void Com_SetConnected(bool connect, bool isSec)
        {
            bool isFocConn = isFocuserConnected;
            bool isRotConn = isRotatorConnected;
            if (isSec)
            {
                isFocConn = isSecondaryFocuserConnected;
                isRotConn = isSecondaryRotatorConnected;
            }
            if (connect)
            {
                try
                {
                    if (isSec) tl.LogMessage("ConnectedFun", "try to connect Secondary Focuser");
                    else tl.LogMessage("ConnectedFun", "try to connect Primary Focuser");

                    // Either flag being set means the port was opened earlier for this side, so it
                    // is shared rather than reopened.
                    if (isFocConn || isRotConn)
                    {
                        tl.LogMessage("ConnectedFun", "COM already open, skipping the open");
                    }
                    else
                    {
                        InitSerial(isSec);
                    }

                    // An ERR reply means no answer could be read, so the port is closed before
                    // failing.
                    string mod = CmdSerial("get*MODNAME", isSec, true);
                    if (mod == null || mod == ERR)
                    {
                        De_initSerial(isSec);
                        throw new InvalidValueException("Serial device unknown");
                    }
                    bool primaryIsSens3 = mod.Contains("SENSO3");
                    tl.LogMessage("ConnectedFun", $"{mod} found");


                    // The version reply becomes a number in IsSwOld, e.g. 3.5.21 gives 30521,
                    // which equals MIN_VER and passes.
                    string fw = CmdSerial("get*SWVERS*SWAPP", isSec, true);
                    if (fw == null || fw == ERR)
                    {
                        De_initSerial(isSec);
                        throw new InvalidValueException("Serial device unknown");
                    }

                    //remove dots and convert to int
                    if (primaryIsSens3 ? IsSwOld(fw, MIN_VER_SS3) : IsSwOld(fw, MIN_VER))
                    {
                        ShowWarningPlay("Firmware is not updated! Please upgrade it by using PLAY first, then connect to ASCOM");
                        De_initSerial(isSec);
                        throw new HelperException("Firmware is outdated!");
                    }

                    tl.LogMessage("ConnectedFun", "COM open isOk, fw is UpToDate:" + fw);
                    // Reads the dark-mode state from the device into the drkmd setting; the
                    // setting is not saved here.
                    Properties.Settings.Default.drkmd = Focuser_GetDarkMode(isSec);
                }
                catch (System.IO.IOException ex)
                {
                    // The port stays as it is in this catch and in the next two; each shows a
                    // message box, logs and rethrows as an ASCOM exception type.
                    System.Windows.Forms.MessageBox.Show("JALLETIX ASCOM Focuser: can't open " + SharedSerial_primary.PortName, "because the port may be in an invalid state", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    tl.LogMessage("Serial port not opened", ex.Message);
                    throw new SerialPortInUseException("Serial port is closed");
                }
                catch (System.UnauthorizedAccessException ex)
                {
                    System.Windows.Forms.MessageBox.Show("JALLETIX ASCOM Focuser: can't use " + SharedSerial_primary.PortName, "COM may be already in use", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    tl.LogMessage("Access denied to serial port", ex.Message);
                    throw new SerialPortInUseException("Serial port in use");
                }
                catch (DriverAccessCOMException ex)
                {
                    System.Windows.Forms.MessageBox.Show("JALLETIX ASCOM Focuser: ASCOM driver exception: " + ex.Message, "please check your ASCOM platform version and diagnostics", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    throw new HelperException("ASCOM driver Access COM Exception");
                }
                catch (COMException ex)
                {
                    System.Windows.Forms.MessageBox.Show("JALLETIX ASCOM Focuser: Serial port read timeout for port " + SharedSerial_primary.PortName, "Please check your device", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    tl.LogMessage("Serial port read timeout", ex.Message);
                    throw new InvalidValueException("serial device unknown");
                }
                catch (Exception ex)
                {
                    // Any failure not matched above is shown in full, the port is closed and the
                    // error is rethrown as HelperException.
                    System.Windows.Forms.MessageBox.Show($"JALLETIX ASCOM Focuser error connection: {ex}", "Please check your device", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    tl.LogMessage("Serial port error", ex.Message);
                    De_initSerial(isSec);
                    throw new HelperException("ex:" + ex.Message);
                }

            }
            else
            {
                // Closes the port even while the other device on this side is connected;
                // ConnectRotator calls this only when the focuser is not connected, ConnectFocuser
                // calls it unconditionally.
                De_initSerial(isSec);
                if (isSec)
                {
                    isSecondaryFocuserConnected = false;
                    isSecondaryRotatorConnected = false;
                }
                else
                {
                    isFocuserConnected = false;
                    isRotatorConnected = false;
                }
                // The logger is disposed and dropped; the next use of tl builds a new one with the
                // current trace setting.
                traceLogger.Enabled = false;
                traceLogger.Dispose();
                traceLogger = null;
            }

        }

        /// <summary>
        /// Strips the marker strings, upper-cases the whole reply and reads the token at keyPath,
        /// so every key and value returned is upper-case. A leading REQ segment becomes RES, so the
        /// path used to build a request finds the matching reply: req.get.MOT1.BKLASH reads
        /// RES.GET.MOT1.BKLASH. Empty input, bad JSON or a missing token give ERR; an object token
        /// comes back as its JSON text.
        /// </summary>
        public static string ParseJData(string json, string keyPath)
        {
            if (json.Length < 1)
            {
                tl.LogMessage("parseJData/error", "received invalid json");
                return ERR;
            }
            if (keyPath.Length < 1)
            {
                tl.LogMessage("parseJData/error", "received invalid keyPath");
                return ERR;
            }
            keyPath = keyPath.ToUpper();

            json = json.Replace("#GS!", "");
            json = json.Replace("#GR!", "");
            json = json.Replace("#GW!", "");

            string upperJson = json.ToUpper();

            if (json.Length < 0)
            {
                tl.LogMessage("parseJData/error", "received invalid json");
                return ERR;
            }

            //replace REQ to RES
            if (keyPath.Split('.')[0] == "REQ")
            {
                keyPath = keyPath.Replace("REQ", "RES");
            }
            string result = ERR;
            try
            {
                // A missing token makes SelectToken return null, so the ToString call throws, the
                // catch logs it and result stays ERR.
                result = JObject.Parse(upperJson).SelectToken(keyPath).ToString();
            }
            catch (Exception ex)
            {
                DateTime now = DateTime.Now;

                tl.LogMessage($"parseJData/error/_{now}_", $"Err parsing json, offended strings:");
                tl.LogMessage($"parseJData/error/_{now}_", $"keyPath {keyPath}");
                tl.LogMessage($"parseJData/error/_{now}_", $"resJson {upperJson}");
                tl.LogMessage($"parseJData/error/_{now}_", $"ex: {ex}");
            }

            if (result.Length > 0)
            {
                return result;
            }
            else
            {
                tl.LogMessage("parseJData/error/", "Err parsing json, data is null");
                return ERR;
            }
        }
        /// <summary>
        /// Turns a star-separated command into nested JSON under req: the parts before the last two
        /// each become an object level, the second-to-last becomes a key and the last its value,
        /// shaped by the verb. get*MOT1*BKLASH sends {"req":{"get":{"MOT1":{"BKLASH":""}}}};
        /// get*MODNAME sends {"req":{"get":{"MODNAME":""}}}. An empty command returns an empty
        /// string without sending.
        /// </summary>
        public static string CmdSerial(string cmd, bool isSec, bool returnParsedData = false, bool enLogging = false)
        {

            string res = ERR;
            if (cmd.Length < 1) return "";
            // The req prefix puts the verb (get, set or cmd) at index 1, which the switch below
            // tests case-sensitively.
            cmd = "req" + SEP + cmd;

            string[] splittedKeyPath = cmd.Split(SEP);
            int numOfKeys = splittedKeyPath.Length;
            JObject msg = new JObject();
            string onlyKeyPath = "";

            //for - keypath and msg body building
            for (int i = 0; i < numOfKeys; i++)
            {
                string currentKey = "";
                // Parts from the third onward are upper-cased; req and the verb keep their case.
                if (i > 1)
                {
                    currentKey = splittedKeyPath[i].ToUpper();
                }
                else
                {
                    currentKey = splittedKeyPath[i];
                }

                //req (first)
                if (i == 0)
                {
                    // The root object; onlyKeyPath tracks the dotted path to the node under which
                    // the next part is added.
                    msg.Add(currentKey, new JObject());
                    onlyKeyPath += splittedKeyPath[i];
                }

                //req-get/set-cam-func
                else if (i > 0 && i < (numOfKeys - 2))
                {
                    // Each middle part adds an empty object one level deeper, located again by its
                    // path on the next pass.
                    JObject currNode = msg.SelectToken("$." + onlyKeyPath) as JObject;
                    currNode.Add(currentKey, new JObject());
                    onlyKeyPath = onlyKeyPath + '.' + currentKey;
                }
                //func-param
                else if (i == (numOfKeys - 2))
                {

                    // The last two parts are consumed together: ++i takes the value, so the loop
                    // ends after this pass.
                    JObject currNode = msg.SelectToken("$." + onlyKeyPath) as JObject;

                    string param = splittedKeyPath[++i];
                    // Commas are read as decimal points, so numbers formatted in a comma culture
                    // still parse, e.g. 12,5 gives 12.5.
                    bool isDouble = double.TryParse(param.Replace(',', '.'), NumberStyles.Any, CultureInfo.InvariantCulture, out double valueDouble);
                    bool isMot1 = splittedKeyPath[2].ToString() == "MOT1";
                    onlyKeyPath = onlyKeyPath + '.' + currentKey.ToUpper();
                    // After the increment i is at least 2, so the value is always appended to the
                    // path.
                    if (i > 1)
                    {
                        onlyKeyPath = onlyKeyPath + '.' + param.ToUpper();
                    }

                    switch (splittedKeyPath[1])
                    {
                        case "get":
                            // DEG, ARCSEC or deg become a plain upper-case string value; any other
                            // parameter becomes an object holding that key with an empty string.
                            if ((param == "DEG") || (param == "ARCSEC") || (param == "deg"))
                            {
                                currNode.Add(currentKey, param.ToUpper());
                            }
                            else
                            {
                                currNode.Add(currentKey, new JObject(new JProperty(param, "")));
                            }
                            break;
                        case "set":
                            // For set, numbers are truncated to int, so 12.7 is sent as 12; other
                            // text goes as a string.
                            if (isDouble)
                            {
                                currNode.Add(currentKey, (int)valueDouble);

                            }
                            else
                            {
                                currNode.Add(currentKey, param);
                            }
                            break;
                        case "cmd":
                            // With MOT1 or MOT2 as the key, the value names a motor command:
                            // cmd*MOT1*MOT_STOP sends {"MOT1":{"MOT_STOP":""}} under req.cmd.
                            if (currentKey == "MOT1" || currentKey == "MOT2")
                            {
                                currNode.Add(currentKey, new JObject(new JProperty(param, "")));
                            }
                            else if (isDouble)
                            {
                                // MOT1 values, used by the focuser methods, go as int; others keep
                                // their fraction, so cmd*MOT2*MOVE_ABS*DEG*12,5 sends DEG: 12.5.
                                if (isMot1)
                                {
                                    currNode.Add(currentKey, (int)valueDouble);
                                }
                                else
                                {
                                    currNode.Add(currentKey, valueDouble);
                                }
                            }
                            else
                            {
                                currNode.Add(currentKey, param);
                            }

                            break;

                        default:
                            break;
                    }  //set get or cmd
                }
            }

            // Compact formatting keeps the request free of line breaks before the terminator that
            // WriteLine adds.
            res = SendMessage(msg.ToString(Newtonsoft.Json.Formatting.None), cmd, enLogging, isSec);

            // An ERR reply is returned unparsed; without returnParsedData the caller gets the raw
            // reply JSON.
            if (returnParsedData && res != ERR)
            {
                res = ParseJData(res, onlyKeyPath);
            }
            return res;
        }

        /// <summary>
        /// Shows the warning and, once it is dismissed with OK, opens the download page in the
        /// default browser. Returns false when that launch fails with the one Win32 error code
        /// tested below or with any other exception; other Win32Exception codes are swallowed and
        /// leave the result true.
        /// </summary>
        public static bool ShowWarningPlay(string text)
        {
            bool isBrowserOk = true;
            if (System.Windows.Forms.MessageBox.Show($"{text}", "Warning", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning) == System.Windows.Forms.DialogResult.OK)
            {
                try
                {
                    System.Diagnostics.Process.Start("https://www.pellevo.example/info/downloads.html");
                }
                catch (System.ComponentModel.Win32Exception noBrowser)
                {
                    if (noBrowser.ErrorCode == -2147467259)
                    {
                        tl.LogMessage("VerifyFocuser/openBrowser", noBrowser.Message);
                        isBrowserOk = false;
                    }
                }
                catch (System.Exception other)
                {
                    tl.LogMessage("VerifyFocuser/openBrowser", other.Message);
                    isBrowserOk = false;
                }
            }
            return isBrowserOk;
        }
        #endregion

        #region Focuser Common 

        /// <summary>
        /// Log prefix for the focuser on the chosen side.
        /// </summary>
        public static string foc(bool isSec)
        {
            if (isSec)
            {
                return "Focuser2";
            }
            return "Focuser";
        }

        /// <summary>
        /// Dark mode means the LEDs report OFF; any other non-empty reply, ERR included, gives
        /// false, and an empty reply also falls back to false.
        /// </summary>
        public static bool Focuser_GetDarkMode(bool isSec)
        {
            bool value;
            string res = CmdSerial("get*DIMLEDS", isSec, true);
            tl.LogMessage(foc(isSec) + "/IsDarkMode-get", "res: " + res);
            if (res.Length > 0)
            {
                value = res.ToUpper() == "OFF";
                tl.LogMessage(foc(isSec) + "/IsDarkMode-get", $"read value: {value}");
            }
            else
            {
                tl.LogMessage(foc(isSec) + "/IsDarkMode-get/Error", "received bad raw value: " + res + ", forcing to FALSE!");
                value = false;
            }
            return value;
        }

        public static void Focuser_SetDarkMode(bool enDrkMode, bool isSec)
        {
            // Enabling dark mode sends off to the LEDs, the inverse of the reading in
            // Focuser_GetDarkMode.
            string strEnDrkMode = enDrkMode ? "off" : "on";
            string res = CmdSerial("cmd*DIMLEDS*" + strEnDrkMode, isSec);
            tl.LogMessage(foc(isSec) + "/IsDarkMode-set", "sending--> " + strEnDrkMode);
        }

        public static double Focuser_GetBackLash(bool isSec)
        {
            // double.Parse throws FormatException when the reply is ERR or not numeric.
            double value = double.Parse(CmdSerial("get*MOT1*BKLASH", isSec, true));
            tl.LogMessage("Driver/get-backLash", value.ToString() + " step");
            return value;
        }

        public static void Focuser_SetBackLash(double bklash, bool isSec)
        {
            tl.LogMessage("Driver/set-backLash", bklash.ToString() + " step");
            // Formatted with the current culture; CmdSerial accepts a comma decimal and truncates
            // the value to int for set.
            CmdSerial($"set*MOT1*BKLASH*{bklash}", isSec);
        }

        /// <summary>
        /// Counts as calibrated unless the LED blink status contains calrestart_, so an ERR reply
        /// also counts as calibrated.
        /// </summary>
        public static bool IsFocuCalib(bool isSec)
        {
            bool value;
            string test = CmdSerial("get*LEDBLINKSTATUS", isSec, true);
            test = test.ToLower();
            if (test.Contains("calrestart_"))
            {
                value = false;
            }
            else
            {
                value = true;
            }
            tl.LogMessage("IsFocuCalib", "?--> " + value.ToString());
            return value;
        }

        /// <summary>
        /// Treats each dot-separated part as a base-100 digit, right-most lowest, after padding to
        /// three parts with zeros at the end: 3.5 becomes 3.5.0, giving 30500. Returns true when
        /// the number is below min. Values strictly between 10900 and 10999 return false without
        /// logging, e.g. 1.9.50 gives 10950. A non-numeric part makes int.Parse throw.
        /// </summary>
        public static bool IsSwOld(string test, int min)
        {
            bool value;

            string[] nums = test.Split('.');
            int newSwVer;

            //if size < 3, put the missing as 0. ex 1.5.30415 ---> 1.5(. 0).30415
            int givenParts = nums.Length;
            if (givenParts < 3)
            {
                Array.Resize(ref nums, 3);
            }
            for (int i = givenParts; i < 3; i++)
            {
                nums[i] = "0";
            }

            //reverse the array order, to convert the right most element from 10^0 to 10^2 ----> 
            Array.Reverse(nums);

            //do the conversion
            newSwVer = 0;
            for (int i = 0; i < nums.Length; i++)
            {
                // After the reverse, index 0 weighs 1, index 1 weighs 100 and index 2 weighs
                // 10000; Math.Pow's double is converted back to int for each part.
                newSwVer += int.Parse(nums[i]) * Convert.ToInt32(Math.Pow(100, i));
            }

            if (newSwVer > 10900 && newSwVer < 10999)
            {
                Console.WriteLine("special case, this is a prototype fw, skipping auto update");
                return false;
            }

            if (newSwVer < min)
            {
                value = true;
            }
            else
            {
                value = false;
            }

            tl.LogMessage("Focuser fw v.", newSwVer.ToString());
            tl.LogMessage("Is Focuser Updated", "?--> "+ (!value).ToString());
            return value;
        }

        /// <summary>
        /// Connects through Com_SetConnected, then sets the side's focuser flag only if the device
        /// reports calibration; otherwise it warns, closes the port and throws. Disconnecting goes
        /// through Com_SetConnected, which also clears the rotator flag for that side.
        /// </summary>
        public static void ConnectFocuser(bool value, bool isSec)
        {
            string foc = "Focuser";
            if (isSec)
            {
                foc = "SecondaryFocuser";
            }
            if (value)
            {
                tl.LogMessage(foc + "/Connected-set", "connecting entire COM");
                Com_SetConnected(true, isSec);

                if (IsFocuCalib(isSec))
                {
                    if (isSec) isSecondaryFocuserConnected = true;
                    else isFocuserConnected = true;
                }
                else
                {
                    ShowWarningPlay("Focuser need calibration! Please use PLAY or Virtual HandPad");
                    De_initSerial(isSec);
                    throw new HelperException("Focuser need calibration!");

                }

            }
            else
            {
                Com_SetConnected(false, isSec);
                tl.LogMessage(foc + "/Connected-set", "disconnecting entire COM");
            }
        }

        /// <summary>
        /// Reports whether the port is open, so it is true while only the rotator on that side
        /// holds the port.
        /// </summary>
        public static bool Focuser_GetConnected(bool isSec)
        {
            if (isSec) return Convert.ToBoolean(SecondarySerial.IsOpen);
            else return Convert.ToBoolean(PrimarySerial.IsOpen);
        }

        public static void HaltFocuser(bool isSec)
        {
            CmdSerial("cmd*MOT1*MOT_STOP", isSec);
        }

        /// <summary>
        /// Any status other than STOP, ERR included, counts as moving.
        /// </summary>
        public static bool IsFocuserMoving(bool isSec)
        {
            bool value;
            string motorStatus = CmdSerial("get*MOT1*STATUS*MST", isSec, true);
            tl.LogMessage(foc(isSec) + "/IsMoving Get", "motorStatus-" + motorStatus);
            if(motorStatus.ToUpper() != "STOP")
            {
                value = true;
            }
            else
            {
                value = false;
            }
            tl.LogMessage(foc(isSec) + "/IsMoving Get", $"is focuser moving? --> {value}");
            return value;
        }

        public static int FocuserMaxIncrement(bool isSec)
        {
            // int.Parse throws if the reply is ERR or not an integer.
            int value = int.Parse(CmdSerial("get*MOT1*CAL_MAXPOS", isSec, true));
            tl.LogMessage(foc(isSec) + "/MaxIncrement Get", value.ToString());
            return value;
        }

        /// <summary>
        /// Queries the device again rather than reusing a stored value.
        /// </summary>
        public static int FocuserMaxStep(bool isSec)
        {
            int value = FocuserMaxIncrement(isSec);
            tl.LogMessage(foc(isSec) + "/MaxStep Get", "Same as MaxIncrement: " + value.ToString());
            return value;
        }

        /// <summary>
        /// Sends the goto without waiting for the move and stores NewPos as the side's last
        /// position.
        /// </summary>
        public static void FocuserMove(int NewPos, bool isSec)
        {
            CmdSerial($"cmd*MOT1*GOTO*{NewPos}", isSec);

            if (isSec) SecondaryFocuserPosition = NewPos;
            else FocuserPosition = NewPos;
        }

        /// <summary>
        /// Refreshes the stored position from the device's absolute step count; a non-integer reply
        /// makes int.Parse throw.
        /// </summary>
        public static int FocuserGetPosition(bool isSec)
        {

            int value = int.Parse(CmdSerial("get*MOT1*ABS_POS_STEP", isSec, true));
            tl.LogMessage(foc(isSec) + "/Position-get", value.ToString());

            if (isSec) SecondaryFocuserPosition = value;
            else FocuserPosition = value;

            return value;
        }

        /// <summary>
        /// The model reply is already upper-case from ParseJData; unknown models, ERR included,
        /// give 0. The float constant widens to double on return, so it can show extra digits.
        /// </summary>
        public static double FocuserStepSize(bool isSec)
        {
            string model = CmdSerial("get*modname", isSec, true);
            model = model.ToUpper();

            float value;

            switch (model)
            {
                case "ESATTO2":
                    value = 0.03417f;
                    break;

                case "ESATTO3":
                    value = 0.03417f;
                    break;

                case "ESATTO35LP":
                    value = 0.010547f;
                    break;

                case "ESATTO4":
                    value = 0.03417f;
                    break;

                case "SESTOSENSO2":
                    value = 0.07f;
                    break;


                default:
                    value = 0f;
                    break;

            }
            tl.LogMessage(foc(isSec) + "/StepSize Get", value.ToString());
            return value;

        }

        /// <summary>
        /// Three cases throw PropertyNotImplementedException: an NC reply, a reply that does not
        /// parse as a number (ERR included), and a value below -120.
        /// </summary>
        public static double FocuserGetExtTemperature(bool isSec)
        {
            double value;
            string rawData = CmdSerial("get*EXT_T", isSec, true);
            if (rawData == "NC")
            {
                tl.LogMessage(foc(isSec) + "/Temperature Get", "probe not connected (" + rawData.ToString() + ")");
                throw new PropertyNotImplementedException("Focuser/Temperature  probe not connected");
            }

            if (!double.TryParse(rawData, NumberStyles.Any, CultureInfo.InvariantCulture, out value))
            {
                tl.LogMessage(foc(isSec) + "/Temperature Get", "probe not connected (" + rawData.ToString() + ")");
                throw new PropertyNotImplementedException("Focuser/Temperature  probe not connected");
            }


            if (value < -120)
            {
                tl.LogMessage(foc(isSec) + "/Temperature Get", "probe not connected (" + rawData.ToString() + ")");
                throw new PropertyNotImplementedException("Focuser/Temperature  probe not connected");
            }

            tl.LogMessage(foc(isSec) + "/Temperature Get", value.ToString());
            return value;
        }

        /// <summary>
        /// The TCOMP reply is an object, so ParseJData returns it as upper-cased JSON text, which
        /// is parsed again here. Compensation counts as available unless all three coefficients are
        /// exactly 0.
        /// </summary>
        public static bool IsTempCompAvaiable(bool isSec)
        {
            JObject TComp_res;
            string raw = CmdSerial("get*TCOMP", isSec, true);
            TComp_res = JObject.Parse(raw);
            float CAL_K0 = float.Parse(TComp_res.SelectToken("CAL_K0").ToString());
            float CAL_K1 = float.Parse(TComp_res.SelectToken("CAL_K1").ToString());
            float CAL_K2 = float.Parse(TComp_res.SelectToken("CAL_K2").ToString());
            if (CAL_K0 == 0f && CAL_K1 == 0f && CAL_K2 == 0f)
            {
                return false;
            }
            else
            {
                return true;
            }
        }


        /// <summary>
        /// Only a reply of exactly 1 counts as enabled.
        /// </summary>
        public static bool Get_TempCompEnabled(bool isSec)
        {

            return CmdSerial("get*TCOMP*STATUS", isSec, true) == "1";

        }

        public static void Set_TempCompEnabled(bool enable, bool isSec)
        {
            string endisable = enable ? "1" : "0";

            CmdSerial("set*TCOMP*STATUS*" + endisable, isSec);

        }

        #endregion

        #region Rotator
        /// <summary>
        /// Log prefix for the rotator on the chosen side.
        /// </summary>
        public static string rot(bool isSec)
        {
            if (isSec)
            {
                return "Rotator2";
            }
            return "Rotator";
        }


        /// <summary>
        /// A non-integer reply is logged and reads as false; any non-zero integer reads as true.
        /// </summary>
        public static bool Rotator_GetReverse(bool isSec)
        {
            bool value = false;
            string raw = CmdSerial("get*MOT2*REVERSE", isSec, true);

            if (int.TryParse(raw, out int res_val))
            {
                value = Convert.ToBoolean(res_val);
            }
            else
            {
                tl.LogMessage(rot(isSec) + "/Reverse-get/Error", "received bad raw value: " + raw);
            }
            tl.LogMessage(rot(isSec) + "/Reverse-get", $"val--> {value}");
            return value;
        }

        public static void Rotator_SetReverse(bool isRev, bool isSec)
        {
            string val = isRev ? "1" : "0";
            CmdSerial("set*MOT2*REVERSE*" + val, isSec);
            tl.LogMessage(rot(isSec) + "/Reverse-set", "sending--> " + val);
        }

        /// <summary>
        /// Warns, closes the side's port through Com_SetConnected and always throws, so code after
        /// a call to it never runs.
        /// </summary>
        private static void CheckFailed(string err, bool isSec)
        {
            ShowWarningPlay(err);
            isRotatorConnected = false;
            Com_SetConnected(false, isSec);

            throw new HelperException(err);
        }

        /// <summary>
        /// Reads the enable state; any value other than 1 triggers set*ARCO*1, whose raw reply must
        /// hold done at RES.SET.ARCO. A non-integer read or any other set reply gives false.
        /// </summary>
        private static bool CheckEnArco(bool isSec)
        {
            bool value = true;
            string rawArco = CmdSerial("get*ARCO", isSec, true);
            

            if (int.TryParse(rawArco, out int convFromStr))
            {

                if (convFromStr != 1)
                {
                    tl.LogMessage(rot(isSec) + "/Verify", "arco is disabled, enabling it");

                    tl.LogMessage(rot(isSec) + "/Verify", "arco is disabled, enabling it");
                    if (ParseJData(CmdSerial("set*ARCO*1", isSec), "req.set.ARCO").ToLower() != "done") value = false;
                }
                else
                {
                    tl.LogMessage(rot(isSec) + "/Verify", "arco is enabled, OK");
                }
            }
            else
            {
                tl.LogMessage(rot(isSec) + "/Verify", "received invalid res from arco");
                value = false;
            }

            return value;
        }

        #region rotcommon
        /// <summary>
        /// The angle is rounded to two decimals away from zero before the inclusive check against
        /// MinAbsPos and MaxAbsPos, so 180.004 rounds to 180 and passes. A non-numeric reply makes
        /// double.Parse throw.
        /// </summary>
        private static bool IsRotInRange(bool isSec)
        {
            bool value;
            double currPos = double.Parse(CmdSerial("get*MOT2*POSITION_DEG", isSec, true));
            currPos = Math.Round(currPos, 2, MidpointRounding.AwayFromZero);
            if (currPos < MinAbsPos || currPos > MaxAbsPos)
            {
                value = false;
            }
            else
            {
                value = true;
            }
            tl.LogMessage(rot(isSec) + "/IsRotInRange", $"?--> {value}, currPos:{currPos}");
            return value;
        }

        /// <summary>
        /// Same rule as IsFocuCalib, applied to the rotator's blink status.
        /// </summary>
        private static bool IsRotCalib(bool isSec)
        {
            bool value;
            string test = CmdSerial("get*ARCO_LEDBLINKSTATUS", isSec, true);
            test = test.ToLower();
            if (test.Contains("calrestart_"))
            {
                value = false;
            }
            else
            {
                value = true;
            }
            tl.LogMessage(rot(isSec) + "/IsRotCalib", $"?--> {value}");
            return value;
        }

        /// <summary>
        /// Runs before each move; CheckFailed throws when calibration is missing.
        /// </summary>
        public static void CheckRotCalibAndWarning(bool isSec)
        {
            string rotN = rot(isSec);
            if (!IsRotCalib(isSec))
            {
                string msg = rotN + " need calibration! Please use PLAY or Virtual HandPad";
                CheckFailed(msg, isSec);
                throw new InvalidOperationException(msg);
            }
        }
        #endregion

        /// <summary>
        /// Connecting runs the shared COM connect, then enables ARCO, checks calibration, and if
        /// the position is out of range asks the user before sending a goto. Disconnecting clears
        /// the rotator flag and leaves the port open only while the focuser is connected.
        /// </summary>
        public static void ConnectRotator(bool connect, bool isSec)
        {
            if (connect)
            {
                tl.LogMessage(rot(isSec) + "/Connected-set", "try connecting entire COM");
                // Opens or reuses the side's port and checks model and firmware, throwing on
                // failure.
                Com_SetConnected(true, isSec);

                // CheckFailed throws, so a failed enable or calibration check ends the connect
                // with the port closed.
                if (!CheckEnArco(isSec)) CheckFailed("Error enabling " + rot(isSec), isSec);

                if (!IsRotCalib(isSec))
                {
                    CheckFailed(rot(isSec) + " need calibration! Please use PLAY or Virtual HandPad", isSec);
                }

                // The connect carries on right after sending the goto, without waiting for the
                // move to finish.
                if (!IsRotInRange(isSec))
                {
                    System.Windows.Forms.MessageBox.Show(rot(isSec) + " is in a bad position, please press OK to reset to 0 position", "Warning", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    System.Windows.Forms.MessageBox.Show("Please check your equipment, moving " + rot(isSec) + " to 0 DEG", "Warning", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    CmdSerial("cmd*MOT2*GOTO*DEG*1", isSec);
                }

                if (isSec) isSecondaryRotatorConnected = true;
                else isRotatorConnected = true;
            }
            else
            {
                if (isSec) isSecondaryRotatorConnected = false;
                else isRotatorConnected = false;
                // Com_SetConnected(false) also clears the focuser flag, so the port is closed only
                // when the focuser is not connected.
                bool focConn = isSec ? isSecondaryFocuserConnected : isFocuserConnected;
                tl.LogMessage(rot(isSec) + "/Connected-set", focConn ? "disconnecting only rotator (not COM)" : "disconnecting rotator and COM");
                if (!focConn) Com_SetConnected(false, isSec);
            }
        }

        /// <summary>
        /// Returns the flag, unlike Focuser_GetConnected, which checks the port.
        /// </summary>
        public static bool Rotator_GetConnected(bool isSec)
        {
            if (isSec)
            {
                tl.LogMessage(rot(isSec) + "/Connected-get", "is rotator connected? --> " + isSecondaryRotatorConnected.ToString());
                return isSecondaryRotatorConnected;
            }
            tl.LogMessage(rot(isSec) + "/Connected-get", "is rotator connected? --> " + isRotatorConnected.ToString());
            return isRotatorConnected;
        }

        public static void Rotator_halt(bool isSec)
        {
            tl.LogMessage(rot(isSec) + "/Halt", "Sent MOT-stop to rotator");
            CmdSerial("cmd*MOT2*MOT_STOP", isSec);
        }
        /// <summary>
        /// Any status other than STOP, ERR included, counts as moving.
        /// </summary>
        public static bool Rotator_GetIsMoving(bool isSec)
        {
            bool value;
            string motorStatus = CmdSerial("get*MOT2*STATUS*MST", isSec, true);
            tl.LogMessage(rot(isSec) + "/IsMoving-get", "motorStatus-" + motorStatus);
            if (motorStatus.ToUpper() != "STOP")
            {
                value = true;
            }
            else
            {
                value = false;
            }
            tl.LogMessage(rot(isSec) + "/IsMoving-get", $"Rotator is moving? --> {value}");
            return value;
        }
        /// <summary>
        /// Position is a relative offset: the current device angle, rounded to two decimals, plus
        /// delta, wrapped into -180..180 by AstroUtils.Range with its 360 period. At 170 a move of
        /// +20 gives 190, which wraps to -170.
        /// </summary>
        public static void Rotator_move(float Position, ref ASCOM.Astrometry.AstroUtils.AstroUtils astroUtils, bool isSec)
        {

            CheckRotCalibAndWarning(isSec);
            float delta = Position;
            tl.LogMessage(rot(isSec) + "/Move-set", $"(ASCOM)req to move by {delta}deg");

            double ascomPos = double.Parse(CmdSerial("get*MOT2*POSITION_DEG", isSec, true));
            ascomPos = Math.Round(ascomPos, 2, MidpointRounding.AwayFromZero);

            tl.LogMessage(rot(isSec) + "/Move-set", $"pos from rotator: {ascomPos}deg");

            float newPos = (float)ascomPos + delta;

            //conform new pos to min and max
            newPos = (float)astroUtils.Range(newPos, MinAbsPos, true, MaxAbsPos, true);

            tl.LogMessage(rot(isSec) + "/Move-set", $"###(JALLETIX) GoTo {newPos}deg");
            // The float is formatted with the current culture; CmdSerial reads a comma as the
            // decimal point and keeps the fraction for MOT2.
            CmdSerial($"cmd*MOT2*MOVE_ABS*DEG*{newPos}", isSec);

            if (isSec) secondaryPositionToReach = newPos;
            else positionToReach = newPos;
            
        }

        /// <summary>
        /// Position is an absolute angle; Rotator_ConformAbsPos moves values above 180 into the
        /// negative half, e.g. 270 becomes -90, and Range then wraps anything still outside
        /// -180..180.
        /// </summary>
        public static void Rotator_moveAbs(float Position, ref ASCOM.Astrometry.AstroUtils.AstroUtils astroUtils, bool isSec)
        {

            CheckRotCalibAndWarning(isSec);
            if (isSec) secondaryPositionToReach = Position;
            else positionToReach = Position;

            tl.LogMessage(rot(isSec) + "/MoveAbsolute-set", $"(ASCOM) GoTo {Position} deg");

            float plPos = Rotator_ConformAbsPos(Position);
            plPos = (float)astroUtils.Range(plPos, MinAbsPos, true, MaxAbsPos, true);

            tl.LogMessage(rot(isSec) + "/MoveAbsolute-set", $"(JALLETIX) GoTo {plPos} deg");
            CmdSerial($"cmd*MOT2*MOVE_ABS*DEG*{plPos}", isSec);

        }

        /// <summary>
        /// Same conversion as Rotator_moveAbs, but sends MOVE_MEC instead of MOVE_ABS.
        /// </summary>
        public static void Rotator_moveMech(float Position, ref ASCOM.Astrometry.AstroUtils.AstroUtils astroUtils, bool isSec)
        {

            CheckRotCalibAndWarning(isSec);
            if (isSec) secondaryPositionToReach = Position;
            else positionToReach = Position;

            float plPos = Rotator_ConformAbsPos(Position);
            plPos = (float)astroUtils.Range(plPos, MinAbsPos, true, MaxAbsPos, true);

            tl.LogMessage(rot(isSec) + "/MoveMechanical", $"(JALLETIX) MoveMec " + plPos.ToString());
            CmdSerial($"cmd*MOT2*MOVE_MEC*DEG*{plPos}", isSec);

        }

        /// <summary>
        /// Converts like Rotator_moveAbs and sends SYNC_POS; unlike the moves it skips the
        /// calibration check and stores no target.
        /// </summary>
        public static void Rotator_sync(float Position, ref ASCOM.Astrometry.AstroUtils.AstroUtils astroUtils, bool isSec)
        {
            tl.LogMessage(rot(isSec) + "/Sync", "req to sync to this pos: (ASCOM)" + Position.ToString());
            float plPos = Rotator_ConformAbsPos(Position);
            plPos = (float)astroUtils.Range(plPos, MinAbsPos, true, MaxAbsPos, true);
            tl.LogMessage(rot(isSec) + "/Sync", "req to sync to this pos: (JALLETIX)" + plPos.ToString());

            CmdSerial($"cmd*MOT2*SYNC_POS*DEG*{plPos}", isSec);
        }

        /// <summary>
        /// Maps angles above 180 into the negative half: 200 gives -180 + 20 = -160, and 360 gives
        /// 0. Angles of 180 or less, negatives included, come back unchanged.
        /// </summary>
        public static float Rotator_ConformAbsPos(float Position)
        {

            if (Position > MaxAbsPos)
            {
                return MinAbsPos + (Position - MaxAbsPos);
            }

            return Position;
        }

        /// <summary>
        /// Works the other way: negative angles get 360 added, so -90 gives 270 and -180 gives 180;
        /// zero and positive angles are unchanged.
        /// </summary>
        public static float Rotator_posJALLETIX2Ascom(float pos)
        {
            if (pos < 0)
            {
                return pos + 360;
            }
            return pos;
        }

        /// <summary>
        /// Reads the device angle, rounds it to two decimals, shifts negatives up by 360 and stores
        /// the result for the side.
        /// </summary>
        public static float Rotator_getPosition(bool isSec)
        {
            double value = (double.Parse(CmdSerial("get*MOT2*POSITION_DEG", isSec, true)));
            value = Math.Round(value, 2, MidpointRounding.AwayFromZero);

            tl.LogMessage(rot(isSec) + "/Position-get", "(JALLETIX) ABS_POS " + value.ToString() + " deg");
            float valueASCOM = Rotator_posJALLETIX2Ascom((float)value);


            tl.LogMessage(rot(isSec) + "/Position-get", "(ASCOM) ABS_POS " + valueASCOM.ToString() + " deg");

            if (isSec)
            {
                secondaryRotatorPosition = valueASCOM;
            }
            else
            {
                rotatorPosition = valueASCOM;
            }
            return valueASCOM;
        }

        /// <summary>
        /// Model names are matched in lower case, since the parsed reply comes upper-cased. An
        /// unknown model gives 0.
        /// </summary>
        public static float Rotator_StepSize(bool isSec)
        {
            string rotType = CmdSerial("get*MOT2*CAL_MODEL", isSec, true);
            float res;
            switch (rotType.ToLower())
            {
                case "arco2":
                    res = 0.79369044f;
                    break;
                case "arco3":
                    res = 0.5659938f;
                    break;
                default:
                    res = 0f;
                    break;
            }
            tl.LogMessage(rot(isSec) + "/StepSize-get", $"StepSize of {rotType}: {res}steps");
            return res;
        }

        /// <summary>
        /// Reads ABS_POS_DEG and rounds it; Rotator_ConformAbsPos then moves angles above 180 into
        /// the negative half, so unlike Rotator_getPosition this result can be negative.
        /// </summary>
        public static float Rotator_getMechanicalPosition(bool isSec)
        {
            float value = Rotator_ConformAbsPos((float)Math.Round(double.Parse(CmdSerial("get*MOT2*ABS_POS_DEG", isSec, true)), 2, MidpointRounding.AwayFromZero));
            tl.LogMessage(rot(isSec) + "/MechPos-Get:", value.ToString());
            return value;
        }

        #endregion

    }
}
