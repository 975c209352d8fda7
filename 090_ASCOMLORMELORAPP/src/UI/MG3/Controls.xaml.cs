/*
 * Mirrors a LORMELOR3 device in a WPF panel. It connects through MG3API, and then a
 * System.Timers.Timer repeatedly pulls the device's 240 by 320 RGB565 screen buffer and LED states
 * into an image and button colours. Each tick also polls the dither parameters to keep the
 * settings window in step. Mouse presses, keyboard keys and the dithering buttons are forwarded to
 * the device as key press and release pairs or as direct MG3API calls. Connect must run before
 * most members that touch MG3, and Close undoes it by cancelling the token, stopping the timer and
 * dropping the connection. The navigation and manual dithering methods block their thread with
 * sleeps.
 */
using ASCOM.LORMELOR.APP.Classes;
using static ASCOM.LORMELOR.APP.Classes.CC;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;

namespace ASCOM.LORMELOR.APP.UI.MG3
{
    /// <summary>
    /// Interaction logic for Controls.xaml
    /// </summary>
    public partial class Controls : UserControl
    {
        /// <summary>
        /// Null until Connect creates it and again after Close; most other members dereference it
        /// without checking.
        /// </summary>
        private MG3API MG3;
        /// <summary>
        /// Hexadecimal text of the firmware version, filled by Connect and used only to build its
        /// log lines.
        /// </summary>
        private string MG3FWVersion = "";
        /// <summary>
        /// Replaced by ReadDisplayTimer; this first instance is only ever disabled, which lets
        /// Close and btnClose_Click switch it off before the real timer exists.
        /// </summary>
        private System.Timers.Timer timer = new System.Timers.Timer();
        /// <summary>
        /// Start and end colours of the pulsing animation run on the dithering button's foreground
        /// brush.
        /// </summary>
        private static System.Windows.Media.Color AnimationColorDitheringEnabled = System.Windows.Media.Color.FromArgb(255, 79, 218, 98);
        private static System.Windows.Media.Color AnimationColorDitheringActive = System.Windows.Media.Color.FromArgb(255, 46, 119, 55);


        /// <summary>
        /// Runs ReadDisplayTimer, which only creates and starts the timer, so the task ends almost
        /// at once while the timer keeps firing on its own.
        /// </summary>
        internal Task ReadDisplayTask;

        /// <summary>
        /// Colour string for the dithering button; the DitherParams getter and
        /// ToggleDitheringTempDisabled set it through the window's dispatcher, because dependency
        /// properties may only be set on the thread that owns the object.
        /// </summary>
        public static readonly DependencyProperty DitherButtonColorProperty = DependencyProperty.Register("DitherButtonColor", typeof(string),
            typeof(Controls), new PropertyMetadata("#FFDA4F4F"));

        public string DitherButtonColor
        {
            get => (string)GetValue(DitherButtonColorProperty);
            set => SetValue(DitherButtonColorProperty, value);
        }

        /// <summary>
        /// Text for the dithering button with a one-letter default; nothing in this class changes
        /// it.
        /// </summary>
        public static readonly DependencyProperty DitherButtonContentProperty = DependencyProperty.Register("DitherButtonContent", typeof(string),
            typeof(Controls), new PropertyMetadata("D"));

        public string DitherButtonContent
        {
            get => (string)GetValue(DitherButtonContentProperty);
            set => SetValue(DitherButtonContentProperty, value);
        }

        /// <summary>
        /// Set true once UserControl_Loaded has run Connect, whether or not the device answered.
        /// </summary>
        public bool UiLoaded
        {
            get { return _UiLoaded; }
            private set { _UiLoaded = value; }
        }

        /// <summary>
        /// Last dither parameters seen from the device; the DitherParams getter compares each new
        /// reading against it so that only changed values are pushed into the UI.
        /// </summary>
        private mg3_dithparams _DitherParams;
        private Window UI;
        private bool _UiLoaded;
        /// <summary>
        /// Created by each Connect that builds a new MG3API, and cancelled then disposed by Close;
        /// ct is its token and is checked on every timer tick.
        /// </summary>
        private CancellationTokenSource Cancel;
        private CancellationToken ct;
        /// <summary>
        /// Scratch copy of the newest device reading, held until it has been compared with
        /// _DitherParams.
        /// </summary>
        private mg3_dithparams _DitherParamsTmp;

        /// <summary>
        /// Reads straight from the device object, so it requires Connect to have created MG3.
        /// </summary>
        public ushort FirmwareVersion
        {
            get => this.MG3.FirmwareVersion;
        }

        public Controls()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Can be queried at any time: it is false before Connect, after Close, or while the device
        /// object reports itself disconnected.
        /// </summary>
        public bool Connected
        {
            get
            {
                if (this.MG3 == null)
                    return false;

                return this.MG3.Connected;
            }
        }

        /// <summary>
        /// Called on the timer thread; the bitmap is converted and assigned inside
        /// Dispatcher.Invoke because the Image control belongs to the UI thread, and the call
        /// blocks until that is done.
        /// </summary>
        private void UpdateDisplay()
        {
            this.Dispatcher.Invoke(() =>
            {
                MG3Disp.Source = CreateBitmapSourceFromGdiBitmap(ReadDisplay());
            });
        }


