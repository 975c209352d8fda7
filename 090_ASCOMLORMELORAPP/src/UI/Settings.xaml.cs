/*
 * Settings window that shows the stored user settings, saves each change as soon as it is made,
 * and hands dithering changes to the main window. Closing the window is cancelled and the window
 * is hidden instead, so the same instance and its control values can be shown again. On load, the
 * controls are filled from the settings. If a second camera was left connected, the driver and
 * data folder are checked with CanCamera2Connect before that camera's driver is created and
 * connected. For the second-camera toggle, the preview mouse-down handler checks and connects, and
 * the mouse-down handler stores the toggle state.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using ASCOM.DriverAccess;
using System.Windows.Forms;
using System.IO;

namespace ASCOM.LORMELOR.APP.UI
{
    /// <summary>
    /// Interaction logic for Settings.xaml
    /// </summary>
    /// 
    public partial class Settings : Window
    {
        /// <summary>
        /// Static and shared by every handler; each change is written here and then saved at once,
        /// so nothing depends on how the window is closed.
        /// </summary>
        private static Properties.Settings _UserSettings = Properties.Settings.Default;
        /// <summary>
        /// Main window that holds the dithering state; the dithering handlers pass their changes to
        /// it and keep no copy here.
        /// </summary>
        private MainWindow UI;


        public Settings(MainWindow _UI)
        {
            InitializeComponent();
            this.UI = _UI;
            // Closing is redirected so the window is only hidden; without this a second Show on
            // the same instance would fail.
            this.Closing += HideWindow;
        }

        private void HideWindow(object sender, CancelEventArgs e)
        {
            e.Cancel = true;
            this.Hide();
        }

        //Dragging des Windows im gesamten fenster
        private void Window_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove throws when the left button is not the one pressed, for example on a right
            // click; that exception is swallowed so such clicks do nothing.
            try
            {
                this.DragMove();
            }
            catch
            {}
        }

        #region LoadSettings
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Invoke on the window's own dispatcher runs synchronously, so the controls are filled
            // before the checks below read them.
            this.Dispatcher.Invoke((Action)(() =>
            {
                //Load trouble shooting
                tbShowLogOnStartUp.IsToggled = _UserSettings.ShowLogWindowOnStartUp;
                tbCheckForUpdate.IsToggled = _UserSettings.CheckForUpdates;

                //load second camera
                txtSecondCameraId.Content = _UserSettings.SecondDriverId;
                txtFolderPath.Text = _UserSettings.FolderPath;
                tbSecondCameraFocus.IsToggled = _UserSettings.FocusSecondCamera;

                //load default settings
                this.SkipDithering.Value = _UserSettings.SkipDithering;
                this.Settle.Value = _UserSettings.Settle;
            }));

            // The focus toggle has already been set from the stored value above; the stored flag
            // itself is cleared and saved on every load.
            _UserSettings.FocusSecondCamera = false;
            _UserSettings.Save();

            //Connect Camera if it is already chosen
            if (_UserSettings.ConnectSecondCamera)
            {

                //check if second camera can still be connected
                if (!CanCamera2Connect(out string Error))
                {
                    // CanCamera2Connect reads the label and folder text filled above. On failure
                    // the connect flag is cleared so later loads stop trying, and the reason goes
                    // only to the log.
                    _UserSettings.ConnectSecondCamera = false;
                    _UserSettings.Save();
                    MainWindow.logger.Error("Can not connect second camera:\r\n" + Error);
                    return;
                }
                
                try
                {
                    // The driver is created from the stored id and connected here without any user
                    // interaction; any exception is logged and the load continues.
                    Camera.SecondCamera = new DriverAccess.Camera(_UserSettings.SecondDriverId);
                    Camera.SecondCamera.Connected = true;
                } catch (Exception exception)
                {
                    MainWindow.logger.Error(exception, "Could not connect second camera: {0}");
                }
            }
        }
        #endregion

        #region Troubleshooting
        private void tbShowLogOnStartUp_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Stores the toggle's IsToggled value as it is when the mouse-down arrives, then
            // saves.
            _UserSettings.ShowLogWindowOnStartUp = tbShowLogOnStartUp.IsToggled;
            _UserSettings.Save();
        }

        private void ImageCounter_ValueChanged(object sender, RoutedEventArgs e)
        {
            // Copies the counter to the static MainWindow.ImageCounter; the two click handlers
            // below do the same with the current value.
            MainWindow.ImageCounter = ImageCounter.Value;
        }

        private void tbCheckForUpdate_MouseDown(object sender, MouseButtonEventArgs e)
        {
            _UserSettings.CheckForUpdates = tbCheckForUpdate.IsToggled;
            _UserSettings.Save();
        }
        #endregion

        #region Dithering
        private void tbDithering_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // The main window keeps the on/off dithering state; this only forwards the click.
            this.UI.SetDithering();
        }

        private void Diameter_ClickDecrease(object sender, RoutedEventArgs e)
        {
            this.UI.DecreaseDitheringDiameter();
        }

        private void Diameter_ClickIncrease(object sender, RoutedEventArgs e)
        {
            this.UI.IncreaseDitheringDiameter();
        }

        private void Diameter_ValueChangedLong(object sender, RoutedEventArgs e)
        {
            this.UI.SetDitheringDiameter(this.Diameter.Value);
        }

        private void DitherAfterNExposures_ClickDecrease(object sender, RoutedEventArgs e)
        {
            // The flag picks the direction: true steps the count down, false steps it up.
            this.UI.DitherAfterNExposures(true);
        }

        private void DitherAfterNExposures_ClickIncrease(object sender, RoutedEventArgs e)
        {
            this.UI.DitherAfterNExposures(false);
        }

        private void DitherAfterNExposures_ValueChangedInt(object sender, RoutedEventArgs e)
        {
            this.UI.SetDitherAfterNExposures(this.DitherAfterNExposures.Value);
        }

        private void SkipDithering_ValueChangedInt(object sender, RoutedEventArgs e)
        {
            _UserSettings.SkipDithering = SkipDithering.Value;
            _UserSettings.Save();
        }

        private void SkipDithering_ClickDecreaseInt(object sender, RoutedEventArgs e)
        {
            // Saves one less than the control's current value, for example 3 becomes a stored 2;
            // the value-changed handler above saves the value unchanged.
            _UserSettings.SkipDithering = SkipDithering.Value - 1;
            _UserSettings.Save();
        }

        private void SkipDithering_ClickIncreaseInt(object sender, RoutedEventArgs e)
        {
            _UserSettings.SkipDithering = SkipDithering.Value + 1;
            _UserSettings.Save();
        }

        private void ImageCounter_ClickDecreaseInt(object sender, RoutedEventArgs e)
        {
            MainWindow.ImageCounter = ImageCounter.Value;
        }

        private void ImageCounter_ClickIncreaseInt(object sender, RoutedEventArgs e)
        {
            MainWindow.ImageCounter = ImageCounter.Value;
        }

        private void Settle_ValueChangedInt(object sender, RoutedEventArgs e)
        {
            _UserSettings.Settle = Settle.Value;
            _UserSettings.Save();
        }

        private void Settle_ClickDecreaseInt(object sender, RoutedEventArgs e)
        {
            // Same pattern as the skip handlers: Value minus one on decrease, plus one on
            // increase, saved at once.
            _UserSettings.Settle = Settle.Value - 1;
            _UserSettings.Save();
        }

        private void Settle_ClickIncreaseInt(object sender, RoutedEventArgs e)
        {
            _UserSettings.Settle = Settle.Value + 1;
            _UserSettings.Save();
        }
        #endregion

        #region Second Camera and Data Folder
        private void btnChooseCamera2_Click(object sender, RoutedEventArgs e)
        {

            // Opens the ASCOM chooser with the current id preselected, and writes the returned id
            // straight into the settings.
            _UserSettings.SecondDriverId = DriverAccess.Camera.Choose(_UserSettings.SecondDriverId);

            if (_UserSettings.SecondDriverId == "ASCOM.LORMELOR.APP.Camera")
            {
                System.Windows.MessageBox.Show("Please do not choose LORMELOR.APP as second camera.", "Error", MessageBoxButton.OK, MessageBoxImage.Hand);
                // This app's own camera driver is rejected. The id is restored from the label,
                // which still shows the last accepted id, and nothing is saved.
                _UserSettings.SecondDriverId = txtSecondCameraId.Content.ToString();
                return;
            }

            _UserSettings.Save();
            txtSecondCameraId.Content = _UserSettings.SecondDriverId;
        }

        private void btnChooseFolder_Click(object sender, RoutedEventArgs e)
        {
            // A file dialog serves as a folder picker: with name and existence checks off, the
            // dummy name is accepted and only its directory is kept. For example, D:\fits\Folder
            // Selection becomes D:\fits.
            using (OpenFileDialog ofd = new OpenFileDialog())
            {
                ofd.ValidateNames = false;
                ofd.CheckFileExists = false;
                ofd.CheckPathExists = true;
                ofd.FileName = "Folder Selection";
                ofd.Title = "Please select a folder where the FITS files should be stored";

                if (ofd.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    if (!string.IsNullOrWhiteSpace(ofd.FileName))
                    {
                        _UserSettings.FolderPath = Path.GetDirectoryName(ofd.FileName);
                        _UserSettings.Save();
                        this.txtFolderPath.Text = _UserSettings.FolderPath.ToString();
                    }
                }
            }
        }

        /// <summary>
        /// Checks in order: driver label, folder text, folder exists or can be created, and folder
        /// access control list readable. Returns false with the first failing message. It reads the
        /// controls, not the stored settings.
        /// </summary>
        internal bool CanCamera2Connect(out string Msg)
        {
            if (string.IsNullOrWhiteSpace(this.txtSecondCameraId.Content.ToString()))
            {
                Msg = "Please choose a driver for the second camera.\r\n";
                return false;
            }

            if (string.IsNullOrWhiteSpace(this.txtFolderPath.Text))
            {
                Msg = "Please choose the folder where the files should be saved in\r\n";
                return false;
            }

            if (!Directory.Exists(this.txtFolderPath.Text))
            {
                try
                {
                    Directory.CreateDirectory(this.txtFolderPath.Text);
                }
                catch
                {
                    Msg = "Could not create directory " + this.txtFolderPath.Text + "\r\n";
                    return false;
                }
            }

            try
            {
                // Succeeds when the folder's access control list can be read; any exception counts
                // as no access.
                Directory.GetAccessControl(this.txtFolderPath.Text);
            }catch
            {
                Msg = "Cant get write access to the folder, please choose another one";
                return false;
            }

            Msg = "";
            return true;
        }

        private void tbSecondCamera_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            // A failed check shows the message; when switching on, the event is marked handled so
            // the toggle and the saved connect flag stay off.
            if (!CanCamera2Connect(out string Error))
            {
                System.Windows.MessageBox.Show(Error, "Error connecting Camera 2", MessageBoxButton.OK, MessageBoxImage.Hand);
                // When the toggle is already on, the click passes through so the camera can still
                // be switched off.
                e.Handled = !tbSecondCamera.IsToggled;
                return;
            }

            //connect camera
            if (!tbSecondCamera.IsToggled)
            {
                // The preview event comes before the mouse-down handlers, so IsToggled still holds
                // the state from before this click; false means the user is switching the camera
                // on.
                try
                {
                    this.Dispatcher.Invoke((Action)(() =>
                    {
                        // An existing driver instance is kept as it is; switching off does not
                        // disconnect or clear it here.
                        if (Camera.SecondCamera == null)
                        {
                            Camera.SecondCamera = new DriverAccess.Camera(_UserSettings.SecondDriverId);
                            Camera.SecondCamera.Connected = true;
                        }
                    }));
                }
                catch (Exception exception)
                {
                    MainWindow.logger.Error("Could not connect second camera: " + exception.ToString());
                }
            }
        }

        private void tbSecondCameraFocus_MouseDown(object sender, MouseButtonEventArgs e)
        {
            _UserSettings.FocusSecondCamera = tbSecondCameraFocus.IsToggled;
            _UserSettings.Save();
        }

        private void tbSecondCamera_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // This flag is what Window_Loaded reads to reconnect the second camera on the next
            // load.
            _UserSettings.ConnectSecondCamera = tbSecondCamera.IsToggled;
            _UserSettings.Save();
        }
        #endregion

    }
}
