/*
 * Connects to the MG2 device when the control loads, mirrors its 128x64 display and six LEDs into
 * the UI on a repeating timer, and forwards key and mouse presses to it as key-down/key-up
 * commands. UserControl_Loaded captures the host window, shows a blank display image, then calls
 * Connect. Connect creates the cancellation token and the MG2API instance, logs the firmware
 * version and starts a task that only builds the timer. Each UpdateUi tick runs on a timer thread,
 * refreshes device state, redraws display and LEDs through Dispatcher.Invoke, and re-reads
 * DitherParams so changed dither settings reach the UI. Close cancels, stops the timer and closes
 * the connection.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;


using System.Threading;
using System.Windows.Media.Animation;
using ASCOM.LORMELOR.APP.Classes;
using System.Diagnostics;


namespace ASCOM.LORMELOR.APP.UI.MG2
{
    /// <summary>
    /// Interaktionslogik für Controls.xaml
    /// </summary>
    public partial class Controls : UserControl
    {
        
        /// <summary>
        /// Created in Connect and set to null in Close, so every member that touches it may only be
        /// used between those two calls.
        /// </summary>
        MG2API MG2;
        /// <summary>
        /// Runs ReadDisplayTimer, which returns as soon as the timer is set up; the task finishing
        /// says nothing about pending UpdateUi ticks.
        /// </summary>
        internal Task ReadDisplayTask;
        /// <summary>
        /// Host window found in UserControl_Loaded; used to minimize and close it and for its
        /// Dispatcher in the DitherParams getter.
        /// </summary>
        Window UI;
        bool _UiLoaded = false;

        /// <summary>
        /// End colors of the pulsing foreground animation on the dithering button.
        /// </summary>
        private static Color AnimationColorDitheringEnabled = Color.FromArgb(255, 79, 218, 98);
        private static Color AnimationColorDitheringActive = Color.FromArgb(255, 46, 119, 55);

        /// <summary>
        /// Starts with size null so the equality check in the DitherParams getter fails on the
        /// first read and the UI is always updated once.
        /// </summary>
        mg2_dithparams _DitherParams = new mg2_dithparams { size = null };
        /// <summary>
        /// Latest settings read from the device, compared against the cached _DitherParams.
        /// </summary>
        mg2_dithparams _DitherParamsTmp;

        // Thread
        CancellationTokenSource Cancel;
        /// <summary>
        /// Token of Cancel, handed to Task.Run and polled at the start of each UpdateUi tick.
        /// </summary>
        CancellationToken ct;

        /// <summary>
        /// Color string for the dithering button; the default equals the value the DitherParams
        /// getter writes when dithering is disabled.
        /// </summary>
        public static readonly DependencyProperty DitherButtonColorProperty = DependencyProperty.Register(
            "DitherButtonColor",
            typeof(String),
            typeof(Controls),
            new PropertyMetadata("#FFDA4F4F")
        );
        public string DitherButtonColor
        {
            set { SetValue(DitherButtonColorProperty, value); }
            get { return (String)GetValue(DitherButtonColorProperty); }
        }

        /// <summary>
        /// Text shown on the dithering button, default "D".
        /// </summary>
        public static readonly DependencyProperty DitherButtonContentProperty = DependencyProperty.Register(
            "DitherButtonContent",
            typeof(String),
            typeof(Controls),
            new PropertyMetadata("D")
        );
        public string DitherButtonContent
        {
            set { SetValue(DitherButtonContentProperty, value); }
            get { return (String)GetValue(DitherButtonContentProperty); }
        }

        public Controls()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Read live from the device object on each access, not cached.
        /// </summary>
        public bool Connected
        {           
            get { return (MG2.Connected); }      
        }

        /// <summary>
        /// Becomes true at the end of UserControl_Loaded, after Connect returns whether or not the
        /// device answered.
        /// </summary>
        public bool UiLoaded
        {
            private set { _UiLoaded = value; }
            get { return (_UiLoaded); }
        }

        /// <summary>
        /// Write-only: maps arrow keys, Enter and Escape to device keys with false as the second
        /// argument, the same value the mouse-down handlers send; any other key is ignored.
        /// </summary>
        public Key SendKeyDown
        {
            set
            {
                switch (value)
                {
                    
                    
                    // -- LORMELOR Keys
                    case Key.Up:     MG2.SendKey(MG2API.Keys.UP, false); break;
                    case Key.Down:   MG2.SendKey(MG2API.Keys.DOWN, false); break;
                    case Key.Left:   MG2.SendKey(MG2API.Keys.LEFT, false); break;
                    case Key.Right:  MG2.SendKey(MG2API.Keys.RIGHT, false); break;
                    case Key.Enter:  MG2.SendKey(MG2API.Keys.SET, false); break;
                    case Key.Escape: MG2.SendKey(MG2API.Keys.ESC, false); break;

                    default: break;
                   
                }
            }
        }

        /// <summary>
        /// Counterpart of SendKeyDown, sending true for the same six keys, as the mouse-up handlers
        /// do.
        /// </summary>
        public Key SendKeyUp
        {
            set
            {
                switch (value)
                {
                    
                    // -- LORMELOR Keys
                    case Key.Up:     MG2.SendKey(MG2API.Keys.UP, true); break;
                    case Key.Down:   MG2.SendKey(MG2API.Keys.DOWN, true); break;
                    case Key.Left:   MG2.SendKey(MG2API.Keys.LEFT, true); break;
                    case Key.Right:  MG2.SendKey(MG2API.Keys.RIGHT, true); break;
                    case Key.Enter:  MG2.SendKey(MG2API.Keys.SET, true); break;
                    case Key.Escape: MG2.SendKey(MG2API.Keys.ESC, true); break;

                    default: break;

                }

            }
        }

        /// <summary>
        /// Getter returns a default struct when disconnected, without touching the cache. Otherwise
        /// it reads the device and compares both size elements, enable and mode with the cache; if
        /// all match it returns the cache with no UI work, else it stores the new values and pushes
        /// them to the settings window and the button color.
        /// </summary>
        public mg2_dithparams DitherParams
        {
            get
            {
                if (MG2.Connected == false)
                    return (new mg2_dithparams());               
                
                _DitherParamsTmp = MG2.DitherParameter;

                // Check if values are equal
                if(_DitherParamsTmp.size != null && _DitherParams.size != null)
                {
                    // Indexes size[0] and size[1], so a non-null size must have at least two
                    // elements.
                    if (_DitherParams.size[0] == _DitherParamsTmp.size[0] &&
                        _DitherParams.size[1] == _DitherParamsTmp.size[1] &&
                        _DitherParams.enable == _DitherParamsTmp.enable &&
                        _DitherParams.mode == _DitherParamsTmp.mode)
                        return (_DitherParams);
                }

                // Update values
                _DitherParams = _DitherParamsTmp;



                // The dithering toggle and diameter controls belong to the settings window, so its
                // own Dispatcher is used.
                MainWindow.S.Dispatcher.Invoke(() => 
                {
                    MainWindow.S.tbDithering.IsToggled = (_DitherParams.enable == 0) ? false : true;
                    // size[1] is the whole part and size[0] hundredths: size[1] = 3, size[0] = 50
                    // gives 3 + 50 * 0.01 = 3.5.
                    MainWindow.S.Diameter.Value = (_DitherParams.size == null ) ? 0 : (_DitherParams.size[1] + (double)_DitherParams.size[0] * 0.01);
                });

                // Update Dither button color
                UI.Dispatcher.Invoke(() =>
                { 
                    Console.WriteLine("Dithering is " + _DitherParams.enable.ToString());
                    // Green when enable is non-zero, red when it is zero.
                    DitherButtonColor = (_DitherParams.enable == 0) ? "#FFDA4F4F" : "#FF4FDA62";
                });                
                
                return (_DitherParams);
            }
            // Setter writes to the device and logs but leaves the cache alone; the next get sees
            // the difference and refreshes the UI.
            set
            {
                MG2.DitherParameter = value;
                MainWindow.logger.Info("Dither settings saved");
            }
        }


        #region --- LORMELOR Buttons
        /// <summary>
        /// Each on-screen button sends false on mouse down and true on mouse up, the same pairing
        /// as SendKeyDown and SendKeyUp.
        /// </summary>
        private void btnESC_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.ESC, false); }

        private void btnESC_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.ESC, true); }

        private void btnSET_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.SET, false); }

        private void btnSET_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.SET, true); }

        private void btnUP_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.UP, false); }

        private void btnUP_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.UP, true); }

        private void btnDOWN_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.DOWN, false); }

        private void btnDOWN_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.DOWN, true); }

        private void btnLEFT_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.LEFT, false); }

        private void btnLEFT_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.LEFT, true); }

        private void btnRIGHT_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.RIGHT, false); }

        private void btnRIGHT_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        { MG2.SendKey(MG2API.Keys.RIGHT, true); }

        private void btnDithering_Click(object sender, RoutedEventArgs e)
        { 
            MG2.SetDithering();
        }
        #endregion

        #region --- Button Actions

        /// <summary>
        /// The log window object is reused: focused if already shown, otherwise shown again.
        /// </summary>
        private void btnLog_Click(object sender, RoutedEventArgs e)
        {           
            // Log window is visible, focus it
            if (MainWindow.L.IsVisible)
            {
                MainWindow.L.Focus();
                return;
            }
            MainWindow.L.Show();
        }
        private void btnLogFolder_Click(object sender, RoutedEventArgs e)
        {
             Process.Start(MainWindow.LogPath);
        }
                     


        private void btnSettings_Click(object sender, RoutedEventArgs e)
        {
            // Settings window is visible, focus it            
            if (MainWindow.S.IsVisible)
            {
                MainWindow.S.Focus();
                return;
            }
            MainWindow.S.Show();

        }
        private void btnAbout_Click(object sender, RoutedEventArgs e)
        {

        }

        private void btnMinimize_Click(object sender, RoutedEventArgs e)
        {
            UI.WindowState = WindowState.Minimized;

        }
        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            // On Yes this stops the timer, disposes the task and closes the window; cancelling the
            // token and closing the device connection are done by Close.
            if (MessageBox.Show("When you close the User Interface you cannot reopen it until you disconnect and reconnect LORMELOR.APP\n\rAre you sure you want to close the User Interface?", "Closing User Interface", System.Windows.MessageBoxButton.YesNo, MessageBoxImage.Question)
            == MessageBoxResult.Yes)
            {
                timer.Enabled = false;
                if (ReadDisplayTask != null)
                    ReadDisplayTask.Dispose();

                UI.Close();
            }
        }
        #endregion

        public void Connect()
        {
            // A fresh token source on each call, so a later Connect after Close does not reuse the
            // disposed one.
            Cancel = new CancellationTokenSource();
            ct = Cancel.Token;
           
            MG2 = new MG2API();

            // A return of 0 is treated as success; any other value is logged as the device being
            // powered off.
            if (MG2.Connect() == 0)
            {
                MainWindow.logger.Info("LORMELOR2 connected");
                Console.WriteLine("MG2 connected");

                // Log LORMELOR2 FW version
                MG2FWVersion = MG2.FirmwareVersion.ToString("X");
                // The version is printed in hex with a dot after the first digit: FirmwareVersion
                // 0x123 gives "123" and logs "1.23".
                MainWindow.logger.Info("LORMELOR2 FW " + MG2FWVersion[0] + "." + MG2FWVersion.Substring(1, MG2FWVersion.Length - 1));

                // The task only creates and starts the timer; display refreshing happens in the
                // timer's Elapsed handler.
                ReadDisplayTask = Task.Run(() => ReadDisplayTimer(), ct);

                // The result is discarded; reading the property runs its getter, which syncs the
                // dither UI right after connecting.
                DitherParams.ToString();
            }
            else
            {
                Console.WriteLine("MG2 offline");
                MainWindow.logger.Error("LORMELOR2 is powered off");
            }
        }
        
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Get user interface window
            UI = Window.GetWindow(this);

            // Initial display bitmap
            Dispatcher.Invoke(() =>
            {
                // Blank image of the device display size until the first timer tick draws real
                // content.
                this.Display.Source = CreateBitmapSourceFromGdiBitmap(new System.Drawing.Bitmap(128, 64));
            });

            // Connect to LORMELOR2
            Connect();

            UiLoaded = true;
        }

        string MG2FWVersion = "";
        System.Timers.Timer timer = new System.Timers.Timer();
        private void ReadDisplayTimer()
        {
            // Replaces the field's initial timer; the interval is the device refresh time plus 200
            // ms, so RefreshTime 300 gives 500 ms.
            timer = new System.Timers.Timer(MG2.RefreshTime + 200);
            // Elapsed fires on a thread-pool thread, which is why the UI updates it triggers go
            // through Dispatcher.Invoke.
            timer.Elapsed += UpdateUi;
            timer.AutoReset = true;
            timer.Enabled = true;
        }

        private void UpdateUi(object source, System.Timers.ElapsedEventArgs e)
        {
            // Check for cancel request
            if (ct.IsCancellationRequested)
            {
                // After cancellation the timer is disabled and OperationCanceledException is
                // thrown out of the handler, so the return below is not reached.
                timer.Enabled = false;
                ct.ThrowIfCancellationRequested();
                return;
            }


            // Going offline disables the timer and logs an error, but the rest of this tick still
            // runs.
            if (MG2.Connected == false)
            {
                // LORMELOR2 is offline
                timer.Enabled = false;
                MainWindow.logger.Error("LORMELOR2 is offline");
            }

            // Device state is queried and its display buffer refreshed before UpdateDisplay reads
            // MG2.Display; LEDs and dither settings follow.
            MG2.QueryDithering();
            MG2.GetDitherParams();
            MG2.UpdateDisplay();
            UpdateDisplay();
            UpdateLeds();
            DitherParams.ToString();
        }

        /// <summary>
        /// 0.5 s each way with auto-reverse, so one full pulse takes one second and repeats until
        /// StopDitheringAnimation.
        /// </summary>
        public void StartDitheringAnimation()
        {
            // Use UI thrad
            Dispatcher.Invoke(() =>
            {
                ColorAnimation ColorAnimator = new ColorAnimation();
                ColorAnimator.From = AnimationColorDitheringEnabled;
                ColorAnimator.To = AnimationColorDitheringActive;
                ColorAnimator.Duration = new Duration(TimeSpan.FromSeconds(0.5));
                ColorAnimator.RepeatBehavior = RepeatBehavior.Forever;
                ColorAnimator.AutoReverse = true;
                btnDithering.Foreground.BeginAnimation(SolidColorBrush.ColorProperty, ColorAnimator);
            });
        }
        public void StopDitheringAnimation()
        {
            // Use UI thrad
            Dispatcher.Invoke(() =>
            {
                // Passing null removes the animation so the brush returns to its base color.
                btnDithering.Foreground.BeginAnimation(SolidColorBrush.ColorProperty, null);
            });
        }

        /// <summary>
        /// Changes the button color only while the device reports dithering enabled: yellow when
        /// Disable is true, green otherwise. Each DitherParams read queries the device.
        /// </summary>
        public void ToggleDitheringTempDisabled(bool Disable)
        {
            Console.WriteLine(MG2.Connected);
            mg2_dithparams settings = DitherParams;
            Console.WriteLine(settings.enable.ToString());
            if (DitherParams.enable == mg2_ditheringstate.Enabled)
            {
                this.Dispatcher.Invoke(() =>
                {
                    this.DitherButtonColor = (Disable) ? "#FFD8D850" : "#FF4FDA62";
                });

            }
        }
                    
        public void DecreaseDitheringDiameter()
        {
            MG2.DecreaseDitheringDiameter();
        }

        public void IncreaseDitheringDiameter()
        {
            MG2.IncreaseDitheringDiameter();
        }

        public void Dither()
        {
            MG2.Dither();
        }

        public void SetExternalExposureOn()
        {
            MG2.SetExternalExposureOn();
        }

        public void SetExternalExposureOff()
        {
            MG2.SetExternalExposureOff();
        }

        /// <summary>
        /// Cancels the token, stops the timer, waits for the task if connected, then closes and
        /// drops the device object; Connect must run again before any device use.
        /// </summary>
        public void Close()
        {          
            // Stop thread
            Cancel.Cancel();
            timer.Enabled = false;
          
            // Check if tasks are completed
            Console.WriteLine(Connected);
            if (Connected == true)
            {               
                // Blocks the calling thread in 100 ms steps until the task finishes.
                while (ReadDisplayTask.IsCompleted == false)
                {                    
                    Thread.Sleep(100);
                }

                // Dispose task
                if (ReadDisplayTask != null)
                    ReadDisplayTask.Dispose();
            }

            // Close MG2
            MG2.CloseConnection();
            MG2 = null;
               
            
            Cancel.Dispose();
        }

        // Update user interface
        #region --- Update user interface
        public void SetDithering()
        {
            MG2.SetDithering();
        }
        private void UpdateDisplay()
        {
            // Skips the redraw while the device has no display buffer yet.
            if (MG2.Display != null)
            {
                this.Dispatcher.Invoke(() =>
                {
                    this.Display.Source = CreateBitmapSourceFromGdiBitmap(ReadDisplay());
                });
            }
        }

        /// <summary>
        /// Read the MG2-Display and format it to a usefull bitmap
        /// </summary>
        /// <returns>Returns bitmap of the MG2-Displáy update</returns>
        private System.Drawing.Bitmap ReadDisplay()
        {
            // Format to bitmap
            System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(128, 64, System.Drawing.Imaging.PixelFormat.Format16bppRgb565);
            // A 128x64 Rgb565 bitmap has a stride of 256 bytes, so the buffer is 16384 bytes
            // holding 8192 pixels.
            System.Drawing.Rectangle rect = new System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height);
            System.Drawing.Imaging.BitmapData bmpData = bmp.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadWrite, bmp.PixelFormat);

            IntPtr ptr = bmpData.Scan0;
            int bytes = Math.Abs(bmpData.Stride) * bmp.Height;

            byte[] rgbValues = new byte[bytes];
            // Every byte copied here is overwritten by the loop below.
            System.Runtime.InteropServices.Marshal.Copy(ptr, rgbValues, 0, bytes);

            // Copy display to bitmap
            int MG2Pixel = 0;
            // Each MG2.Display entry fills two bytes, low byte first, so Display needs at least
            // 8192 entries.
            for (int i = 0; i < rgbValues.Length; i = i + 2)
            {
                // The byte cast keeps the low 8 bits and the 0xFF00 mask with shift gives the high
                // byte: 0xF800 becomes 0x00 then 0xF8.
                rgbValues[i] = (byte)(MG2.Display[MG2Pixel]);
                rgbValues[i + 1] = (byte)((MG2.Display[MG2Pixel] & 65280) >> 8);
                MG2Pixel++;
            }

            System.Runtime.InteropServices.Marshal.Copy(rgbValues, 0, ptr, bytes);
            bmp.UnlockBits(bmpData);
            return bmp;
        }

        // Form convert: https://docs.microsoft.com/en-us/dotnet/framework/wpf/graphics-multimedia/how-to-convert-a-system-windows-media-imaging-bitmapsource-to-a-system-drawing-bitmap)
        public static BitmapSource CreateBitmapSourceFromGdiBitmap(System.Drawing.Bitmap bitmap)
        {
            var rect = new System.Drawing.Rectangle(0, 0, bitmap.Width, bitmap.Height);

            // BitmapSource.Create copies from the locked pointer, which is why the bits can be
            // unlocked right after.
            var bitmapData = bitmap.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadOnly, bitmap.PixelFormat);

            // Pixels are read as Bgr565, the 16-bit layout ReadDisplay writes.
            var bitmapSource = System.Windows.Media.Imaging.BitmapSource.Create(
                bitmapData.Width, bitmapData.Height,
                bitmap.HorizontalResolution, bitmap.VerticalResolution,
                System.Windows.Media.PixelFormats.Bgr565, null,
                bitmapData.Scan0, bitmapData.Stride * bitmapData.Height, bitmapData.Stride);

            bitmap.UnlockBits(bitmapData);
            return bitmapSource;
        }

        /// <summary>
        /// Bit 0 drives ESC in blue, bit 1 SET in green, bits 2 to 5 UP, DOWN, LEFT and RIGHT in
        /// red; Leds = 3 lights ESC and SET and leaves the arrows dim.
        /// </summary>
        private void UpdateLeds()
        {
            this.Dispatcher.Invoke(() =>
            {
                eESC.Fill = GetBtnColor(((MG2.Leds & 1) == 1) ? true : false, 1);
                eSET.Fill = GetBtnColor(((MG2.Leds >> 1 & 1) == 1) ? true : false, 2);
                eUP.Fill = GetBtnColor(((MG2.Leds >> 2 & 1) == 1) ? true : false, 0);
                eDOWN.Fill = GetBtnColor(((MG2.Leds >> 3 & 1) == 1) ? true : false, 0);
                eLEFT.Fill = GetBtnColor(((MG2.Leds >> 4 & 1) == 1) ? true : false, 0);
                eRIGHT.Fill = GetBtnColor(((MG2.Leds >> 5 & 1) == 1) ? true : false, 0);
            });
        }

        /// <summary>
        /// Col 0 is red, 1 blue, 2 green and any other value red; Active picks the bright shade,
        /// otherwise a dim one, as a new brush on each call.
        /// </summary>
        private Brush GetBtnColor(bool Active, int Col)
        {
            SolidColorBrush ButtonColor;
            switch (Col)
            {
                case 0:
                    // Red
                    ButtonColor = (Active) ? new SolidColorBrush(Color.FromRgb(255, 0, 0)) : new SolidColorBrush(Color.FromRgb(127, 0, 0));
                    break;
                case 1:
                    // Blue
                    ButtonColor = (Active) ? new SolidColorBrush(Color.FromRgb(0, 67, 255)) : new SolidColorBrush(Color.FromRgb(0, 0, 127));
                    break;
                case 2:
                    // Green
                    ButtonColor = (Active) ? new SolidColorBrush(Color.FromRgb(0, 255, 0)) : new SolidColorBrush(Color.FromRgb(0, 127, 0));
                    break;
                default:                
                    // Red
                    ButtonColor = (Active) ? new SolidColorBrush(Color.FromRgb(255, 0, 0)) : new SolidColorBrush(Color.FromRgb(127, 0, 0));
                    break;
            }
            return (ButtonColor);
        }

        #endregion

        /// <summary>
        /// Only logs; the timer and connection are not touched on unload.
        /// </summary>
        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            Console.WriteLine("Usercontrol unoaded fired");
        }
    }
}