        /// <summary>
        /// Turns the device's screen buffer into a GDI bitmap: each 16-bit entry of MG3.Display
        /// becomes one RGB565 pixel, low byte first. It only copies what MG3.Display already holds
        /// and does not query the device itself.
        /// </summary>
        private Bitmap ReadDisplay()
        {
            Bitmap bmp = new Bitmap(240, 320, System.Drawing.Imaging.PixelFormat.Format16bppRgb565);
            System.Drawing.Rectangle bmpRect = new System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height);

            BitmapData bmpData = bmp.LockBits(bmpRect, System.Drawing.Imaging.ImageLockMode.ReadWrite, bmp.PixelFormat);

            IntPtr ptr = bmpData.Scan0;
            // With 240 pixels of 2 bytes each, the stride is 480, already a multiple of 4. So
            // bytes is 480 * 320 = 153600, and the loop below reads 76800 entries, exactly 240 *
            // 320; MG3.Display must hold at least that many.
            int bytes = Math.Abs(bmpData.Stride) * bmp.Height;
            byte[] rgbValues = new byte[bytes];

            Marshal.Copy(ptr, rgbValues, 0, bytes);

            int j = 0;
            for (int i = 0; i < rgbValues.Length; i += 2)
            {
                // Little-endian split: for an entry 0xABCD the byte at i gets 0xCD and the byte at
                // i + 1 gets 0xAB.
                rgbValues[i] = (byte)(this.MG3.Display[j] & 0xFF);
                rgbValues[i + 1] = (byte)((this.MG3.Display[j] & 0xFF00) >> 8);
                j++;
            }

            // Writes the filled buffer back into the bitmap before UnlockBits releases it.
            Marshal.Copy(rgbValues, 0, ptr, bytes);

            bmp.UnlockBits(bmpData);

            return bmp;
        }

        /// <summary>
        /// Wraps the GDI pixels in a WPF BitmapSource of stride times height bytes. The format is
        /// fixed to Bgr565 whatever the bitmap's own pixel format is.
        /// </summary>
        public static BitmapSource CreateBitmapSourceFromGdiBitmap(Bitmap bitmap)
        {
            var rect = new System.Drawing.Rectangle(0, 0, bitmap.Width, bitmap.Height);
            var data = bitmap.LockBits(rect, ImageLockMode.ReadOnly, bitmap.PixelFormat);

            var bitmapSource = BitmapSource.Create(
                data.Width, data.Height,
                bitmap.HorizontalResolution, bitmap.VerticalResolution,
                PixelFormats.Bgr565, // best guess based on default GDI pixel format we created the bitmap with above
                null, //palette
                data.Scan0,
                data.Stride * data.Height,
                data.Stride);

            bitmap.UnlockBits(data);

            return bitmapSource;
        }

        /// <summary>
        /// Maps the twelve LED bytes as six pairs: the even index is the level passed as saturation
        /// and the odd index picks the hue. The pairs colour the ESC and SET text and the four
        /// arrow buttons' background. It runs through Dispatcher.Invoke because the timer thread
        /// calls it.
        /// </summary>
        private void UpdateLeds()
        {
            this.Dispatcher.Invoke(() =>
            {
                this.btnESC.Foreground = GetBtnColor(this.MG3.Leds[0], this.MG3.Leds[1]);
                this.btnSET.Foreground = GetBtnColor(this.MG3.Leds[2], this.MG3.Leds[3]);
                this.btnLEFT.Background = GetBtnColor(this.MG3.Leds[4], this.MG3.Leds[5]);
                this.btnRIGHT.Background = GetBtnColor(this.MG3.Leds[6], this.MG3.Leds[7]);
                this.btnUP.Background = GetBtnColor(this.MG3.Leds[8], this.MG3.Leds[9]);
                this.btnDOWN.Background = GetBtnColor(this.MG3.Leds[10], this.MG3.Leds[11]);
            });
        }

        /// <summary>
        /// Builds a brush from an LED pair. Col 0, 1 or 2 chooses one of three hues, and any other
        /// value falls back to the hue of 0. Saturation is Stauration times 0.1 at full value:
        /// Stauration 5 gives 0.5, and 0 gives 0, which is white whatever the hue.
        /// </summary>
        private System.Windows.Media.Brush GetBtnColor(byte Stauration, int Col)
        {
            HSV HSVCol;
            switch (Col)
            {
                case 0:
                    HSVCol = new HSV(346, Stauration == 0 ? 0 : Stauration * 0.1, 1.0);
                    break;
                case 1:
                    HSVCol = new HSV(284, Stauration == 0 ? 0 : Stauration * 0.1, 1.0);
                    break;
                case 2:
                    HSVCol = new HSV(225, Stauration == 0 ? 0 : Stauration * 0.1, 1.0);
                    break;
                default:
                    HSVCol = new HSV(346, Stauration == 0 ? 0 : Stauration * 0.1, 1.0);
                    break;
            }
            // HSV and HSVToRGB come from the statically imported CC class.
            RGB RGBCol = HSVToRGB(HSVCol);
            return new SolidColorBrush(System.Windows.Media.Color.FromRgb(RGBCol.R, RGBCol.G, RGBCol.B));
        }

