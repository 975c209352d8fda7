/*
 * Talks to a USB-serial autoguider through an FTDI-backed COM port, with one background worker
 * doing the serial work. Connect first runs the handshake in _Connect and reads the device mode on
 * the caller's thread. It then starts Run, which takes Actions one at a time from a bounded
 * blocking queue and carries out the byte exchanges. Public methods and the DitherParameter setter
 * only enqueue Actions. Results land in cached fields that the getters return. Most exchanges send
 * a function byte, wait, check that the same byte comes back, then send a subcommand and parse the
 * reply. A helper result of 1 passed to ReturnMessage, or a cancel from CloseConnection or the
 * Close action, ends the worker, which then blanks the cached display and LEDs.
 */
using FTD2XX_NET;
using System;
using System.Collections.Concurrent;
using System.IO.Ports;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace ASCOM.LORMELOR.APP.Classes
{
     /// <summary>
     /// One SerialPort and one action queue are kept for the object's lifetime. Connect can be
     /// called again after a disconnect because it replaces the cancellation source and reuses the
     /// rest.
     /// </summary>
     internal class MG2API
     {
        /// <summary>
        /// The numeric value of each key goes out in the key byte built by _SendKey, so reordering
        /// these members changes what the device receives; for example, LEFT is 2.
        /// </summary>
        public enum Keys
         {
            ESC,
            SET,
            LEFT,
            RIGHT,
            UP,
            DOWN,
            LONGESC
        }

        /// <summary>
        /// Work items for the queue. Run's switch handles only some of them; a member without a
        /// case is taken off the queue and does nothing.
        /// </summary>
        public enum Actions
        {
            UpdateDisplay,
            Dither,
            ReadDitherSettings,
            SetDitherSettings,
            SendKeyDownESC,
            SendKeyDownSET,
            SendKeyDownUP,
            SendKeyDownDOWN,
            SendKeyDownLEFT,
            SendKeyDownRIGHT,
            SendKeyUpESC,
            SendKeyUpSET,
            SendKeyUpUP,
            SendKeyUpDOWN,
            SendKeyUpLEFT,
            SendKeyUpRIGHT,
            AgStop,
            AgStart,
            AgQuery,
            AgQueryCalibration,
            GetDitherParams,
            SetDitherParams,
            SetDithering,
            DecreaseDitheringDiameter,
            IncreaseDitheringDiameter,
            DecreaseDitheringExposures,
            IncreaseDitheringExposures,
            SetDitheringDiameter,
            SetDitheringExposures,
            SetExternalExposureOn,
            SetExternalExposureOff,
            Close,
            QueryDithering
        }

        /// <summary>
        /// GetMode fills this from the device's query reply, or assumes App when the port is not at
        /// 9600 baud.
        /// </summary>
        public enum Modes
        {
            Boot,
            App
        }

        /// <summary>
        /// The getter returns the cache and the setter never touches it. The new value waits in
        /// _DitherParametersTmp until the worker sends it. If the property is set twice before the
        /// worker runs, both queued writes send the later value.
        /// </summary>
        public mg2_dithparams DitherParameter
        {
            get => _DitherParameters;
            set
            {
                _DitherParametersTmp = value;
                BC.Add(Actions.SetDitherParams);
            }
        }

        public ushort[] Display => _Display;

        public byte Leds => _Leds;

        public Modes Mode => _Mode;

        public bool Connected => _Connected;

        public ushort FirmwareVersion => _FirmwareVersion;

        /// <summary>
        /// Write-only sink for helper result codes. Only 1 acts: it cancels the token, which makes
        /// Run leave its loop, and it replaces the display with a blank 8192-element array. Every
        /// other code is discarded.
        /// </summary>
        private int ReturnMessage
        {
            set
            {
                if (value == 1)
                {
                    Cancel.Cancel();
                    _Connected = false;
                    _Display = new ushort[8192];
                }
            }
        }

        /// <summary>
        /// Blocks the caller, polling every 100 ms, until the worker has run the query and cleared
        /// the flag. There is no timeout; it returns when the worker gets to the AgQuery action or
        /// once the connection is marked down.
        /// </summary>
        public mg2_AgState AgState
        {
            get
            {
                AgQueryActive = true;
                BC.Add(Actions.AgQuery);

                while (AgQueryActive && _Connected)
                {
                    Thread.Sleep(100);
                }

                return _AgState;
            }
        }

        /// <summary>
        /// Blocks like AgState. If the reply maps to no known status, the previously stored status
        /// is returned.
        /// </summary>
        public mg2_AgCalibrationStatus AgCalibrationStatus
        {
            get
            {
                AgQueryCalibrationRunning = true;
                BC.Add(Actions.AgQueryCalibration);

                while (AgQueryCalibrationRunning && _Connected)
                {
                    Thread.Sleep(100);
                }

                return _AgCalibrationStatus;
            }
        }

        /// <summary>
        /// Capacity 10, so Add blocks the caller while ten actions are waiting. The queue is never
        /// replaced, so actions added while no worker runs stay queued and run after the next
        /// Connect.
        /// </summary>
        BlockingCollection<Actions> BC = new BlockingCollection<Actions>(10);

        /// <summary>
        /// Protocol byte sequences, sent as they stand.
        /// </summary>
        private static readonly byte[] MGCP_QUERY_DEVICE = new byte[] { 0xaa, 1, 1 };
        private static readonly byte[] MGCP_BOOT_MODE = new byte[] { 1, 0x80, 0x01 };
        private static readonly byte[] MGCP_APP_MODE = new byte[] { 1, 0x80, 0x02 };
        private static readonly byte[] MGCP_ENTER_NORMAL_MODE = new byte[] { 0x42 };
        private static readonly byte[] MGCMD_NOP0 = new byte[] { 0 };
        private static readonly byte[] MGCMD_NOP1 = new byte[] { 0xff };
        private static readonly byte[] MGCMD_GET_FW_VERSION = new byte[] { 3 };
        /// <summary>
        /// The *_FUNCTIONS bytes open a command group; the device is expected to echo the byte back
        /// before a subcommand follows.
        /// </summary>
        private static readonly byte[] MGCMD_IO_FUNCTIONS = new byte[] { 0x5d };
        private static readonly byte[] MGIO_READ_DISPLAY = new byte[] { 13 };
        private static readonly byte[] MGIO_GET_LED_STATES = new byte[] { 10 };
        private static readonly byte[] MGCMDB_GET_FW_VERSION = new byte[] { 45 };
        private static readonly byte[] MGIO_INSERT_BUTTON = new byte[] { 1 };
        private static readonly byte[] MGCMD_RD_FUNCTIONS = new byte[] { 0xA8 };
        private static readonly byte[] MGCMD_EXPO_FUNCTIONS = new byte[] { 0xA2 };
        private static readonly byte[] MGCMD_AG_FUNCTIONS = new byte[] { 0xCA };
        /// <summary>
        /// Set by _UpdateDisplay to the measured duration of the last display plus LED read, in
        /// milliseconds; 400 is only the value before the first read.
        /// </summary>
        public int RefreshTime = 400;

        /// <summary>
        /// Device and GetComPort each create their own local FTDI instance rather than using this
        /// one.
        /// </summary>
        private FTDI myFtdiDevice = new FTDI();

        private mg2_AgState _AgState = mg2_AgState.Inactive;

        private mg2_dithparams _DitherParameters;

        /// <summary>
        /// Handoff slot: the caller thread or a worker helper writes it, and the SetDitherParams
        /// action reads it on the worker.
        /// </summary>
        private mg2_dithparams _DitherParametersTmp;

        /// <summary>
        /// Its settings are rewritten on every _Connect, and it is closed and reopened when the
        /// baud rate has to change.
        /// </summary>
        private SerialPort Connection = new SerialPort();

        private ushort[] _Display;

        private byte _Leds;

        private Modes _Mode;

        /// <summary>
        /// volatile so that the polling loops in CloseConnection, AgState and AgCalibrationStatus
        /// see the worker's write.
        /// </summary>
        private volatile bool _Connected;

        private ushort _FirmwareVersion;

        /// <summary>
        /// Filled only by the QueryDithering action. ReadDitheringPrms copies it into the enable
        /// field, so queue QueryDithering before GetDitherParams to get a current enable flag.
        /// </summary>
        private mg2_ditheringstate DitheringState;

        /// <summary>
        /// Set by the AgState getter and cleared by Run after the query, so the getter knows when
        /// _AgState has been refreshed.
        /// </summary>
        private bool AgQueryActive = false;

        private bool AgQueryCalibrationRunning = false;

        private mg2_AgCalibrationStatus _AgCalibrationStatus;

        /// <summary>
        /// Replaced on every successful Connect; ct must always come from the current Cancel.
        /// </summary>
        private CancellationTokenSource Cancel;

        private CancellationToken ct;

        private DateTime Start;

        /// <summary>
        /// Set while _Connect is running. A second _Connect call returns 2 rather than
        /// reconfiguring the port in the middle of the handshake.
        /// </summary>
        private bool _Connecting = false;

        /// <summary>
        /// Re-entry guard for ReadDisplay, which is public and also called by the worker.
        /// </summary>
        private bool _ReadDisplay = false;
        /// <summary>
        /// Creates a token source so that CloseConnection and ReturnMessage have something to
        /// cancel even before the first Connect.
        /// </summary>
        public MG2API()
         {

            Cancel = new CancellationTokenSource();
            ct = Cancel.Token;
         }

        /// <summary>
        /// Worker loop started by Connect. It processes one action at a time until the token is
        /// cancelled or a port call throws; either case ends in the catch block, which resets the
        /// cached state and clears _Connected.
        /// </summary>
        void Run()
        {
            try
            {
                // When ct is cancelled, GetConsumingEnumerable throws OperationCanceledException,
                // which lands in the catch block below.
                foreach (Actions item in BC.GetConsumingEnumerable(ct))
                {
                    // Covers an item that was taken just before the cancel, so it is not sent to a
                    // port that may already be closed.
                    if (ct.IsCancellationRequested)
                    {
                        Console.WriteLine("Cancel requested");
                        _Connected = false;
                        return;
                    }
                    switch (item)
                    {
                        case Actions.SendKeyDownESC:
                            _SendKey(Keys.ESC);
                            break;
                        case Actions.SendKeyDownSET:
                            _SendKey(Keys.SET);
                            break;
                        case Actions.SendKeyDownLEFT:
                            _SendKey(Keys.LEFT);
                            break;
                        case Actions.SendKeyDownRIGHT:
                            _SendKey(Keys.RIGHT);
                            break;
                        case Actions.SendKeyDownUP:
                            _SendKey(Keys.UP);
                            break;
                        case Actions.SendKeyDownDOWN:
                            _SendKey(Keys.DOWN);
                            break;
                        case Actions.SendKeyUpESC:
                            _SendKey(Keys.ESC, true);
                            break;
                        case Actions.SendKeyUpSET:
                            _SendKey(Keys.SET, true);
                            break;
                        case Actions.SendKeyUpLEFT:
                            _SendKey(Keys.LEFT, true);
                            break;
                        case Actions.SendKeyUpRIGHT:
                            _SendKey(Keys.RIGHT, true);
                            break;
                        case Actions.SendKeyUpUP:
                            _SendKey(Keys.UP, true);
                            break;
                        case Actions.SendKeyUpDOWN:
                            _SendKey(Keys.DOWN, true);
                            break;

                        case Actions.UpdateDisplay:
                            // The code comes from the LED read; the display read's own result is
                            // not passed on.
                            ReturnMessage = _UpdateDisplay();
                            break;

                        case Actions.SetDitherParams:
                            // Sends whatever the latest DitherParameter set, or the latest toggle
                            // or diameter change, put into the handoff slot.
                            ReturnMessage = SetDitheringPrms(_DitherParametersTmp);
                            break;

                        case Actions.GetDitherParams:
                            ReturnMessage = ReadDitheringPrms();
                            break;

                        case Actions.SetDithering:
                            _SetDithering();
                            break;
                        case Actions.DecreaseDitheringDiameter:
                            _DecreaseDitheringDiameter();
                            break;
                        case Actions.IncreaseDitheringDiameter:
                            _IncreaseDitheringDiameter();
                            break;
                        case Actions.Dither:
                            ReturnMessage = _Dither();
                            break;
                        case Actions.SetExternalExposureOn:
                            ReturnMessage = _SetExternalExposure(true);
                            break;
                        case Actions.SetExternalExposureOff:
                            ReturnMessage = _SetExternalExposure(false);
                            break;
                        case Actions.AgQuery:
                            ReturnMessage = _AgQuery();
                            // Cleared even when the query fails, which releases the blocked
                            // getter; it then returns the old _AgState.
                            AgQueryActive = false;
                            break;
                        case Actions.AgQueryCalibration:
                            ReturnMessage = _AgQueryCalibration();
                            AgQueryCalibrationRunning = false;
                            break;
                        // Closes the port and then cancels, so the next turn of the loop throws
                        // into the catch block and the worker ends.
                        case Actions.Close:
                            if (Connection.IsOpen)
                            {
                                Connection.Close();
                            }
                            Cancel.Cancel();
                            break;
                        case Actions.QueryDithering:
                            // The out argument writes straight into the DitheringState field on
                            // the worker thread.
                            ReturnMessage = _QueryDithering(out DitheringState);
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (Exception)
            {
                // Cancellation or a port failure resets all cached device state, so readers see a blank display and
                // no LEDs after disconnect.
                Connection.Close();
                _Display = new ushort[8192];
                _Leds = 0;
                _DitherParameters = new mg2_dithparams();
                _Connected = false;
                Console.WriteLine("MG2 offline 2");
            }
        }

        void _GetDeviceInfo()
        {

        }

        /// <summary>
        /// Returns 0 on success, 1 if the handshake fails, 2 if a connect is already running, and 3
        /// if no matching device is found.
        /// </summary>
        public int Connect()
        {

            int ret = _Connect();
            Console.WriteLine(ret);
            if (ret == 0)
            {
                // A fresh source is needed because the old one may already be cancelled by
                // CloseConnection or ReturnMessage, which would stop the new worker at once.
                Cancel = new CancellationTokenSource();
                ct = Cancel.Token;
                _Connected = true;
                // Runs on the caller's thread before the worker exists, so nothing else uses the
                // port yet. If this reports 1, the new token is cancelled and Run exits as soon as
                // it starts.
                _GetDeviceMode();
                // Enqueued before the worker starts, so the first action the worker processes is a
                // display refresh.
                UpdateDisplay();
                Task.Run(() => { Run(); });
                return ret;
            }
            else
            {
                // Only code 1 can leave the port open; codes 2 and 3 return before Open is called.
                if (ret == 1 && Connection.IsOpen) Connection.Close();
                _Connecting = false;
                _Connected = false;
                return ret;
            }
        }

        /// <summary>
        /// Enumerates FTDI devices through the driver and returns a copy of the first node whose
        /// description equals the fixed string below, or null on a driver error, when there are no
        /// devices, or when nothing matches. It is evaluated afresh on every access.
        /// </summary>
        private FTDI.FT_DEVICE_INFO_NODE Device {
            get {
                uint DevCount = 0;   // number of FTDI devices

                FTDI.FT_STATUS ftStatus;  // status code returned by FTD2XX calls

                FTDI myFtdiDevice = new FTDI();

                // Determine the number of FTDI devices connected to the machine

                ftStatus = myFtdiDevice.GetNumberOfDevices(ref DevCount);

                // Check status

                if (ftStatus != FTDI.FT_STATUS.FT_OK)

                {
                    return null;
                }

                if (DevCount == 0)

                {
                    return null;
                }

                // Allocate storage for device info list

                FTDI.FT_DEVICE_INFO_NODE[] devList = new FTDI.FT_DEVICE_INFO_NODE[DevCount];

                // Populate our device list

                ftStatus = myFtdiDevice.GetDeviceList(devList);

                // Waits briefly, for a bounded number of tries, until the driver fills in the
                // first description.
                for (int Retry = 0; Retry < 10 && devList[0].Description == ""; Retry++)

                {

                    Thread.Sleep(100);
                    ftStatus = myFtdiDevice.GetDeviceList(devList);

                }

                if (ftStatus != FTDI.FT_STATUS.FT_OK)

                {
                    return null;
                }

                // Check devices for the LormeLor

                if (DevCount == 0)

                {
                    return null;
                }

                // The first match wins, so with two identical units attached, the one listed
                // earlier by the driver is used.
                for (uint i = 0; i < DevCount; i++)

                {
                    if (devList[i].Description.ToString() == "Belrorel M-Gen StandAlone AutoGuider")
                    {

                        return new FTDI.FT_DEVICE_INFO_NODE()
                        {
                            Flags = devList[i].Flags,
                            Type = devList[i].Type,
                            ID = devList[i].ID,
                            LocId = devList[i].LocId,
                            SerialNumber = devList[i].SerialNumber.ToString(),
                            Description = devList[i].Description.ToString()
                        };
                    }
                }

                return null;
            }
        }

        /// <summary>
        /// Reads the display and then the LEDs, and times both together. The return code is the LED
        /// read's, because ReadDisplay returns nothing.
        /// </summary>
        private int _UpdateDisplay(bool FullFrame = false)
        {
            Start = DateTime.Now;

            ReadDisplay();

            int ret = GetLedStates(out _Leds);

            // For example, if the two reads took 180 ms, RefreshTime becomes 180.
            RefreshTime = (int)(DateTime.Now - Start).TotalMilliseconds;
            return ret;
        }

        /// <summary>
        /// Only queues the refresh. Display and Leds change once the worker has run it.
        /// </summary>
        public void UpdateDisplay()
        {
            BC.Add(Actions.UpdateDisplay);
        }

        /// <summary>
        /// Both out arguments write straight into the cached fields, and a result of 1 disconnects
        /// through ReturnMessage.
        /// </summary>
        private void _GetDeviceMode()
        {
            ReturnMessage = GetDeviceMode(out _Mode, out _FirmwareVersion);
        }

        /// <summary>
        /// Maps each key and direction to its own action. LONGESC has no case, so it falls to
        /// default and queues nothing.
        /// </summary>
        public void SendKey(Keys Key, Boolean KeyUp = false)
        {
            switch (Key)
            {
                case Keys.ESC:
                    BC.Add(KeyUp ? Actions.SendKeyUpESC : Actions.SendKeyDownESC);
                    break;
                case Keys.SET:
                    BC.Add(KeyUp ? Actions.SendKeyUpSET : Actions.SendKeyDownSET);
                    break;
                case Keys.UP:
                    BC.Add(KeyUp ? Actions.SendKeyUpUP : Actions.SendKeyDownUP);
                    break;
                case Keys.DOWN:
                    BC.Add(KeyUp ? Actions.SendKeyUpDOWN : Actions.SendKeyDownDOWN);
                    break;
                case Keys.LEFT:
                    BC.Add(KeyUp ? Actions.SendKeyUpLEFT : Actions.SendKeyDownLEFT);
                    break;
                case Keys.RIGHT:
                    BC.Add(KeyUp ? Actions.SendKeyUpRIGHT : Actions.SendKeyDownRIGHT);
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Toggles only between Disabled and Enabled. Any other current state, such as Active,
        /// becomes Disabled. The write itself is sent at once on the worker thread, within this
        /// action.
        /// </summary>
        private void _SetDithering()
        {
            _DitherParameters.enable = _DitherParameters.enable == mg2_ditheringstate.Disabled ? mg2_ditheringstate.Enabled : mg2_ditheringstate.Disabled;
            // The handoff slot is given the same value, so a later SetDitherParams action resends
            // this state unless DitherParameter is set again.
            ReturnMessage = SetDitheringPrms(_DitherParametersTmp = _DitherParameters);
        }
        public void SetDithering()
        {
            BC.Add(Actions.SetDithering);
        }

        public void DecreaseDitheringDiameter()
        {
            BC.Add(Actions.DecreaseDitheringDiameter);
        }

        /// <summary>
        /// The diameter is stored as size[1] whole units and size[0] hundredths. It is stepped down
        /// by 0.1 and split again. Example: size[1]=1 and size[0]=0 give x = Round(1 + 0 - 0.1, 1)
        /// = 0.9; PreDecimal is 0, so size[0] = (byte)(0.9*100) = 90 and size[1] = 0.
        /// </summary>
        private void _DecreaseDitheringDiameter()
        {
            double x = Math.Round(_DitherParameters.size[1] + _DitherParameters.size[0] * 0.01 - 0.1, 1);
            double PreDecimal = Math.Truncate(x);
            // When x is below 1, the modulo would divide by zero, so x*100 is used directly.
            // Otherwise x % PreDecimal leaves the fraction, and Convert.ToByte rounds away
            // floating error, such as 0.6000000000000001*100.
            _DitherParameters.size[0] = PreDecimal == 0 ? (byte) (x * 100) : Convert.ToByte((x % PreDecimal) * 100);
            _DitherParameters.size[1] = (byte)PreDecimal;
            // Writes the fractional part and the new hundredths byte to the console.
            Console.WriteLine(x % PreDecimal);
            Console.WriteLine((int)(PreDecimal == 0 ? (byte)(x * 100) : Convert.ToByte((x % PreDecimal) * 100)));
            ReturnMessage = SetDitheringPrms(_DitherParametersTmp = _DitherParameters);
        }

        public void IncreaseDitheringDiameter()
        {
            BC.Add(Actions.IncreaseDitheringDiameter);
        }

        /// <summary>
        /// Same encoding as the decrease, stepped up by 0.1. Example: size[1]=2 and size[0]=50 give
        /// x = Round(2 + 0.5 + 0.1, 1) = 2.6; PreDecimal is 2, x % 2 is about 0.6, so size[0] = 60
        /// and size[1] = 2.
        /// </summary>
        private void _IncreaseDitheringDiameter()
        {
            double x = Math.Round(_DitherParameters.size[1] + _DitherParameters.size[0] * 0.01 + 0.1, 1);
            double PreDecimal = Math.Truncate(x);
            _DitherParameters.size[0] = PreDecimal == 0 ? (byte) (x * 100) : Convert.ToByte((x % PreDecimal) * 100);
            _DitherParameters.size[1] = (byte)PreDecimal;
            ReturnMessage = SetDitheringPrms(_DitherParametersTmp = _DitherParameters);
        }

        public void Dither()
        {
            BC.Add(Actions.Dither);
        }

        public void SetExternalExposureOn()
        {
            BC.Add(Actions.SetExternalExposureOn);
        }

        public void SetExternalExposureOff()
        {
            BC.Add(Actions.SetExternalExposureOff);
        }

        /// <summary>
        /// Cancels and then waits in 100 ms steps, with no timeout, until the worker's catch block
        /// or its cancel check clears _Connected.
        /// </summary>
        public int CloseConnection()
        {
            Cancel.Cancel();
            while (_Connected)
            {
                Thread.Sleep(100);
            }

            return 0;
        }

        public void QueryDithering()
        {
            BC.Add(Actions.QueryDithering);
        }

        public void GetDitherParams()
        {
            BC.Add(Actions.GetDitherParams);
        }

        #region Helper
        /// <summary>
        /// Handshake. It first queries at 9600 baud, then switches to 250000 and expects a one-byte
        /// NOP echo. If the echo is not the expected NOP, it sends a single byte, drops back to
        /// 9600, queries again, and reopens at 250000. Every path that returns 0 leaves the port at
        /// 250000 baud.
        /// </summary>
        private int _Connect(bool Boot = false)
        {
            byte[] MGMsg = new byte[5];

            if (_Connecting) return 2;

            // A null Device means no matching FTDI node, reported as 3 before the port is touched.
            if (Device == null) return 3;
            _Connecting = true;
            // Fixed 8N1 framing with no handshake. Only the baud rate changes later in the
            // sequence.
            Connection.PortName = GetComPort();
            Connection.BaudRate = 9600;
            Connection.Parity = Parity.None;
            Connection.DataBits = 8;
            Connection.StopBits = StopBits.One;
            Connection.Handshake = Handshake.None;
            Connection.Open();

            // Both buffers are cleared so that stale bytes are not read as the query reply.
            Connection.DiscardOutBuffer();
            Connection.DiscardInBuffer();

            byte[] BootMode = new byte[] { 0x55, 0x03, 0x01, 0x80, 0x01 };
            byte[] AppMode = new byte[] { 0x55, 0x03, 0x01, 0x80, 0x02 };

            SendToLormeLor(MGCP_QUERY_DEVICE);
            Thread.Sleep(100);

            if (5 == ReadFromLormeLor(out MGMsg))
            {
                if (ByteCompare(MGMsg, BootMode) && ByteCompare(MGMsg, AppMode))
                {
                    return 1;
                }
                else
                {
                    // Sent only when the query got a 5-byte reply; the 100 ms wait lets the device
                    // act on it before the speed change.
                    SendToLormeLor(MGCP_ENTER_NORMAL_MODE);
                    Thread.Sleep(100);
                }
            }

            // Changing BaudRate on an open SerialPort applies to the open port; the rest of the
            // exchange runs at 250000.
            Connection.BaudRate = 250000;

            SendToLormeLor(MGCMD_NOP0);
            Thread.Sleep(50);

            // Exactly one byte must come back. An empty reply, a longer one, or a read error (99)
            // ends the handshake with 1.
            if (ReadFromLormeLor(out MGMsg) != 1) return 1;

            if (!ByteCompare(MGMsg, Boot ? MGCMD_NOP1 : MGCMD_NOP0))
            {
                // The byte sent depends on the Boot argument, which defaults to false, so 0xE1 is
                // sent unless a boot connect was asked for.
                SendToLormeLor(Boot ? new byte[] { 0xeb } : new byte[] { 0xE1 });
                Thread.Sleep(100);
                Connection.DiscardInBuffer();
                // The one-second pause comes after the input buffer is discarded, before the speed
                // drops back to 9600.
                Thread.Sleep(1000);

                Connection.BaudRate = 9600;
                SendToLormeLor(MGCP_QUERY_DEVICE);
                Thread.Sleep(100);

                if (ReadFromLormeLor(out MGMsg) != 5) return 1;

                if (ByteCompare(MGMsg, BootMode) && ByteCompare(MGMsg, AppMode))
                {
                    return 1;
                }
                else
                {
                    SendToLormeLor(new byte[] { 0x42 });
                    Thread.Sleep(200);

                    // The port is closed and reopened around this speed change, and both buffers
                    // are cleared afterwards.
                    Connection.Close();
                    Connection.BaudRate = 250000;
                    Connection.Open();

                    Connection.DiscardOutBuffer();
                    Connection.DiscardInBuffer();
                }
            }

            // Cleared only on success. Connect clears it on every failure code.
            _Connecting = false;
            return 0;
        }

        /// <summary>
        /// Opens the FTDI device by serial number only to ask the driver for its COM port name, and
        /// closes that handle before the port is opened through SerialPort.
        /// </summary>
        string GetComPort()
        {
            FTDI myFtdiDevice = new FTDI();
            myFtdiDevice.OpenBySerialNumber(Device.SerialNumber);
            string ComPort;
            myFtdiDevice.GetCOMPort(out ComPort);
            myFtdiDevice.Close();

            return ComPort;

        }

        /// <summary>
        /// Writes the whole array in one call.
        /// </summary>
        void SendToLormeLor(byte[] Message)
        {
            Connection.Write(Message, 0, Message.Count());
        }

        /// <summary>
        /// Reads only what is already buffered, so it never waits for data. Callers therefore sleep
        /// before each call. An empty buffer yields an empty array, which callers' length checks
        /// reject. An exception returns 99 and leaves the allocated buffer in Message.
        /// </summary>
        int ReadFromLormeLor(out byte[] Message)
        {
            Message = new byte[Connection.BytesToRead];
            try
            {
                return Connection.Read(Message, 0, Connection.BytesToRead);
            }
            catch (Exception)
            {
                return 99;
            }
        }

        /// <summary>
        /// True only when the lengths match and every byte is equal; two empty arrays compare
        /// equal.
        /// </summary>
        bool ByteCompare(byte[] a1, byte[] b1)
        {
            if (a1.Length == b1.Length)
            {
                int i = 0;
                while (i < a1.Length && (a1[i] == b1[i])) i++;
                if (i == a1.Length) return true;
            }
            return false;
        }

        /// <summary>
        /// Opens the IO group, then sends the insert-button subcommand and one key byte. The code
        /// is 11 if the group byte is not echoed, and 0 otherwise, even though the key byte is not
        /// acknowledged. Run ignores the result.
        /// </summary>
        private int _SendKey(Keys Key, Boolean KeyUp = false)
        {
            byte[] MGMsg;
            byte[] c = new byte[1];

            SendToLormeLor(MGCMD_IO_FUNCTIONS);
            Thread.Sleep(20);

            ReadFromLormeLor(out MGMsg);

            if (!ByteCompare(MGMsg, MGCMD_IO_FUNCTIONS))
            {
                return 11;
            }

            SendToLormeLor(MGIO_INSERT_BUTTON);
            // Key code with bit 7 set for key-up. For example, LEFT up is 2 | 0x80 = 0x82, and
            // LEFT down is 0x02.
            c[0] = ((byte)((int)Key | (KeyUp ? 0x80 : 0)));
            Thread.Sleep(20);

            SendToLormeLor(c);

            return 0;
        }

        /// <summary>
        /// Reads the display memory in five chunks of at most 255 bytes into a 1024-byte buffer.
        /// Each chunk repeats the IO-group echo check and returns 11 on a mismatch. RawBytes points
        /// at the buffer from the start, so a failed chunk leaves the chunks already read in place
        /// and the rest zero.
        /// </summary>
        private int ReadDisplayRawBytes(out byte[] RawBytes)
        {
            byte[] MGMsg;
            byte[] B = new byte[1024];
            RawBytes = B;

            byte command = 0;
            byte size = 0;
            byte bytecount = 0;
            ushort startbyte = 0;

            // The chunks start at 0, 255, 510, 765 and 1020. The first four ask for 255 bytes and
            // the last asks for 3.
            for (int Part = 0; Part < 5; Part++)
            {
                SendToLormeLor(MGCMD_IO_FUNCTIONS);
                Thread.Sleep(20);
                ReadFromLormeLor(out MGMsg);

                if (!ByteCompare(MGMsg, MGCMD_IO_FUNCTIONS))
                {
                    return 11;
                }

                SendToLormeLor(MGIO_READ_DISPLAY);
                switch (Part)
                {
                    case 0:
                        command = 0x0;
                        size = 0x0;
                        bytecount = 255;
                        startbyte = 0;
                        break;
                    case 1:
                        command = 255;
                        size = 0x0;
                        bytecount = 255;
                        startbyte = 255;
                        break;
                    case 2:
                        command = 254;
                        size = 0x1;
                        bytecount = 255;
                        startbyte = 510;
                        break;
                    case 3:
                        command = 253;
                        size = 0x2;
                        bytecount = 255;
                        startbyte = 765;
                        break;
                    case 4:
                        command = 252;
                        size = 0x3;
                        bytecount = 3;
                        startbyte = 1020;
                        break;
                }
                // The two bytes are the start offset's low and high byte: 510 = 0x01FE gives 254,
                // 1, and 1020 = 0x03FC gives 252, 3.
                SendToLormeLor(new byte[] { command, size });
                SendToLormeLor(new byte[] { bytecount });
                // The full chunks get a 30 ms wait and the 3-byte tail gets 10 ms, because the
                // reply is read only from what is already buffered.
                Thread.Sleep(Part < 4 ? 30 : 10);
                ReadFromLormeLor(out MGMsg);

                // Whatever arrived is copied at the chunk's offset, so a short reply leaves zeros
                // in the rest of that chunk.
                for (int i = 0; i < MGMsg.Length; i++)
                {
                    B[startbyte + i] = MGMsg[i];
                }

            }
            RawBytes = B;
            return 0;
        }

        /// <summary>
        /// The return code of the raw read is ignored, so a partial read still produces a bitmap,
        /// with unread bytes drawn as clear pixels.
        /// </summary>
        public void ReadDisplay()
        {
            if (_ReadDisplay) return;
            _ReadDisplay = true;
            byte[] B = new byte[1024];

            ReadDisplayRawBytes(out B);
            _Display = GenerateDisplayBitmap2(B);
            _ReadDisplay = false;
        }

        /// <summary>
        /// Expands 1024 bytes into 8192 values, one per pixel. Each 128-byte page fills a
        /// 1024-value block. Bit n of a byte lands n*128 values into its block, at the byte's
        /// column. A set bit becomes 49952 and a clear bit 4160.
        /// </summary>
        private ushort[] GenerateDisplayBitmap2(byte[] RawBytes)
        {
            ushort[] B = new ushort[8192];
            int Row = 0;
            int Page = 0;
            for (int i = 0; i < RawBytes.Length; i++)
            {
                // Every 128 bytes, the column resets and the next page begins, giving 8 pages from
                // 1024 bytes.
                if (i % 128 == 0 && i > 0)
                {
                    Row = 0;
                    Page++;
                }

                // Example: RawBytes[130] is page 1, column 2. Its bit 0 goes to index 1024 + 2 =
                // 1026, and its bit 7 goes to 896 + 1024 + 2 = 1922.
                B[(1024 * Page) + Row] = (ushort)(((RawBytes[i] & 1) != 0) ? 49952 : 4160);
                B[128 + (1024 * Page) + Row] = (ushort)(((RawBytes[i] >> 1 & 1) != 0) ? 49952 : 4160);
                B[256 + (1024 * Page) + Row] = (ushort)(((RawBytes[i] >> 2 & 1) != 0) ? 49952 : 4160);
                B[384 + (1024 * Page) + Row] = (ushort)(((RawBytes[i] >> 3 & 1) != 0) ? 49952 : 4160);
                B[512 + (1024 * Page) + Row] = (ushort)(((RawBytes[i] >> 4 & 1) != 0) ? 49952 : 4160);
                B[640 + (1024 * Page) + Row] = (ushort)(((RawBytes[i] >> 5 & 1) != 0) ? 49952 : 4160);
                B[768 + (1024 * Page) + Row] = (ushort)(((RawBytes[i] >> 6 & 1) != 0) ? 49952 : 4160);
                B[896 + (1024 * Page) + Row] = (ushort)((RawBytes[i] >> 7 != 0) ? 49952 : 4160);
                Row++;
            }
            return B;
        }

        /// <summary>
        /// Leds stays 0 on any failure. The code is 10 if the IO group is not echoed, 19 on an
        /// empty reply, and 11 if the byte exceeds 63, which allows only the low six bits.
        /// </summary>
        private int GetLedStates(out byte Leds)
        {
            Leds = 0;
            byte[] c;
            SendToLormeLor(MGCMD_IO_FUNCTIONS);
            Thread.Sleep(30);
            ReadFromLormeLor(out c);
            if (!ByteCompare(MGCMD_IO_FUNCTIONS, c))
            {
                return 10;
            }

            SendToLormeLor(MGIO_GET_LED_STATES);
            SendToLormeLor(new byte[] { 1 });
            Thread.Sleep(20);
            ReadFromLormeLor(out c);

            if (c.Length < 1)
            {
                return 19;
            }

            if (c[0] > 63)
            {
                return 11;
            }

            Leds = c[0];
            return 0;
        }

        /// <summary>
        /// Stops at the first failing step, so the firmware version is not read when the mode query
        /// fails, and it stays 0.
        /// </summary>
        private int GetDeviceMode(out Modes _Mode, out ushort _FirmwareVersion)
        {
            _Mode = Modes.Boot;
            _FirmwareVersion = 0;
            int ret = 0;

            ret = GetMode(out _Mode);
            if (ret != 0) return ret;

            ret = GetFirmwareVersion(out _FirmwareVersion);
            if (ret != 0) return ret;

            return 0;
        }

        /// <summary>
        /// After a successful _Connect, the port is at 250000 baud, so this returns App without
        /// asking the device.
        /// </summary>
        int GetMode(out Modes _Mode)
        {
            byte[] MGMsg;
            byte[] BootMode = new byte[] { 0x55, 0x03, 0x01, 0x80, 0x01 };
            byte[] AppMode = new byte[] { 0x55, 0x03, 0x01, 0x80, 0x02 };

            if (Connection.BaudRate == 9600)
            {
                _Mode = Modes.Boot;
                SendToLormeLor(MGCP_QUERY_DEVICE);

                Thread.Sleep(50);

                if (5 == ReadFromLormeLor(out MGMsg))
                {
                    if (ByteCompare(MGMsg, BootMode)) // check if device is in boot mode
                    {
                        _Mode = Modes.Boot;
                        return 0;
                    }
                    else if (ByteCompare(MGMsg, AppMode)) // check if device is in App mode
                    {
                        _Mode = Modes.App;
                        return 0;
                    }
                }
                else if (MGMsg.Length != 5)
                {
                    return 12;
                }
                return 1;
            }
            _Mode = Modes.App;
            return 0;
        }

        int GetFirmwareVersion(out ushort _FirmwareVersion)
        {
            _FirmwareVersion = 0;
            SendToLormeLor(MGCMD_GET_FW_VERSION);
            Thread.Sleep(20);
            byte[] b;
            ReadFromLormeLor(out b);

            if (b.Length != 3)
            {
                return 10;
            }
            // Little-endian in bytes 1 and 2, and byte 0 is not used. For example, {x, 0x10, 0x02}
            // gives 0x0210 = 528.
            _FirmwareVersion = (ushort)((256 * b[2]) + b[1]);
            return 0;

        }

        /// <summary>
        /// Writes enable, mode and size as one flag byte plus two size bytes. The flag byte always
        /// carries 0x20 and 0x10, adds 0x40 when Enabled, and adds 0x01 unless the mode is
        /// Settling. The code is 15 if size has more than two bytes, 10 if the group echo or the
        /// final single-zero acknowledgement fails, and 14 if the subcommand 3 echo fails.
        /// </summary>
        int SetDitheringPrms(mg2_dithparams pd)
        {
            if (pd.size.Length > 2)
            {
                return 15;
            }

            byte WA = 0;
            WA = pd.enable == mg2_ditheringstate.Enabled ? (byte)(0x20 | 0x40) : (byte)0x20;
            // Example: Enabled with Settling gives 0x20|0x40|0x10 = 0x70, and Disabled with Moving
            // gives 0x20|0x10|0x01 = 0x31.
            WA = (byte)(WA | (pd.mode == mg2_dithermodes.Settling ? 0x10 : (0x10 | 0x1)));

            SendToLormeLor(MGCMD_RD_FUNCTIONS);
            Thread.Sleep(30);
            ReadFromLormeLor(out byte[] b);

            if (!ByteCompare(b, MGCMD_RD_FUNCTIONS))
            {
                return 10;
            }

            SendToLormeLor(new byte[] { 0x3 });
            Thread.Sleep(20);
            ReadFromLormeLor(out b);
            if (b.Length < 1 || b[0] != 0x3)

            {
                return 14;
            }

            SendToLormeLor(new byte[] { WA, pd.size[0], pd.size[1] });
            Thread.Sleep(20);
            ReadFromLormeLor(out b);

            if (!ByteCompare(b, new byte[] { 0 }))
            {
                return 10;
            }
            return 0;
        }

        /// <summary>
        /// Replaces the whole cached parameter set from a 4-byte reply, and returns 11 for any
        /// other length. Byte 0 is not used, a zero byte 1 means Settling and anything else means
        /// Moving, and bytes 2 and 3 are the size.
        /// </summary>
        private int ReadDitheringPrms()
        {
            SendToLormeLor(MGCMD_RD_FUNCTIONS);
            Thread.Sleep(50);
            ReadFromLormeLor(out byte[] b);
            if (!ByteCompare(b, MGCMD_RD_FUNCTIONS))
            {
                return 10;
            }
            SendToLormeLor(new byte[] { 0x02 });
            Thread.Sleep(30);
            ReadFromLormeLor(out b);

            if (b.Length != 4)
            {
                return 11;
            }
            _DitherParameters = new mg2_dithparams()
            {
                mode = b[1] == 0 ? mg2_dithermodes.Settling : mg2_dithermodes.Moving,
                enable = DitheringState,
                size = new byte[] { b[2] > 200 ? (byte)(b[2] - 200) : b[2], b[3] }
            };
            return 0;
        }

        /// <summary>
        /// Reads a status byte with subcommand 0. Any exception, such as indexing an empty reply,
        /// returns 1, which disconnects through ReturnMessage.
        /// </summary>
        private int _QueryDithering(out mg2_ditheringstate State)
        {
            State = mg2_ditheringstate.Disabled;
            try
            {
                byte[] b = new byte[] { 0x0 };
                SendToLormeLor(MGCMD_RD_FUNCTIONS);
                Thread.Sleep(20);
                ReadFromLormeLor(out b);
                if (!ByteCompare(b, MGCMD_RD_FUNCTIONS))
                {
                    return 10;
                }
                SendToLormeLor(new byte[] { 0x00 });
                Thread.Sleep(20);
                ReadFromLormeLor(out b);
                Console.WriteLine((int)b[0]);
                if ((b[0] >> 4 & 0x1) == 1)
                {
                    State = mg2_ditheringstate.Active;
                }
                // Bit 6 decides the final result: set gives Enabled and clear gives Disabled.
                if ((b[0] >> 6 & 0x1) == 1)
                {
                    State = mg2_ditheringstate.Enabled;
                }
                if ((b[0] >> 6 & 0x1) == 0)
                {
                    State = mg2_ditheringstate.Disabled;
                }

                return 0;
            }
            catch
            {
                return 1;
            }
        }

        /// <summary>
        /// Triggers a dither with subcommand 1. A reply of a single zero, or any non-empty reply
        /// whose first byte has bit 4 set, counts as success. Any other reply gives 19.
        /// </summary>
        private int _Dither()
        {
            SendToLormeLor(MGCMD_RD_FUNCTIONS);
            Thread.Sleep(20);
            ReadFromLormeLor(out byte[] b);

            if (!ByteCompare(b, MGCMD_RD_FUNCTIONS))
            {
                return 10;
            }

            SendToLormeLor(new byte[] { 0x01 });
            Thread.Sleep(20);
            ReadFromLormeLor(out b);
            Thread.Sleep(20);

            if (!ByteCompare(b, new byte[] { 0x00 }))
            {
                if (b.Length > 0 && (b[0] >> 4 & 0x1) == 1) return 0;
                return 19;
            }

            return 0;
        }

        /// <summary>
        /// Sends 0x3 to switch external exposure on and 0x1 to switch it off. Anything other than a
        /// single zero in reply gives 21.
        /// </summary>
        private int _SetExternalExposure(bool NewExposure)
        {
            SendToLormeLor(MGCMD_EXPO_FUNCTIONS);
            Thread.Sleep(20);
            ReadFromLormeLor(out byte[] b);

            if (!ByteCompare(b, MGCMD_EXPO_FUNCTIONS))
            {
                return 10;
            }

            SendToLormeLor(new byte[] { (byte)(NewExposure ? 0x3 : 0x1) });
            Thread.Sleep(20);
            ReadFromLormeLor(out b);

            if (!ByteCompare(b, new byte[] { 0 }))
            {
                return 21;
            }

            return 0;
        }

        /// <summary>
        /// Maps the single-byte replies E0, 01, 02 and F0 to codes 30 to 33. A zero reply, and any
        /// reply not listed, returns 0.
        /// </summary>
        private int _AgStart()
        {
            SendToLormeLor(MGCMD_AG_FUNCTIONS);
            Thread.Sleep(20);
            ReadFromLormeLor(out byte[] b);

            if (!ByteCompare(b, MGCMD_AG_FUNCTIONS))
            {
                return 10;
            }

            SendToLormeLor(new byte[] { 0x03 });
            Thread.Sleep(20);
            ReadFromLormeLor(out b);

            if (ByteCompare(b, new byte[] { 0xE0 }))
            {
                return 30;
            }

            if (ByteCompare(b, new byte[] { 0x01 }))
            {
                return 31;
            }

            if (ByteCompare(b, new byte[] { 0x02 }))
            {
                return 32;
            }

            if (ByteCompare(b, new byte[] { 0xF0 }))
            {
                return 33;
            }

            if (ByteCompare(b, new byte[] { 0x0 }))
            {
                return 0;
            }

            return 0;
        }

        /// <summary>
        /// A single F0 in reply gives 33, any other reply except a single zero gives 99, and a bad
        /// group echo gives 10.
        /// </summary>
        private int _AgStop()
        {
            SendToLormeLor(MGCMD_AG_FUNCTIONS);
            Thread.Sleep(20);
            ReadFromLormeLor(out byte[] b);

            if (!ByteCompare(b, MGCMD_AG_FUNCTIONS))
            {
                return 10;
            }

            SendToLormeLor(new byte[] { 0x01 });
            Thread.Sleep(20);
            ReadFromLormeLor(out b);

            if (ByteCompare(b, new byte[] { 0xF0 }))
            {
                return 33;
            }
            if (!ByteCompare(b, new byte[] { 0x0 }))
            {
                return 99;
            }

            return 0;
        }

        /// <summary>
        /// A two-step query: subcommand 0x10 must be acknowledged with a single zero (F0 gives 34,
        /// and anything else gives 99), then subcommand 0x06 must return exactly 13 bytes.
        /// </summary>
        private int _AgQuery()
        {
            SendToLormeLor(MGCMD_AG_FUNCTIONS);
            Thread.Sleep(20);
            ReadFromLormeLor(out byte[] b);

            if (!ByteCompare(b, MGCMD_AG_FUNCTIONS))
            {
                return 10;
            }
            SendToLormeLor(new byte[] { 0x10 });
            Thread.Sleep(20);
            ReadFromLormeLor(out b);
            if (ByteCompare(b, new byte[] { 0xf0 }))
            {
                return 34;
            }
            if (!ByteCompare(b, new byte[] { 0x0 }))
            {
                return 99;
            }

            SendToLormeLor(new byte[] { 0x06 });
            Thread.Sleep(20);
            ReadFromLormeLor(out b);

            if (b.Length != 13)
            {
                return 10;
            }
            // Only the first of the 13 bytes is used. Zero means Active, and any other value means
            // Inactive.
            _AgState = b[0] == 0 ? mg2_AgState.Active : mg2_AgState.Inactive;
            return 0;
        }

        /// <summary>
        /// The reply must be exactly one byte, or the code is 10. F2, F3, F1 and F0 map to 35, 36,
        /// 37 and 38, any other non-zero byte gives 99, and zero gives 0.
        /// </summary>
        private int _AgStartCalibration()
        {
            SendToLormeLor(MGCMD_AG_FUNCTIONS);
            Thread.Sleep(20);
            ReadFromLormeLor(out byte[] b);
            if (!ByteCompare(b, MGCMD_AG_FUNCTIONS))
            {
                return 10;
            }

            SendToLormeLor(new byte[] { 0x20 });
            Thread.Sleep(20);
            ReadFromLormeLor(out b);

            if (b.Length != 1)
            {
                return 10;
            }

            if (ByteCompare(b, new byte[] { 0xF2 }))
            {
                return 35;
            }
            if (ByteCompare(b, new byte[] { 0xF3 }))
            {
                return 36;
            }
            if (ByteCompare(b, new byte[] { 0xF1 }))
            {
                return 37;
            }
            if (ByteCompare(b, new byte[] { 0xF0 }))
            {
                return 38;
            }
            if (!ByteCompare(b, new byte[] { 0x0 }))
            {
                return 99;
            }
            return 0;
        }

        /// <summary>
        /// A single-byte reply is an error (F0 gives 38, and anything else gives 99). Otherwise the
        /// reply must be 3 bytes with a zero first byte, or the code is 10 or 99.
        /// </summary>
        private int _AgQueryCalibration()
        {
            SendToLormeLor(MGCMD_AG_FUNCTIONS);
            Thread.Sleep(20);
            ReadFromLormeLor(out byte[] b);
            if (!ByteCompare(b, MGCMD_AG_FUNCTIONS))
            {
                return 10;
            }

            SendToLormeLor(new byte[] { 0x29 });
            Thread.Sleep(20);

            ReadFromLormeLor(out b);

            if (b.Length == 1)
            {
                if (ByteCompare(b, new byte[] { 0xF0 }))
                {
                    return 38;
                }
                else
                {
                    return 99;
                }
            }
            else if (b.Length != 3)
            {
                return 10;
            }

            if (b[0] != 0) return 99;

            // A byte 1 other than 0xFF is a progress phase from 0 to 5. For example, {0, 3, x}
            // gives MovingDec, and a phase above 5 leaves the stored status unchanged.
            if (b[1] != 0xff)
            {
                if (b[1] == 0)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.NotYetStarted;
                }
                if (b[1] == 1)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.MeasuringStartPosition;
                }
                if (b[1] == 2)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.MovingDecEliminatingBacklash;
                }
                if (b[1] == 3)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.MovingDec;
                }
                if (b[1] == 4)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.MovingRa;
                }
                if (b[1] == 5)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.AlmostDone;
                }
            }
            else
            {
                // With byte 1 at 0xFF, byte 2 is the result. For example, {0, 0xFF, 2} gives
                // StarLost, and byte 2 values not listed here, such as 3, keep the previous
                // status.
                if (b[2] == 0)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.Success;
                }
                if (b[2] == 1)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.Canceled;
                }
                if (b[2] == 2)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.StarLost;
                }
                if (b[2] == 4)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.FatalPositionError;
                }
                if (b[2] == 5)
                {
                    _AgCalibrationStatus = mg2_AgCalibrationStatus.OrientationError;
                }
            }
            return 0;
        }
        #endregion

    }
}
