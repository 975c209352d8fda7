/*
 * Wraps a native guider device library behind one worker thread that owns the device conversation.
 * The constructor reads device info, and if the result leaves the object marked connected, it also
 * reads the device mode, pulls a full display frame and starts Run on a pool task. After that,
 * public methods only add an Actions value to a queue that holds at most 10 items. Run takes those
 * items in order and makes the matching native call, so queued device work never overlaps. Most
 * native results go through the ReturnMessage setter. That setter decides the connected flag,
 * notes a busy function, or cancels the worker, and cancellation resets the cached display, LEDs
 * and dither parameters.
 */
using System;
using System.Collections.Concurrent;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;

namespace ASCOM.LORMELOR.APP.Classes
{
    internal class MG3API
    {
        /// <summary>
        /// Each import binds a static method to an exported symbol of the native library in the
        /// MG3lib subfolder. Imports without a CallingConvention use the platform default.
        /// </summary>
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "??0CMG3lib@@QAE@XZ")]
        public static extern IntPtr Create();
        /// <summary>
        /// _SendKey passes the Keys value cast to int as bcode, with keyup false for a press and
        /// true for a release.
        /// </summary>
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?InsertButtonEvent@CMG3lib@@QAEHH_N@Z", CallingConvention = CallingConvention.StdCall)]
        public static extern int InsertButtonEvent(int bcode, bool keyup=false);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?Open@CMG3lib@@QAEHXZ", CallingConvention = CallingConvention.StdCall)]
        public static extern int Open();
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?FormatResult@CMG3lib@@SAPBDH@Z", CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr FormatResult(int code);
        /// <summary>
        /// _GetDeviceMode writes the three outputs straight into _Mode, _FirmwareVersion and
        /// _Pextra.
        /// </summary>
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?GetDeviceMode@CMG3lib@@QAEHPAHPAG1@Z", CallingConvention = CallingConvention.StdCall)]
        public static extern int GetDeviceMode(out int pboot, out ushort pver, out ushort pextra);
        /// <summary>
        /// Called with the cached Display and Leds arrays, which are 640*480 and 12 elements long.
        /// fullfrm is true only on the constructor's first call.
        /// </summary>
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?UpdateDisplay@CMG3lib@@QAEHPAGPAE_N@Z")]
        public static extern int UpdateDisplay(UInt16[] pBuf, byte[] pLeds, bool fullfrm = false);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?ReadDeviceInfo@CMG3lib@@QAEHPAUmg3_devinfo@@@Z", CallingConvention = CallingConvention.StdCall)]
        public static extern int ReadDeviceInfo(out Mg3DevInfo pdi);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?ReadGuiderSetup@CMG3lib@@QAEHPAHPAM@Z", CallingConvention = CallingConvention.StdCall)]
        public static extern int ReadGuiderSetup(out int pfoclen_mm, out float pagspeed);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?SetGuiderSetup@CMG3lib@@QAEHHM@Z", CallingConvention = CallingConvention.StdCall)]
        public static extern int SetGuiderSetup(int pfoclen_mm, float pagspeed);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?ReadImagingPrms@CMG3lib@@QAEHPAH0@Z", CallingConvention = CallingConvention.StdCall)]
        public static extern int ReadImagingPrms(out int pgain, out int pexpo_ms);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?SetImagingPrms@CMG3lib@@QAEHHH@Z", CallingConvention = CallingConvention.StdCall)]
        public static extern int SetImagingPrms(int pgain, int pexpo_ms);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?ReadAGPrms@CMG3lib@@QAEHPAUmg3_agparams@@H@Z", CallingConvention = CallingConvention.StdCall)]
        public static extern int ReadAGPrms(out mg3_agparams pag, int ax);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?SetAGPrms@CMG3lib@@QAEHPAUmg3_agparams@@H@Z")]
        public static extern int SetAGPrms(ref mg3_agparams pag, int ax);
        /// <summary>
        /// The worker calls this for GetDitherParams, filling _DitherParameters through the out
        /// argument.
        /// </summary>
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?ReadDitheringPrms@CMG3lib@@QAEHPAUmg3_dithparams@@@Z")]
        public static extern int ReadDitheringPrms(out mg3_dithparams pd);
        /// <summary>
        /// Every dithering helper that changes _DitherParameters writes the whole structure back
        /// through this call.
        /// </summary>
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?SetDitheringPrms@CMG3lib@@QAEHPAUmg3_dithparams@@@Z")]
        public static extern int SetDitheringPrms(ref mg3_dithparams pd);
        /// <summary>
        /// In _UpdateDisplay the out value is discarded. Only the return code is used.
        /// </summary>
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?GetFunctionState@CMG3lib@@QAEHPAH@Z")]
        public static extern int GetFunctionState(out int pires);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?Function_OnePush_Start@CMG3lib@@QAEHXZ")]
        public static extern int OnePush_Start();
        /// <summary>
        /// Receives AgRefPoint cast to int, so No sends 0 and Yes sends 1.
        /// </summary>
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?Function_AG_Start@CMG3lib@@QAEHH@Z")]
        private extern static int AG_Start(int newrefpt = 0);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?Function_AG_Stop@CMG3lib@@QAEHXZ")]
        private extern static int AG_Stop();
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?Close@CMG3lib@@QAEXXZ")]
        private static extern int Close();
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?DitheringControl@CMG3lib@@QAEH_N@Z")]
        private static extern int DitheringControl(bool trigger);
        [DllImport("MG3lib\\104\\MG3lib.dll", EntryPoint = "MG3cmd_DitheringControl",  CallingConvention = CallingConvention.ThisCall)]
        private static extern int DitheringControl104(bool trigger);
        /// <summary>
        /// _ReadDitheringState keeps only the low two bits of the value written to pst.
        /// </summary>
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?ReadDitheringState@CMG3lib@@QAEHPAH@Z")]
        private static extern int ReadDitheringState(out int pst);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?ReadCalibration@CMG3lib@@QAEHPAUmg3_calib@@@Z")]
        private static extern int ReadCalibration(out mg3_calib pc);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?SetCalibration@CMG3lib@@QAEHPAUmg3_calib@@@Z")]
        private static extern int SetCalibration(out mg3_calib pc);
        /// <summary>
        /// The caller sets need_basic_data in the structure before passing it by reference.
        /// </summary>
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?ReadLastFrameData@CMG3lib@@QAEHPAUmg3_framedata@@@Z")]
        private static extern int ReadLastFrameData(ref mg3_framedata pfd);
        [DllImport("MG3lib\\MG3lib.dll", EntryPoint = "?ResetCommunication@CMG3lib@@QAEH_N@Z")]
        private static extern int ResetCommunication(bool reopen = true);
        
        /// <summary>
        /// Each value names one request that a public method queues and Run dispatches. A value
        /// with no case of its own in Run is taken off the queue and does nothing.
        /// </summary>
        public enum Actions
        {
            UpdateDisplay,
            StartDithering,
            StopDithering,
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
            GetDitherParams,
            SetDitherParams,
            SetDithering,
            DecreaseDitheringDiameter,
            IncreaseDitheringDiameter,
            DecreaseDitheringExposures,
            IncreaseDitheringExposures,
            SetDitheringDiameter,
            SetDitheringExposures,
            ReadDitheringState,
            ReadCalibration,
            SetCalibration
        }

        /// <summary>
        /// Only its integer value matters: AG_Start receives 0 for No and 1 for Yes.
        /// </summary>
        public enum AgNewReferencePoint
        {
            No,
            Yes
        }

        /// <summary>
        /// Run reads this when it processes AgStart, not when AgStart() queues the request. A
        /// change made while the item waits in the queue therefore still takes effect.
        /// </summary>
        internal AgNewReferencePoint AgRefPoint = AgNewReferencePoint.No;

        /// <summary>
        /// Status codes returned by the native calls. The ReturnMessage setter sorts them into
        /// disconnecting codes, the busy code, and everything else.
        /// </summary>
        public enum StatusValues
        {
            MG3_OK = 0,
            MG3_FAILED_TO_OPEN_DEVICE = 0x01,
            MG3_DEVICE_NOT_OPENED = 0x02,
            MG3_FT230_ERROR = 0x09,
            MG3_INVALID_COMMAND = 0x0A,
            MG3_COMMAND_TOO_LONG = 0x0B,
            MG3_SYS_MODE_CHANGED = 0x0C,
            MG3_SYS_POWEROFF = 0x0D,
            MG3_SYS_ERROR = 0x0E,
            MG3_INVALID_ANSWER = 0x1E,
            MG3_WRONG_ANSWER_ID_RECVD = 0x1F,
            MG3_WRONG_COUNTER_RECVD = 0x20,
            MG3_UNKNOWN_ANSWER_TYPE = 0x21,
            MG3_ANSWER_TOO_SHORT = 0x22,
            MG3_CANT_READ_PROTOCOL = 0x23,
            MG3_INVALID_COUNTER_VALUE = 0x32,
            MG3_UNKNOWN_PARAMETER = 0x33,
            MG3_TOO_MANY_PARAMETERS = 0x34,
            MG3_TOO_MANY_BYTES_SENT = 0x35,
            MG3_TOO_FEW_BYTES_RECVD = 0x36,
            MG3_TOO_MANY_BYTES_RECVD = 0x37,
            MG3_UNKNOWN_ANS_PARAMETER = 0x38,
            MG3_NO_ANSWER = 0x39,
            MG3_BAD_ANSWER_PRM_LENGTH = 0x3A,
            MG3_COMMAND_NOT_EXISTING = 0x3C,
            MG3_COMMAND_PRM_UNSUPPORTED = 0x3D,
            MG3_COMMAND_PRM_WRONG_SIZE = 0x3E,
            MG3_COMMAND_SIZE_OVERRUN = 0x3F,
            MG3_CMD_EXEC_ERROR = 0x42,
            MG3_FUNC_BUSY = 0x46,
            MG3_VARIABLE_SIZE_MISMATCH = 0x4B,
            MG3_UPDATE_DONE_BUT_SIZE_MISMATCH = 0x64,
            MG3_UPDATE_INTERNAL_FAULT = 0x65,
            MG3_UPDATE_PROHIBITED = 0x66,
            MG3_UPDATE_FAILED_WRONG_HS_KEY = 0x67,
            MG3_UPDATE_FAILED = 0x68,
            MG3_UPDATE_FAILED_WRONG_USER_KEY = 0x69,
            MG3_UPDATE_FAILED_TO_START_CAMERA = 0x6A,
            MG3_UPDATE_FAILED_NO_SPACE = 0x6B,
            MG3_WRONG_ARGUMENT_GIVEN = 0xC8,
            MG3_WIN_CLIPBOARD_ACCESS_ERROR = 0x385,
            MG3_WIN_BITMAP_ERROR = 0x386,
        }

        internal StatusValues AgResult = StatusValues.MG3_OK;
        /// <summary>
        /// The declaration order fixes the integers sent as button codes: ESC 0, SET 1, LEFT 2,
        /// RIGHT 3, UP 4, DOWN 5. Reordering the members changes what the device receives.
        /// </summary>
        public enum Keys
        {
            ESC,
            SET,
            LEFT,
            RIGHT,
            UP,
            DOWN
        }

        public enum Modes
        {
            APP,
            BOOT
        }

        /// <summary>
        /// Result codes for device-side functions. Assigning ComplexFunctionStatus writes the value
        /// to the console before storing it.
        /// </summary>
        public enum ComplexFunctionValues : int
        {
            ERR_OK                          = 0,
            ERR_CANCELED                    = 1,
            ERR_VARIABLE_CHANGE_PERMITTED   = 50,
            ERR_FUNCTION_IS_DISABLED        = 51,
            ERR_FUNCTION_TIMED_OUT          = 52,
            ERR_CAMERA_NOT_ACTIVE           = 100,
            ERR_GUIDESTAR_NOT_AVAILABLE     = 110,
            ERR_MOVEMENT_TOO_SMALL          = 111,
            ERR_FILESYS_NOT_AVAILABLE       = 200,
            ERR_FILE_CANT_FIND              = 201,
            ERR_FILESYS_CANT_SAVE           = 202,
            ERR_FILE_READ_ERROR             = 210,
            ERR_DIR_ERRORS                  = 220,
            ERR_FILESYS_CANT_FORMAT         = 250,
            ERR_OUT_OF_MEMORY               = 300,
            ERR_CAMERA_BUSY                 = 400,
            ERR_CALIBRATION_MISSING         = 500,
            ERR_WRONG_IMAGE_DETECTED        = 900,
            ERR_INTERNAL                    = 1000,
        }

        private ComplexFunctionValues _ComplexFunctionStatus = 0;

        /// <summary>
        /// Returns the live array rather than a copy. After a disconnect Run swaps in a new array,
        /// so a reference taken earlier keeps the old pixels.
        /// </summary>
        public ushort[] Display { get { return _Display; } }
        public byte[] Leds { get { return _Leds; } }
        /// <summary>
        /// Casts the raw mode value. Any value other than 0 or 1 yields an unnamed Modes value.
        /// </summary>
        public Modes Mode { get { return (Modes)_Mode; } }
        public ushort FirmwareVersion { get { return _FirmwareVersion; } }
        public ushort Pextra { get { return _Pextra; } }
        public Mg3DevInfo Info { get { return _Info; } }
        public bool Connected { get { return _Connected; } }
        public ComplexFunctionValues ComplexFunctionStatus { 
            get { return _ComplexFunctionStatus; } 
            set { Console.WriteLine(value);  _ComplexFunctionStatus = value; }
        }

        private bool _SendKeyKeyUp = false;
        /// <summary>
        /// Handshake between the DitherParameter getter, which clears it, and the worker, which
        /// sets it after GetDitherParams.
        /// </summary>
        private bool ReadDitherSettingsCompleted = false;
        /// <summary>
        /// Bounded to 10 pending actions, so Add blocks the caller while 10 are waiting. Once Run
        /// has exited nothing takes items any more, and adds stop returning after the queue fills.
        /// </summary>
        BlockingCollection<Actions> BC = new BlockingCollection<Actions>(10);
        /// <summary>
        /// 640 * 480 = 307200 ushort entries, which the native display call fills.
        /// </summary>
        private ushort[] _Display = new ushort[640 * 480];
        private byte[] _Leds = new byte[12];
        private int _Mode = 0;
        private ushort _FirmwareVersion = 0;
        private ushort _Pextra = 0;
        private Mg3DevInfo _Info;
        /// <summary>
        /// Milliseconds the last queued UpdateDisplay took. It starts at 100 until the first one is
        /// measured.
        /// </summary>
        private int _RefreshTime = 100;
        public int RefreshTime { get { return _RefreshTime; } }
        /// <summary>
        /// Volatile because the worker writes it while other threads poll it in CloseConnection and
        /// the DitherParameter getter.
        /// </summary>
        private volatile bool _Connected = false;
        private bool _ComplexFunctionRunning = false;
        /// <summary>
        /// Staging value set by SetDitheringDiameter on the caller's thread. The worker copies it
        /// into _DitherParameters later.
        /// </summary>
        private double _DitheringDiameter = 2.5;
        /// <summary>
        /// Staging value set by SetDitheringExposures and copied into the dither period by the
        /// worker.
        /// </summary>
        private int _DitheringExposures = 15;
        /// <summary>
        /// Cancelled either by ReturnMessage on a link-level error or by CloseConnection. Its token
        /// ct ends the worker's consuming loop.
        /// </summary>
        private CancellationTokenSource Cancel;
        private CancellationToken ct;
        private DateTime Start;
        /// <summary>
        /// Worker-side copy of the dither settings, passed by reference to the native read and
        /// write calls. It is replaced by a new instance when the worker goes offline.
        /// </summary>
        private mg3_dithparams _DitherParameters = new mg3_dithparams();
        /// <summary>
        /// Set true as soon as StartDithering is queued, before the device acts.
        /// _ReadDitheringState later recomputes it from the device.
        /// </summary>
        private bool _IsDithering = false;

        /// <summary>
        /// Write-only sink for native return codes. For example, 0x0D cancels the worker and clears
        /// _Connected, and 0x46 sets _ComplexFunctionRunning but leaves _Connected alone. Any other
        /// value, including errors such as 0x39 or 0x3C, sets _Connected to true.
        /// </summary>
        private int ReturnMessage {
            set {
                switch ((StatusValues)value)
                {
                    // Disconnect on any of these
                    case StatusValues.MG3_FAILED_TO_OPEN_DEVICE:
                    case StatusValues.MG3_DEVICE_NOT_OPENED:
                    case StatusValues.MG3_FT230_ERROR:
                    case StatusValues.MG3_INVALID_COMMAND:
                    case StatusValues.MG3_COMMAND_TOO_LONG:
                    case StatusValues.MG3_SYS_MODE_CHANGED:
                    case StatusValues.MG3_SYS_POWEROFF:
                    case StatusValues.MG3_SYS_ERROR:
                    case StatusValues.MG3_CANT_READ_PROTOCOL:
                        Console.WriteLine($"ReturnMessage: {value}");
                        // Cancelling the token ends GetConsumingEnumerable in Run, which then
                        // resets the cached state.
                        Cancel.Cancel();
                        _Connected = false;
                        break;
                    case StatusValues.MG3_FUNC_BUSY:
                        _ComplexFunctionRunning = true;
                        break;
                    default:
                        _Connected = true;
                        break;
                }
            }
        }

        /// <summary>
        /// Everything before the worker starts runs on the constructing thread, so the first device
        /// reads block the caller.
        /// </summary>
        public MG3API()
        {
            // Must come before the first native call, because ReturnMessage may call
            // Cancel.Cancel() on a failing result.
            Cancel = new CancellationTokenSource();
            ct = Cancel.Token;
            _GetDeviceInfo();
            // Reflects only how ReturnMessage classified the ReadDeviceInfo result. If that result
            // disconnected, no worker starts and queued actions are never processed.
            if (Connected)
            {
                _GetDeviceMode();
                // A full frame is requested once so the display buffer is complete before
                // incremental updates begin.
                _UpdateDisplay(true);
                Task.Run(() => { Run(); });
            }
        }
        private void Run()
        {
            try
            {
                // Blocks while the queue is empty. Cancelling ct makes it throw
                // OperationCanceledException, which lands in the catch below.
                foreach (Actions item in BC.GetConsumingEnumerable(ct))
                {
                    // Cancellation noticed after an item was taken returns here. This path skips
                    // the reset in the catch block but clears _Connected.
                    if (ct.IsCancellationRequested)
                    {
                        Console.WriteLine("Cancel requested");
                        _Connected = false;
                        return;
                    }
                    Console.WriteLine(item);
                    switch (item)
                    {
                        case Actions.SendKeyDownESC:
                            _SendKey(Keys.ESC);
                            break;
                        case Actions.SendKeyUpESC:
                            _SendKey(Keys.ESC, true);
                            break;
                        case Actions.SendKeyDownSET:
                            _SendKey(Keys.SET);
                            break;
                        case Actions.SendKeyUpSET:
                            _SendKey(Keys.SET, true);
                            break;
                        case Actions.SendKeyDownLEFT:
                            _SendKey(Keys.LEFT);
                            break;
                        case Actions.SendKeyUpLEFT:
                            _SendKey(Keys.LEFT, true);
                            break;
                        case Actions.SendKeyDownRIGHT:
                            _SendKey(Keys.RIGHT);
                            break;
                        case Actions.SendKeyUpRIGHT:
                            _SendKey(Keys.RIGHT, true);
                            break;
                        case Actions.SendKeyDownUP:
                            _SendKey(Keys.UP);
                            break;
                        case Actions.SendKeyUpUP:
                            _SendKey(Keys.UP, true);
                            break;
                        case Actions.SendKeyDownDOWN:
                            _SendKey(Keys.DOWN);
                            break;
                        case Actions.SendKeyUpDOWN:
                            _SendKey(Keys.DOWN, true);
                            break;
                        case Actions.UpdateDisplay:
                            Start = DateTime.Now;
                            _UpdateDisplay();
                            // For example, an update that took 85 ms sets RefreshTime to 85.
                            _RefreshTime = (int)(DateTime.Now - Start).TotalMilliseconds;
                            break;
                        case Actions.AgStop:
                            ReturnMessage = AG_Stop();
                            break;
                        case Actions.AgStart:
                            // The cast happens at processing time, so it uses the current
                            // AgRefPoint.
                            ReturnMessage = AG_Start((int)AgRefPoint);
                            break;
                        case Actions.StartDithering:
                            _StartDithering();
                            break;
                        case Actions.GetDitherParams:
                            // The flag is set whatever the call returned, so a waiting getter
                            // always wakes and returns whatever the field holds.
                            ReturnMessage = ReadDitheringPrms(out _DitherParameters);
                            ReadDitherSettingsCompleted = true;
                            break;
                        case Actions.SetDitherParams:
                            ReturnMessage = SetDitheringPrms(ref _DitherParameters);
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
                        case Actions.DecreaseDitheringExposures:
                            _DecreaseDitheringExposures();
                            break;
                        case Actions.IncreaseDitheringExposures:
                            _IncreaseDitheringExposures();
                            break;
                        case Actions.SetDitheringDiameter:
                            _SetDitheringDiameter();
                            break;
                        case Actions.SetDitheringExposures:
                            _SetDitheringExposures();
                            break;
                        case Actions.ReadDitheringState:
                            _ReadDitheringState();
                            break;
                        case Actions.ReadCalibration:
                            _ReadCalibration();
                            break;
                        case Actions.SetCalibration:
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (OperationCanceledException)
            {
                // Fresh arrays are assigned rather than cleared, so references obtained earlier
                // through Display or Leds keep their last contents.
                _Display = new ushort[640 * 480];
                _Leds = new byte[12];
                _DitherParameters = new mg3_dithparams();
                _Connected = false;
                Console.WriteLine("MG3 offline");
            }
        }
        /// <summary>
        /// Maps a key and a direction to one of twelve queued actions. It returns once the action
        /// is queued, not when the device has received the button event.
        /// </summary>
        public void SendKey(Keys Key, bool KeyUp = false)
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

        private void _SendKey(Keys Key, bool KeyUp = false)
        {
            // The enum is cast to int, so the member order of Keys decides the button code sent.
            ReturnMessage = MG3API.InsertButtonEvent((int)Key, KeyUp);
        }

        public void UpdateDisplay()
        {
            BC.Add(Actions.UpdateDisplay);
        }

        private void _UpdateDisplay(bool FullFrame = false)
        {
            // Skipped while disconnected, so the arrays keep their last contents.
            if (Connected)
            {
                ReturnMessage = MG3API.UpdateDisplay(Display, Leds, FullFrame);
                // Only the return code is used, and a busy code here marks a function as running
                // through ReturnMessage.
                ReturnMessage = MG3API.GetFunctionState(out int State);
            }
        }

        public void AgStart()
        {
            BC.Add(Actions.AgStart);
        }
        public void AgStop()
        {
            BC.Add(Actions.AgStop);
        }

        public void StartDithering()
        {
            BC.Add(Actions.StartDithering);
            // Set on the caller's thread right after queuing, even though DitheringControl has not
            // run yet.
            _IsDithering = true;
        }

        private void _StartDithering()
        {
            // The return code is not passed to ReturnMessage, so this call never changes the
            // connection state.
            MG3API.DitheringControl(true);
        }

        /// <summary>
        /// The getter blocks its caller, polling every 100 ms, until the worker has run
        /// GetDitherParams or the device is marked disconnected. Calling it from the worker thread
        /// would wait while connected, because only the worker sets the flag.
        /// </summary>
        public mg3_dithparams DitherParameter
        {
            get
            {
                // Cleared before queuing, so a true left over from an earlier read cannot end this
                // wait before the new read has run.
                ReadDitherSettingsCompleted = false;
                BC.Add(Actions.GetDitherParams);
                // The loop also ends on disconnect. The getter then returns the last cached
                // parameters, which are a fresh instance after the worker's reset.
                while (!ReadDitherSettingsCompleted && Connected)
                {
                    Thread.Sleep(100);
                }
                return _DitherParameters;
            }
            // Stores the value locally and queues a write. The worker-side helpers below write
            // the whole local copy to the device directly.
            set {
                _DitherParameters = value;
                BC.Add(Actions.SetDitherParams);
            }
        }

        private void _GetDeviceMode()
        {
            // The out arguments write directly into the backing fields of Mode, FirmwareVersion
            // and Pextra.
            ReturnMessage = MG3API.GetDeviceMode(out _Mode, out _FirmwareVersion, out _Pextra);
        }

        private void _GetDeviceInfo()
        {
            ReturnMessage = MG3API.ReadDeviceInfo(out _Info);
        }

        public void SetDithering()
        {
            BC.Add(Actions.SetDithering);
        }

        private void _SetDithering()
        {
            // Toggles enable: any nonzero value becomes 0 and 0 becomes 1. For example, 1 becomes
            // 0 and 0 becomes 1. The whole structure is then written back.
            _DitherParameters.enable = (Convert.ToBoolean(_DitherParameters.enable) ? 0 : 1);
            ReturnMessage = SetDitheringPrms(ref _DitherParameters);
        }

        public void DecreaseDitheringDiameter()
        {
            BC.Add(Actions.DecreaseDitheringDiameter);
        }

        private void _DecreaseDitheringDiameter()
        {
            // Steps the cached diameter by 0.1 with no bounds check and writes it back, for
            // example 2.5 to about 2.4. It starts from whatever was last read or set.
            _DitherParameters.diameter -= 0.1F;
            ReturnMessage = SetDitheringPrms(ref _DitherParameters);
        }

        public bool IsDithering { get { return _IsDithering; } private set { _IsDithering = value; } }
        public void IncreaseDitheringDiameter()
        {
            BC.Add(Actions.IncreaseDitheringDiameter);
        }

        private void _IncreaseDitheringDiameter()
        {
            _DitherParameters.diameter += 0.1F;
            ReturnMessage = SetDitheringPrms(ref _DitherParameters);
        }

        public void DecreaseDitheringExposures()
        {
            BC.Add(Actions.DecreaseDitheringExposures);
        }

        private void _DecreaseDitheringExposures()
        {
            // Lowers the period by one with no lower bound and writes the whole structure back.
            _DitherParameters.period -= 1;
            ReturnMessage = SetDitheringPrms(ref _DitherParameters);
        }

        public void IncreaseDitheringExposures()
        {
            BC.Add(Actions.IncreaseDitheringExposures);
        }

        private void _IncreaseDitheringExposures()
        {
            _DitherParameters.period += 1;
            ReturnMessage = SetDitheringPrms(ref _DitherParameters);
        }

        /// <summary>
        /// The staging field is stored immediately and copied later by the worker. If two calls
        /// land before the worker runs, both queued items apply the later value.
        /// </summary>
        public void SetDitheringDiameter(double Diameter)
        {
            _DitheringDiameter = Diameter;
            BC.Add(Actions.SetDitheringDiameter);
        }

        private void _SetDitheringDiameter()
        {
            // Narrows the staged double to float for the native structure.
            _DitherParameters.diameter = (float)_DitheringDiameter;
            ReturnMessage = SetDitheringPrms(ref _DitherParameters);
        }

        public void SetDitheringExposures(int Exposures)
        {
            _DitheringExposures = Exposures;
            BC.Add(Actions.SetDitheringExposures);
        }

        private void _SetDitheringExposures()
        {
            // Copies the staged count into period at processing time, not at queue time.
            _DitherParameters.period = _DitheringExposures;
            ReturnMessage = SetDitheringPrms(ref _DitherParameters);
        }

        public void ReadDitheringState()
        {
            BC.Add(Actions.ReadDitheringState);
        }

        private void _ReadDitheringState()
        {
            // The frame data is read and printed first. Its contents do not affect the dithering
            // result.
            _ReadLastFrameData();
            int result = 0;
            // result starts at 0, so it stays 0 if the call leaves it unset. The return code is
            // printed, not passed to ReturnMessage.
            Console.WriteLine(ReadDitheringState(out result));
            // Only the low two bits count: 1 or 2 means dithering, and 0 or 3 means not. For
            // example, result 6 gives 6 & 3 = 2, so IsDithering becomes true.
            _IsDithering = ((result & 0x03) > 0 && (result & 0x03) < 0x03);
        }

        private void _ReadCalibration()
        {
            // Both the return code and the structure are only written to the console. No state is
            // kept.
            Console.WriteLine(ReadCalibration(out mg3_calib calib));
            Console.WriteLine(calib);
        }

        private void _ReadLastFrameData()
        {
            mg3_framedata framedata = new mg3_framedata();
            // Set to 1 before the call, as a request flag in the structure passed by reference.
            framedata.need_basic_data = 1;
            Console.WriteLine(ReadLastFrameData(ref framedata));
            Console.WriteLine(framedata);
        }

        /// <summary>
        /// Cancels the worker, then polls every 100 ms until _Connected is false. The worker's
        /// cancel paths clear that flag. The method always returns 0.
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
    }
}