        /// <summary>
        /// Each on-screen button sends SendKey with false on press and true on release, so holding
        /// the mouse down keeps the device key held until the button is let go.
        /// </summary>
        private void btnESC_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.ESC, false);
        }

        private void btnESC_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.ESC, true);
        }

        private void btnSET_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.SET, false);
        }

        private void btnSET_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.SET, true);
        }

        private void btnUP_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.UP, false);
        }

        private void btnUP_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.UP, true);
        }

        private void btnDOWN_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.DOWN, false);
        }

        private void btnDOWN_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.DOWN, true);
        }

        private void btnLEFT_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.LEFT, false);
        }

        private void btnLEFT_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.LEFT, true);
        }

        private void btnRIGHT_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.RIGHT, false);
        }

        private void btnRIGHT_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            this.MG3.SendKey(MG3API.Keys.RIGHT, true);
        }

        private void btnDithering_Click(object sender, RoutedEventArgs e)
        {
            this.MG3.SetDithering();
        }

        /// <summary>
        /// Shows the log window, or only brings it forward if it is already visible.
        /// </summary>
        private void btnLog_Click(object sender, RoutedEventArgs e)
        {
            if (MainWindow.L.IsVisible)
                MainWindow.L.Focus();
            else
                MainWindow.L.Show();
        }

        /// <summary>
        /// Opens the log folder path with the shell's default handler.
        /// </summary>
        private void btnLogFolder_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start(MainWindow.LogPath);
        }

        /// <summary>
        /// Before first showing the settings window, reads DitherParams when connected, so that any
        /// device values that differ from the last ones seen are written into the window's
        /// controls.
        /// </summary>
        private void btnSettings_Click(object sender, RoutedEventArgs e)
        {
            if (!MainWindow.S.IsVisible)
            {
                if (this.MG3.Connected)
                {
                    // Read only for the getter's side effect; the value itself is discarded.
                    var test = DitherParams;
                }

                MainWindow.S.Show();
            }
            else
                MainWindow.S.Focus();
        }

        /// <summary>
        /// Shows or focuses the about window when it exists; otherwise opens an online help page in
        /// the default browser.
        /// </summary>
        private void btnAbout_Click(object sender, RoutedEventArgs e)
        {
            if (MainWindow.A != null)
            {
                if (!MainWindow.A.IsVisible)
                    MainWindow.A.Show();
                else
                    MainWindow.A.Focus();
            }
            else
                System.Diagnostics.Process.Start("https://guider-help.example/3/help/1.1/");
        }

        /// <summary>
        /// UI is the hosting window found in UserControl_Loaded, so this and btnClose_Click require
        /// the control to have been loaded.
        /// </summary>
        private void btnMinimize_Click(object sender, RoutedEventArgs e)
        {
            this.UI.WindowState = WindowState.Minimized;
        }

        /// <summary>
        /// Closing the window stops the timer so that no further tick updates it; the device
        /// connection itself is left to Close.
        /// </summary>
        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            var MessageResult = MessageBox.Show("When you close the User Interface you cannot reopen it until you disconnect and reconnect LORMELOR.APP\n\rAre you sure you want to close the User Interface?",
            "Closing User Interface", MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (MessageResult == MessageBoxResult.Yes)
            {
                timer.Enabled = false;
                if (this.ReadDisplayTask != null)
                    this.ReadDisplayTask.Dispose();
                this.UI.Close();
            }
        }

        /// <summary>
        /// Does nothing when a device object already exists, so repeated calls have no effect until
        /// Close sets MG3 back to null. Only when the new MG3API reports connected are the firmware
        /// logged, the refresh timer started and the settings window seeded from DitherParams.
        /// </summary>
        public void Connect()
        {
            if (this.MG3 == null)
            {
                MainWindow.logger.Info("Connecting to LORMELOR3");
                Cancel = new CancellationTokenSource();
                ct = Cancel.Token;
                this.MG3 = new MG3API();
                if (this.MG3.Connected)
                {
                    // Firmware is printed as hex with a dot after the first digit: a version of
                    // 0x123 becomes "123" and is logged as 1.23, while a single-digit version logs
                    // with nothing after the dot.
                    this.MG3FWVersion = this.MG3.FirmwareVersion.ToString("X");
                    MainWindow.tl?.LogMessage("MG3UI", string.Format("LORMELOR3 FW {0}.{1}", this.MG3FWVersion[0], this.MG3FWVersion.Substring(1, this.MG3FWVersion.Length - 1)));
                    MainWindow.logger.Info("LORMELOR3 FW " + this.MG3FWVersion[0].ToString() + "." + this.MG3FWVersion.Substring(1, this.MG3FWVersion.Length - 1));
                    MainWindow.logger.Info("LORMELOR3 Mode " + this.MG3.Mode.ToString());
                    // The token given to Task.Run only prevents the task if cancelled before it
                    // starts; later cancellation reaches the timer through the ct check in
                    // UpdateUi.
                    this.ReadDisplayTask = Task.Run(() => {
                        this.ReadDisplayTimer();
                    }, ct);
                    // Read only for its side effect of filling the settings window and button
                    // colour from the device.
                    var test = DitherParams;
                }
                else
                {
                    // MG3 stays non-null here, so a later Connect will not retry until Close
                    // resets it.
                    MainWindow.logger.Error("LORMELOR3 is powered off");
                    Console.WriteLine("MG3 offline");
                }
            }
        }

        /// <summary>
        /// Runs when WPF loads the control: it records the hosting window, shows a blank 240 by 320
        /// placeholder, then connects. UiLoaded becomes true even if the device is off.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            this.UI = Window.GetWindow(this);
            this.Dispatcher.Invoke(() =>
            {
                MG3Disp.Source = CreateBitmapSourceFromGdiBitmap(new Bitmap(240, 320));
            });
            this.Connect();
            UiLoaded = true;
        }

        private void ReadDisplayTimer()
        {
            // Ticks every RefreshTime plus 50 ms; with a RefreshTime of 200 the interval is 250
            // ms. AutoReset repeats it until it is disabled, and Elapsed runs on a thread pool
            // thread, hence the Dispatcher calls in the update methods.
            this.timer = new System.Timers.Timer(this.MG3.RefreshTime + 50); //50ms buffer time for device to respond
            this.timer.Elapsed += UpdateUi;
            this.timer.AutoReset = true;
            this.timer.Enabled = true;
        }

        /// <summary>
        /// One refresh cycle. Cancellation and disconnection both switch the timer off, so
        /// refreshing stops until a later Connect makes a new timer.
        /// </summary>
        private void UpdateUi(object source, ElapsedEventArgs e)
        {
            if (ct.IsCancellationRequested)
            {
                timer.Enabled = false;
                ct.ThrowIfCancellationRequested();
                return;
            }

            if (!this.MG3.Connected)
            {
                timer.Enabled = false;
                MainWindow.logger.Error("LORMELOR3 is offline");
                return;
            }

            // MG3.UpdateDisplay runs before the local UpdateDisplay, which only copies
            // MG3.Display, so the picture reflects this tick's call. Then come the LEDs, and
            // finally reading DitherParams pushes any changed dither settings to the UI.
            this.MG3.UpdateDisplay();
            this.UpdateDisplay();
            this.UpdateLeds();
            var test = DitherParams;
        }


        /// <summary>
        /// The getter polls the device and returns a default struct when disconnected; the setter
        /// writes straight to the device. The setter leaves _DitherParams alone, so the next getter
        /// call sees the difference and refreshes the settings window and button.
        /// </summary>
        public mg3_dithparams DitherParams
        {
            get
            {
                if (!this.MG3.Connected)
                    return new mg3_dithparams();
                _DitherParamsTmp = this.MG3.DitherParameter;
                // Only these three fields are compared, and the UI is touched only when one of
                // them changes, so polling on every tick does not rewrite the settings controls
                // with the same values.
                if (_DitherParams.diameter != _DitherParamsTmp.diameter ||
                    _DitherParams.enable != _DitherParamsTmp.enable ||
                    _DitherParams.period != _DitherParamsTmp.period)
                {
                    this._DitherParams = _DitherParamsTmp;

                    // The settings window and this control's window are each updated through their
                    // own dispatcher. Enable 0 turns the toggle off, and any other value turns it
                    // on.
                    MainWindow.S.Dispatcher.Invoke(() =>
                    {
                        MainWindow.S.tbDithering.IsToggled = _DitherParams.enable == 0 ? false : true;
                        MainWindow.S.DitherAfterNExposures.Value = _DitherParams.period;
                        MainWindow.S.Diameter.Value = _DitherParams.diameter;
                    });
                    this.UI.Dispatcher.Invoke(() =>
                    {
                        // The button colour follows the same rule: one string for enable 0 and
                        // another for any non-zero value.
                        this.DitherButtonColor = _DitherParams.enable == 0 ? "#FFDA4F4F" : "#FF4FDA62";
                    });
                }
                return this._DitherParams;
            }
            set
            {
                this.MG3.DitherParameter = value;
                MainWindow.logger.Info("Dither settings saved");
            }
        }

        /// <summary>
        /// Pulses the dithering button's foreground brush between the two animation colours, 0.5 s
        /// each way with AutoReverse, so one full cycle takes 1 s. It repeats until
        /// StopDitheringAnimation clears it.
        /// </summary>
        public void StartDitheringAnimation(MainWindow UI)
        {
            this.Dispatcher.Invoke(() =>
            {
                ColorAnimation ca = new ColorAnimation();
                ca.From = AnimationColorDitheringEnabled;
                ca.To = AnimationColorDitheringActive;
                ca.Duration = new Duration(TimeSpan.FromSeconds(0.5));
                ca.RepeatBehavior = RepeatBehavior.Forever;
                ca.AutoReverse = true;
                this.btnDithering.Foreground.BeginAnimation(System.Windows.Media.SolidColorBrush.ColorProperty, ca);
            });
        }

        /// <summary>
        /// Passing null as the animation removes it, so the brush returns to its non-animated
        /// colour.
        /// </summary>
        public void StopDitheringAnimation(MainWindow UI)
        {
            this.Dispatcher.Invoke(() =>
            {
                this.btnDithering.Foreground.BeginAnimation(System.Windows.Media.SolidColorBrush.ColorProperty, null);
            });
        }

        /// <summary>
        /// Write-only bridge for keyboard presses. The arrow keys, Return and Escape map to UP,
        /// DOWN, LEFT, RIGHT, SET and ESC, and any other key is ignored. SendKeyUp must follow with
        /// the same key to release it.
        /// </summary>
        public Key SendKeyDown
        {
            set
            {
                switch (value)
                {
                    case Key.Up:
                        this.MG3.SendKey(MG3API.Keys.UP, false);
                        break;
                    case Key.Down:
                        this.MG3.SendKey(MG3API.Keys.DOWN, false);
                        break;
                    case Key.Left:
                        this.MG3.SendKey(MG3API.Keys.LEFT, false);
                        break;
                    case Key.Right:
                        this.MG3.SendKey(MG3API.Keys.RIGHT, false);
                        break;
                    case Key.Return:
                        this.MG3.SendKey(MG3API.Keys.SET, false);
                        break;
                    case Key.Escape:
                        this.MG3.SendKey(MG3API.Keys.ESC, false);
                        break;
                }
            }
        }

        public Key SendKeyUp
        {
            set
            {
                switch (value)
                {
                    case Key.Up:
                        this.MG3.SendKey(MG3API.Keys.UP, true);
                        break;
                    case Key.Down:
                        this.MG3.SendKey(MG3API.Keys.DOWN, true);
                        break;
                    case Key.Left:
                        this.MG3.SendKey(MG3API.Keys.LEFT, true);
                        break;
                    case Key.Right:
                        this.MG3.SendKey(MG3API.Keys.RIGHT, true);
                        break;
                    case Key.Return:
                        this.MG3.SendKey(MG3API.Keys.SET, true);
                        break;
                    case Key.Escape:
                        this.MG3.SendKey(MG3API.Keys.ESC, true);
                        break;
                }
            }
        }

        /// <summary>
        /// Forwards to the device; AgStart sets the reference point before starting, so the value
        /// applies to this start.
        /// </summary>
        public void AgStop()
        {
            this.MG3.AgStop();
        }
        public void AgStart(int NewRefPoint)
        {
            // The int is cast without a range check, so the caller must pass a value defined by
            // MG3API.AgNewReferencePoint.
            this.MG3.AgRefPoint = (MG3API.AgNewReferencePoint)NewRefPoint;
            this.MG3.AgStart();
        }

        /// <summary>
        /// Performs one navigation step toward a target screen by reading colours off the mirrored
        /// display. The luminance of pixel (76, 0) selects a case, and most cases send one 50 ms
        /// key tap and return false, so the step must be repeated to continue. It returns true when
        /// the target is recognised or when no case matches.
        /// </summary>
        internal bool GoToManualGuiding()
        {
            System.Drawing.Color col = ReadDisplay().GetPixel(76, 0);
            // Weighted luminance rounded to four places; the weights sum to 1, so a pixel with all
            // three channels at 255 gives exactly 255, and only such a pixel does.
            double lum = Math.Round(0.2126 * col.R + 0.7152 * col.G + 0.0722 * col.B, 4);
            // Matching is exact on the rounded double, so a display colour that differs even
            // slightly falls through to default.
            switch (lum)
            {
                //Default
                case 54.213:
                    Console.WriteLine("Preset default");
                    Console.WriteLine("Menu is showing and Guiding is highlighted");
                    // A second probe lower in the same column tells apart the two sub-states of
                    // this screen: SET is tapped on an exact match, DOWN otherwise.
                    col = ReadDisplay().GetPixel(76, 60);
                    lum = Math.Round(0.2126 * col.R + 0.7152 * col.G + 0.0722 * col.B, 4);
                    if (lum == 255)
                    {
                        // Press, hold 50 ms, release: the short key tap used throughout this
                        // method.
                        MG3.SendKey(MG3API.Keys.SET, false);
                        Thread.Sleep(50);
                        MG3.SendKey(MG3API.Keys.SET, true);
                    }
                    else
                    {
                        MG3.SendKey(MG3API.Keys.DOWN, false);
                        Thread.Sleep(50);
                        MG3.SendKey(MG3API.Keys.DOWN, true);
                    }
                    break;
                case 7.0158:
                    Console.WriteLine("Preset default");
                    Console.WriteLine("Menu is showing and Guiding is not highlighted");
                    MG3.SendKey(MG3API.Keys.LEFT, false);
                    Thread.Sleep(50);
                    MG3.SendKey(MG3API.Keys.LEFT, true);
                    break;
                case 52.5122:
                    Console.WriteLine("Preset default");
                    Console.WriteLine("Menu is not showing");
                    // Probe at (76, 282): an exact match means the target is reached, the second
                    // value needs one DOWN, and anything else leads to SwitchTab.
                    col = ReadDisplay().GetPixel(76, 282);
                    lum = Math.Round(0.2126 * col.R + 0.7152 * col.G + 0.0722 * col.B, 4);
                    if (lum == 255)
                    { 
                        Console.WriteLine("We are now at the right place");
                        return true;
                    }
                    else if (lum == 120.5854)
                    {
                        Console.WriteLine("We are in the right tab but must go down");
                        MG3.SendKey(MG3API.Keys.DOWN, false);
                        Thread.Sleep(50);
                        MG3.SendKey(MG3API.Keys.DOWN, true);
                    }
                    else
                    {
                        Console.WriteLine("We are somewhere within the Guiding tab");

                        SwitchTab();
                    }
                    break;
                // These tab cases only tap ESC to back out, leaving the next step to recognise the
                // resulting screen.
                case 139.0514:
                    Console.WriteLine("Preset day");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the AutoExposure Tab");
                    MG3.SendKey(MG3API.Keys.ESC, false);
                    Thread.Sleep(50);
                    MG3.SendKey(MG3API.Keys.ESC, true);
                    break;
                case 110.1408:
                    Console.WriteLine("Preset day");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the Imageing Tab");
                    MG3.SendKey(MG3API.Keys.ESC, false);
                    Thread.Sleep(50);
                    MG3.SendKey(MG3API.Keys.ESC, true);
                    break;
                case 76.1456:
                    Console.WriteLine("Preset day");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the Setup Tab");
                    MG3.SendKey(MG3API.Keys.ESC, false);
                    Thread.Sleep(50);
                    MG3.SendKey(MG3API.Keys.ESC, true);
                    break;
                //Red
                case 40.1814:
                    // The red and amber groups repeat the structure of the default group with
                    // their own expected values at the same pixel positions.
                    Console.WriteLine("Preset red");
                    Console.WriteLine("Menu is showing and Guiding is highlighted");
                    col = ReadDisplay().GetPixel(76, 60);
                    lum = Math.Round(0.2126 * col.R + 0.7152 * col.G + 0.0722 * col.B, 4);
                    if (lum == 143.3336)
                    {
                        MG3.SendKey(MG3API.Keys.SET, false);
                        Thread.Sleep(50);
                        MG3.SendKey(MG3API.Keys.SET, true);
                    }
                    else
                    {
                        MG3.SendKey(MG3API.Keys.DOWN, false);
                        Thread.Sleep(50);
                        MG3.SendKey(MG3API.Keys.DOWN, true);
                    }
                    break;
                case 5.1024:
                    Console.WriteLine("Preset red");
                    Console.WriteLine("Menu is showing and Guiding is not highlighted");
                    this.MG3.SendKey(MG3API.Keys.LEFT, false);
                    Thread.Sleep(50);
                    this.MG3.SendKey(MG3API.Keys.LEFT, true);
                    break;
                case 38.4806:
                    Console.WriteLine("Preset red");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the Guiding tab");
                    col = ReadDisplay().GetPixel(76, 282);
                    lum = Math.Round(0.2126 * col.R + 0.7152 * col.G + 0.0722 * col.B, 4);
                    if (lum == 143.3336)
                    {
                        Console.WriteLine("We are now at the right place");
                        return true;
                    }
                    else if (lum == 65.9306)
                    {
                        Console.WriteLine("We are in the right tab but must go down");
                        MG3.SendKey(MG3API.Keys.DOWN, false);
                        Thread.Sleep(50);
                        MG3.SendKey(MG3API.Keys.DOWN, true);
                    }
                    else
                    {
                        Console.WriteLine("We are somewhere within the Guiding tab");

                        SwitchTab();
                    }
                    break;
                case 79.2852:
                    Console.WriteLine("Preset red");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the AutoExposure Tab");
                    MG3.SendKey(MG3API.Keys.ESC, false);
                    Thread.Sleep(50);
                    MG3.SendKey(MG3API.Keys.ESC, true);
                    break;
                case 61.4670:
                    Console.WriteLine("Preset red");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the Imageing Tab");
                    MG3.SendKey(MG3API.Keys.ESC, false);
                    Thread.Sleep(50);
                    MG3.SendKey(MG3API.Keys.ESC, true);
                    break;
                case 41.0014:
                    Console.WriteLine("Preset red");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the Setup Tab");
                    MG3.SendKey(MG3API.Keys.ESC, false);
                    Thread.Sleep(50);
                    MG3.SendKey(MG3API.Keys.ESC, true);
                    break;
                //Amber
                case 57.3462:
                    Console.WriteLine("Preset amber");
                    Console.WriteLine("Menu is showing and Guiding is highlighted");
                    col = ReadDisplay().GetPixel(76, 60);
                    lum = Math.Round(0.2126 * col.R + 0.7152 * col.G + 0.0722 * col.B, 4);
                    if (lum == 175.5176)
                    {
                        MG3.SendKey(MG3API.Keys.SET, false);
                        Thread.Sleep(50);
                        MG3.SendKey(MG3API.Keys.SET, true);
                    }
                    else
                    {
                        MG3.SendKey(MG3API.Keys.DOWN, false);
                        Thread.Sleep(50);
                        MG3.SendKey(MG3API.Keys.DOWN, true);
                    }
                    break;
                case 7.9632:
                    Console.WriteLine("Preset amber");
                    Console.WriteLine("Menu is showing and Guiding is not highlighted");
                    this.MG3.SendKey(MG3API.Keys.LEFT, false);
                    Thread.Sleep(50);
                    this.MG3.SendKey(MG3API.Keys.LEFT, true);
                    break;
                case 52.7846:
                    Console.WriteLine("Preset amber");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the Guiding Tab");
                    col = ReadDisplay().GetPixel(76, 282);
                    lum = Math.Round(0.2126 * col.R + 0.7152 * col.G + 0.0722 * col.B, 4);
                    if (lum == 175.5176)
                    {
                        Console.WriteLine("We are now at the right place");
                        return true;
                    }
                    else if (lum == 83.8106)
                    {
                        Console.WriteLine("We are in the right tab but must go down");
                        MG3.SendKey(MG3API.Keys.DOWN, false);
                        Thread.Sleep(50);
                        MG3.SendKey(MG3API.Keys.DOWN, true);
                    }
                    else
                    {
                        Console.WriteLine("We are somewhere within the Guiding tab");

                        SwitchTab();
                    }
                    break;
                case 100.026:
                    Console.WriteLine("Preset amber");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the AutoExposure Tab");
                    MG3.SendKey(MG3API.Keys.ESC, false);
                    Thread.Sleep(50);
                    MG3.SendKey(MG3API.Keys.ESC, true);
                    break;
                case 72.9102:
                    Console.WriteLine("Preset amber");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the Imageing Tab");
                    MG3.SendKey(MG3API.Keys.ESC, false);
                    Thread.Sleep(50);
                    MG3.SendKey(MG3API.Keys.ESC, true);
                    break;
                case 49.5838:
                    Console.WriteLine("Preset amber");
                    Console.WriteLine("Menu is not showing");
                    Console.WriteLine("We are in the Setup Tab");
                    MG3.SendKey(MG3API.Keys.ESC, false);
                    Thread.Sleep(50);
                    MG3.SendKey(MG3API.Keys.ESC, true);
                    break;

                // An unrecognised first pixel returns true after logging an error, the same result
                // as reaching the target, so the return value alone does not tell the two apart.
                default:
                    System.Console.WriteLine("Unknown preset and unknown window");
                    MainWindow.logger.Error("Could not navigate to calibration window.. skipping dithering.");
                    return true;
            }
            // Reached after every key step; false means the screen has changed and must be read
            // again.
            return false;
        }

        /// <summary>
        /// Key chord: ESC is held down while LEFT is tapped, with 50 ms gaps, and is released last
        /// so it stays held across the LEFT press.
        /// </summary>
        internal void SwitchTab()
        {
            MG3.SendKey(MG3API.Keys.ESC, false);
            Thread.Sleep(50);
            MG3.SendKey(MG3API.Keys.LEFT, false);
            Thread.Sleep(50);
            MG3.SendKey(MG3API.Keys.LEFT, true);
            Thread.Sleep(50);
            MG3.SendKey(MG3API.Keys.ESC, true);
        }

        /// <summary>
        /// Starts device-side dithering and blocks, re-reading the state every 100 ms, until
        /// IsDithering turns false.
        /// </summary>
        internal void Dither()
        {
            this.MG3.StartDithering();
            while (this.MG3.IsDithering)
            {
                this.MG3.ReadDitheringState();
                Thread.Sleep(100);
            }
        }

        /// <summary>
        /// Dithers by moving through key presses: SET is tapped first, then one or two arrow keys
        /// are held for a random time scaled by the dither diameter, and ESC is tapped to finish.
        /// The call blocks for the longest hold plus the taps.
        /// </summary>
        internal void ManualDither()
        {
            Random r = new Random();
            MainWindow.logger.Info("Start manual dithering");
            MG3.SendKey(MG3API.Keys.SET, false);
            Thread.Sleep(50);
            MG3.SendKey(MG3API.Keys.SET, true);

            int duration1 = 0;
            int duration2 = 0;
            // r.Next(1, 99) yields 1 to 98, with 49 even and 49 odd values, so a diagonal and a
            // single direction are equally likely.
            if (r.Next(1, 99) % 2 == 0)
            {
                // r.Next(1, 5) yields 1 to 4, one value per diagonal; Parallel.Invoke holds both
                // keys at once and returns when both holds end.
                switch (r.Next(1, 5))
                {
                    case 1: // up/left
                        // Each hold lasts r.Next(100, 500) ms, which is 100 to 499, times the
                        // diameter truncated to int: 250 with a diameter of 3.0 gives 750 ms, and
                        // a diameter below 1 gives 0 ms. Each lambda reads DitherParams again,
                        // which queries the device.
                        Parallel.Invoke(
                            () => { duration1 = r.Next(100, 500) * (int)this.DitherParams.diameter; MainWindow.logger.Info("Dithering direction: " + MG3API.Keys.UP.ToString() + ", duration: " + duration1.ToString() + "ms"); this.SendKeyWithDuration(MG3API.Keys.UP, duration1); },
                            () => { duration2 = r.Next(100, 500) * (int)this.DitherParams.diameter; MainWindow.logger.Info("Dithering direction: " + MG3API.Keys.LEFT.ToString() + ", duration: " + duration2.ToString() + "ms"); this.SendKeyWithDuration(MG3API.Keys.LEFT, duration2); }
                        );
                        break;
                    case 3: // up/right
                        Parallel.Invoke(
                            () => { duration1 = r.Next(100, 500) * (int)this.DitherParams.diameter; MainWindow.logger.Info("Dithering direction: " + MG3API.Keys.UP.ToString() + ", duration: " + duration1.ToString() + "ms"); this.SendKeyWithDuration(MG3API.Keys.UP, duration1); },
                            () => { duration2 = r.Next(100, 500) * (int)this.DitherParams.diameter; MainWindow.logger.Info("Dithering direction: " + MG3API.Keys.RIGHT.ToString() + ", duration: " + duration2.ToString() + "ms"); this.SendKeyWithDuration(MG3API.Keys.RIGHT, duration2); }
                        );
                        break;
                    case 4: // down/left
                        Parallel.Invoke(
                            () => { duration1 = r.Next(100, 500) * (int)this.DitherParams.diameter; MainWindow.logger.Info("Dithering direction: " + MG3API.Keys.DOWN.ToString() + ", duration: " + duration1.ToString() + "ms"); this.SendKeyWithDuration(MG3API.Keys.DOWN, duration1); },
                            () => { duration2 = r.Next(100, 500) * (int)this.DitherParams.diameter; MainWindow.logger.Info("Dithering direction: " + MG3API.Keys.LEFT.ToString() + ", duration: " + duration2.ToString() + "ms"); this.SendKeyWithDuration(MG3API.Keys.LEFT, duration2); }
                        );
                        break;
                    case 2: // down/right
                        Parallel.Invoke(
                            () => { duration1 = r.Next(100, 500) * (int)this.DitherParams.diameter; MainWindow.logger.Info("Dithering direction: " + MG3API.Keys.DOWN.ToString() + ", duration: " + duration1.ToString() + "ms"); this.SendKeyWithDuration(MG3API.Keys.DOWN, duration1); },
                            () => { duration2 = r.Next(100, 500) * (int)this.DitherParams.diameter; MainWindow.logger.Info("Dithering direction: " + MG3API.Keys.RIGHT.ToString() + ", duration: " + duration2.ToString() + "ms"); this.SendKeyWithDuration(MG3API.Keys.RIGHT, duration2); }
                        );
                        break;
                    default:
                        break;
                }
            }
            else
            {
                duration1 = r.Next(100, 500) * (int)this.DitherParams.diameter;
                // r.Next(2, 5) yields 2, 3 or 4, cast straight to MG3API.Keys, so only the keys
                // with those numeric values can be chosen here.
                int rand = r.Next(2, 5);
                MainWindow.logger.Info("Dithering direction: " + ((MG3API.Keys)rand).ToString() + ", duration: " + duration1.ToString() + "ms");
                this.SendKeyWithDuration((MG3API.Keys)rand, duration1);
            }
            // The ESC tap closes the sequence opened by the SET tap above.
            MG3.SendKey(MG3API.Keys.ESC, false);
            Thread.Sleep(50);
            MG3.SendKey(MG3API.Keys.ESC, true);
            MainWindow.logger.Info("Completed manual dithering");
        }

        /// <summary>
        /// Holds one key for Duration milliseconds, blocking the calling thread for that long.
        /// </summary>
        void SendKeyWithDuration(MG3API.Keys Direction, int Duration)
        {
            this.MG3.SendKey(Direction, false);
            Thread.Sleep(Duration);
            this.MG3.SendKey(Direction, true);
        }

        /// <summary>
        /// Same pulse as the overload that takes a MainWindow, run on this control's dispatcher.
        /// </summary>
        public void StartDitheringAnimation()
        {
            this.Dispatcher.Invoke(() =>
            {
                ColorAnimation ca = new ColorAnimation();
                ca.From = AnimationColorDitheringEnabled;
                ca.To = AnimationColorDitheringActive;
                ca.Duration = new Duration(TimeSpan.FromSeconds(0.5));
                ca.RepeatBehavior = RepeatBehavior.Forever;
                ca.AutoReverse = true;
                this.btnDithering.Foreground.BeginAnimation(System.Windows.Media.SolidColorBrush.ColorProperty, ca);
            });
        }
        public void StopDitheringAnimation()
        {
            this.Dispatcher.Invoke(() =>
            {
                this.btnDithering.Foreground.BeginAnimation(System.Windows.Media.SolidColorBrush.ColorProperty, null);
            });
        }

        /// <summary>
        /// Acts only when the device's enable value is 0xFF. One colour string marks dithering as
        /// temporarily disabled, and the other matches the enabled colour set by the DitherParams
        /// getter. Because the getter rewrites the colour only when the parameters change, the
        /// disabled colour stays until then.
        /// </summary>
        public void ToggleDitheringTempDisabled(bool Disable)
        {
            if (this.DitherParams.enable == 0xFF)
            {
                this.UI.Dispatcher.Invoke(() =>
                {
                    this.DitherButtonColor = Disable ? "#FFD8D850" : "#FF4FDA62";
                });
            }
        }

        public void DecreaseDitheringDiameter()
        {
            this.MG3.DecreaseDitheringDiameter();
        }

        public void IncreaseDitheringDiameter()
        {
            this.MG3.IncreaseDitheringDiameter();
        }

        /// <summary>
        /// The token is cancelled and the timer stopped before waiting, so later ticks stop and do
        /// not reach the device while the connection closes. When connected, the task is awaited by
        /// polling every 100 ms. Setting MG3 to null lets a later Connect create a fresh device
        /// object and token source.
        /// </summary>
        public void Close()
        {
            this.Cancel.Cancel();
            this.timer.Enabled = false;
            if (this.Connected)
            {
                while (!this.ReadDisplayTask.IsCompleted)
                {
                    Thread.Sleep(100);
                }
                if (this.ReadDisplayTask != null)
                    this.ReadDisplayTask.Dispose();
            }
            this.MG3.CloseConnection();
            this.MG3 = null;
            this.Cancel.Dispose();
        }

        /// <summary>
        /// Thin forwards to MG3API, each needing the device object created by Connect.
        /// </summary>
        public void SetDithering()
        {
            this.MG3.SetDithering();
        }
        public void IncreaseDitheringExposures()
        {
            this.MG3.IncreaseDitheringExposures();
        }
        public void DecreaseDitheringExposures()
        {
            this.MG3.DecreaseDitheringExposures();
        }
        public void SetDitheringExposures(int Exposures)
        {
            this.MG3.SetDitheringExposures(Exposures);
        }
        public void SetDitheringDiameter(double Diameter)
        {
            this.MG3.SetDitheringDiameter(Diameter);
        }
    }
}
