/*
 * Drives the camera setup dialog through the driver's SetupDialog. A WinForms timer on the test
 * thread acts on the modal form once it is visible, then clicks OK or Cancel. Results are checked
 * through the driver, through the Profile in the per-test folder, and through the camera library
 * directly. CameraHandle reads a static handle field by reflection, and IsOpen asks the library
 * whether that handle still answers. Dispose disconnects a connected driver and deletes the
 * Profile folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.Utilities;
using ASCOM.VELVETOR;
using Xunit;
using Camera = ASCOM.TORVIRA.Camera;
using DDRStatusInfo = ASCOM.PELSAVEL.DDRStatusInfo;
using PresetsSettingForm = ASCOM.PELSAVEL.PresetsSettingForm;

// This version's setup dialog, shown by its driver ASCOM.TORVIRA.Camera (061's driver), over the stand-in camera
// library (bin/libnorretiaccd.so): NORRETIA268M-5f2e81 (gain to 100, bins 1 to 4, calibration, DDR buffer) and
// MINICAM5F-0b77d4 (gain to 60, bins 1 and 2); a POLEMASTER is left out of the list.
public class SetupDialogTests : IDisposable
{
    readonly string profile = Path.Combine(Path.GetTempPath(), "ascom102-" + Guid.NewGuid());
    Camera camera;

    public SetupDialogTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
    }

    public void Dispose()
    {
        // Only a connected driver is disconnected, and then the Profile folder is removed.
        if (camera != null && camera.Connected) camera.Connected = false;
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    /// <summary>
    /// Searches nested containers and casts the first match. A missing name makes the indexer
    /// throw.
    /// </summary>
    static T Find<T>(Control form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    // A modal dialog: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog<F>(Action<F> act) where F : Form
    {
        // This is System.Windows.Forms.Timer, which ticks on this thread inside the dialog's modal
        // loop.
        var timer = new Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            F form = Application.OpenForms.OfType<F>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            // The timer stops before act runs, because act may open another modal form and block
            // inside this tick.
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    void Setup(Action<SetupDialogForm> act, string button = "cmdOK")
    {
        // The button is clicked after act, so OK saves the values act set and Cancel drops them.
        OnDialog<SetupDialogForm>(f => { act(f); Find<Button>(f, button).PerformClick(); });
        camera.SetupDialog();
    }

    [Fact]
    public void ChoosesTheCameraAndAPresetAndReadsThemBack()
    {
        camera = new Camera();
        Setup(f =>
        {
            var cameras = Find<ComboBox>(f, "coboCamereName");
            Assert.Equal(new[] { "NORRETIA268M-5f2e81", "MINICAM5F-0b77d4" }, cameras.Items.Cast<string>());
            cameras.SelectedIndex = 1;
            // Choosing the second camera resets the gain range to that camera's maximum of 60.
            Assert.Equal(60, Find<TrackBar>(f, "trkBarGain").Maximum);
            Find<ComboBox>(f, "comboBox_presets").SelectedIndex = 1;         // Planetary: 30 % of 60, offset 0
            // 30 % of 60 is 18.
            Assert.Equal(18, Find<TrackBar>(f, "trkBarGain").Value);
            Assert.Equal(0, Find<TrackBar>(f, "trackBar_offset").Value);
            Find<TrackBar>(f, "trkBarGain").Value = 42;
            Find<RadioButton>(f, "raBtn_2x2").Checked = true;
        });
        // BinX reflects the 2x2 choice that OK saved.
        Assert.Equal(2, camera.BinX);
        using (var p = new Profile { DeviceType = "Camera" })
        {
            Assert.Equal("MINICAM5F-0b77d4", p.GetValue("ASCOM.PELSAVEL.Camera", "LastCamId"));
            // Gain is stored in a subkey named after the camera id.
            Assert.Equal("42", p.GetValue("ASCOM.PELSAVEL.Camera", "Gain", "MINICAM5F-0b77d4"));
        }
        Setup(f =>
        {
            Find<ComboBox>(f, "coboCamereName").SelectedIndex = 1;
            Assert.Equal(42, Find<TrackBar>(f, "trkBarGain").Value);            // the saved gain, not 30 % of the range
        }, "cmdCancel");
    }

    [DllImport("norretiaccd.dll")] static extern uint IsNORRETIAControlAvailable(IntPtr handle, int id);

    /// <summary>
    /// Reads the public static camhandle field of ASCOM.PELSAVEL.Common by reflection.
    /// </summary>
    static IntPtr CameraHandle =>
        (IntPtr)typeof(ASCOM.PELSAVEL.Camera).Assembly.GetType("ASCOM.PELSAVEL.Common").GetField("camhandle").GetValue(null);

    // The camera library answers on an open camera's handle only (control 0 is the gain).
    static bool IsOpen(IntPtr handle) => IsNORRETIAControlAvailable(handle, 0) == 0;

    /// <summary>
    /// Runs once for OK and once for Cancel, so the queried cameras must be closed whichever way
    /// the dialog ends.
    /// </summary>
    [Theory]
    [InlineData("cmdOK")]
    [InlineData("cmdCancel")]
    public void ClosesEachCameraItOpenedToQuery(string button)
    {
        camera = new Camera();
        IntPtr first = IntPtr.Zero, second = IntPtr.Zero;
        // This starts true so the assertion fails if the lambda never ran.
        bool firstOpenAfterChoice = true;
        Setup(f =>
        {
            first = CameraHandle;
            Find<ComboBox>(f, "coboCamereName").SelectedIndex = 1;
            second = CameraHandle;
            // Checked while the dialog is still open, so the first handle must close as soon as
            // the choice changes.
            firstOpenAfterChoice = IsOpen(first);
        }, button);
        // Switching cameras yields a new handle.
        Assert.NotEqual(first, second);
        Assert.False(firstOpenAfterChoice);
        // Once the dialog has closed, the second handle is closed too.
        Assert.False(IsOpen(second));
    }

    [Fact]
    public void WhileConnectedItCalibratesEditsPresetsAndShowsTheDdrLogger()
    {
        camera = new Camera();
        // The first camera is chosen and saved, then the driver connects to it.
        Setup(f => Find<ComboBox>(f, "coboCamereName").SelectedIndex = 0);
        camera.Connected = true;
        Setup(f =>
        {
            // While connected, the list holds only the connected camera.
            Assert.Equal(new[] { "NORRETIA268M-5f2e81" }, Find<ComboBox>(f, "coboCamereName").Items.Cast<string>());
            var calibrate = Find<Button>(f, "btnCalibrateFrame");
            Assert.True(calibrate.Enabled);
            var watch = Stopwatch.StartNew();
            // OnMouseClick is protected, so it is called by reflection. PerformClick raises Click,
            // not MouseClick.
            typeof(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(calibrate, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0) });
            // The calibration runs before the call returns and takes at least 3 s.
            Assert.True(watch.ElapsedMilliseconds >= 3000);
            // This is armed before the button that opens the presets form, and its timer ticks
            // inside that form's loop.
            OnDialog<PresetsSettingForm>(p =>
            {
                // Row 4 is the fifth preset, and its first cell holds the name.
                p.Controls.OfType<DataGridView>().Single().Rows[4].Cells[0].Value = "Comet";
                p.Controls.OfType<Button>().First(b => b.Text == "OK").PerformClick();
            });
            Find<Button>(f, "btnEditPresets").PerformClick();
            // OK on the presets form updates the preset list of the setup dialog.
            Assert.Equal("Comet", Find<ComboBox>(f, "comboBox_presets").Items[4]);
            Find<CheckBox>(f, "checkBox_debugLog").Checked = true;
            // Checking the debug log box shows the DDR status window at once.
            Assert.True(Application.OpenForms.OfType<DDRStatusInfo>().Single().Visible);
        });
    }
}
