/*
 * Drives the camera driver and its setup dialog against the SDK library, through the TUCAMERA
 * bindings. Each fact gets a new Camera, but the driver's static camera index, camera list and
 * trigger fields outlive it, so the constructor resets them and Dispose releases the instance. The
 * modal SetupDialog is worked by OnDialog, which runs steps from a Windows Forms timer firing
 * inside the dialog's message loop. After the dialog returns, facts read the camera back through
 * Handle and the SDK's getters, to check what the dialog or the driver sent.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.CALRANOR;
using ASCOM.DeviceInterface;
using TUCAMERA;
using Xunit;

// The driver as a client creates it, over the stand-in SDK (bin/libTUCam.so): camera 0 "CAM-A400" is a USB3
// 1024 x 768 (binning 1, 2, 4; fan, on-sensor cooling, LED, gain modes, black level, DPC), camera 1 "CAM-B120"
// a USB2 640 x 480 (binning 1, 2; a gain level and nothing else). The camera keeps its settings for the whole run.
public class CameraTests : IDisposable
{
    /// <summary>
    /// xUnit makes a new class instance for each fact, so each fact has its own driver object.
    /// </summary>
    readonly Camera camera = new Camera();

    public CameraTests()
    {
        // Null removes the variable, so the library falls back to its two cameras;
        // RefusesToConnectOrSetUpWithoutACamera sets it to 0.
        Environment.SetEnvironmentVariable("TUCAM_COUNT", null);
        // These statics survive between facts: the constructor selects camera 0 again and clears
        // the pending input and output trigger flags.
        Camera.m_nCamIndex = 0;
        Camera.m_bSetTgr = Camera.m_bTgrFlag = Camera.m_bSetTgrOut = false;
    }

    public void Dispose()
    {
        camera.Dispose();
    }

    /// <summary>
    /// Indexes the driver's static list, which is empty after the dialog alone, so it is used only
    /// once the camera is connected.
    /// </summary>
    static IntPtr Handle => Camera.m_opCamList[Camera.m_nCamIndex].hIdxTUCam;

    /// <summary>
    /// Searches all nested controls; [0] throws if no control has that name.
    /// </summary>
    static T Find<T>(Form f, string name) where T : Control => (T)f.Controls.Find(name, true)[0];

    // The modal dialog is worked from a timer of this thread, which fires inside its loop: one step a tick.
    static void OnDialog(int interval, params Action<Form>[] steps)
    {
        // One step per tick; a tick that finds no visible SetupDialogForm does nothing and waits
        // for the next.
        int next = 0;
        var timer = new System.Windows.Forms.Timer { Interval = interval };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            // next advances before the step runs, so a step that throws is not run again.
            try { steps[next++](form); }
            finally
            {
                // After the last step the timer stops, and the form is closed if the step did not
                // close it, so the dialog does not stay open.
                if (next == steps.Length)
                {
                    timer.Stop();
                    if (form.Visible) form.Close();
                }
            }
        };
        timer.Start();
    }

    static void Ok(Form f) => Find<Button>(f, "cmdOK").PerformClick();

    int[,] Expose(double seconds)
    {
        camera.StartExposure(seconds, true);
        // Waits up to 100 × 20 ms, two seconds, for the image.
        for (int i = 0; i < 100 && !camera.ImageReady; i++) Thread.Sleep(20);
        return (int[,])camera.ImageArray;
    }

    [Fact]
    public void SetupDialogListsTheCamerasShowsTheChosenOneAndKeepsTheChoice()
    {
        ComboBox cameras = null;
        string[] first = null, second = null;
        // Reads these four labels, in this order, for whichever camera is selected.
        Func<Form, string[]> info = f => new[] { "Label_SNumber", "Label_FSN", "Label_Type", "Label_SDKN" }.Select(n => Find<Label>(f, n).Text).ToArray();
        OnDialog(100, f =>
        {
            cameras = Find<ComboBox>(f, "CamCombox");
            // Each camera's model name followed by a 1-based number.
            Assert.Equal(new[] { "CAM-A400_1", "CAM-B120_2" }, cameras.Items.Cast<string>());
            first = info(f);
            // Changing the selection refreshes the labels and the controls to what camera 1
            // supports.
            cameras.SelectedIndex = 1;
            second = info(f);
            Assert.False(Find<RadioButton>(f, "SHNradio").Visible);             // the pseudo-colour id: Off and Standard only
            Assert.False(Find<ComboBox>(f, "FanCombox").Enabled);
            Assert.False(Find<GroupBox>(f, "groupBox_DPC").Enabled);
            Assert.True(Find<TrackBar>(f, "trackBar_Gain").Visible);             // a gain level up to 30, not modes
            Assert.False(Find<TrackBar>(f, "trackBar_Offset").Visible);
            Ok(f);
        });
        // Blocks until OK; the assertions in the step run inside this call.
        camera.SetupDialog();
        Assert.Equal(new[] { "A400-77310052", "1a2b3c", "3.0", "2.1.0" }, first);
        Assert.Equal(new[] { "", "beef", "2.0", "1.4.2" }, second);
        Assert.True(cameras.IsDisposed);                                         // OK disposed the dialog's lists
        Assert.Empty(Camera.m_opCamList);                                        // opened for the dialog alone
        // The choice made in the dialog is kept: connecting opens camera 1, which is 640 pixels
        // wide.
        camera.Connected = true;
        Assert.Equal(640, camera.CameraXSize);
    }

    [Fact]
    public void TemperatureFollowsTheFanOnceASecond()
    {
        string before = null, after = null;
        // Ticks come 1.2 s apart, longer than the one-second update, so each label is read after a
        // refresh.
        OnDialog(1200,
            f => { Find<ComboBox>(f, "FanCombox").SelectedIndex = 0; },
            f => { before = Find<Label>(f, "label_Current").Text; Find<ComboBox>(f, "FanCombox").SelectedIndex = 3; },
            f => { after = Find<Label>(f, "label_Current").Text; Ok(f); });
        camera.SetupDialog();
        // A number with two decimals followed by the Celsius sign.
        Assert.Matches(@"^-?\d+\.\d\d℃$", before);                               // the sensor moves 1 degree a second
        // Between the two readings the fan went from gear 0 to gear 3.
        Assert.NotEqual(before, after);
    }

    [Fact]
    public void MainControlsSetTheCameraThatTheDriverExposes()
    {
        camera.Connected = true;
        string pi = null;
        OnDialog(100, f =>
        {
            Find<ComboBox>(f, "ResCombox").SelectedIndex = 1;                    // 512x384: binning 2
            Find<RadioButton>(f, "HGradio").Checked = true;                     // high gain: 4 x
            var offset = Find<TrackBar>(f, "trackBar_Offset");
            // Setting Value raises ValueChanged but not Scroll, which only user input raises, so
            // OnScroll is invoked by reflection to run what a drag would.
            offset.Value = 10;
            typeof(TrackBar).GetMethod("OnScroll", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(offset, new object[] { EventArgs.Empty });
            Find<ComboBox>(f, "FanCombox").SelectedIndex = 2;
            Find<CheckBox>(f, "DpcHigh").Checked = true;
            Find<Button>(f, "PIButton").PerformClick();
            // The button's text after the click shows whether on-sensor cooling ended up on.
            pi = Find<Button>(f, "PIButton").Text;
            Ok(f);
        });
        camera.SetupDialog();
        int fan = 0, onSensor = 0;
        double dpc = 0;
        // The values are read from the SDK rather than the driver, to check that the dialog really
        // sent them.
        TUCamera.TUCAM_Capa_GetValue(Handle, (int)TUIDC.TUIDC_FANGEAR, ref fan);
        TUCamera.TUCAM_Capa_GetValue(Handle, (int)TUIDC.TUIDC_ONSENSORTECT, ref onSensor);
        TUCamera.TUCAM_Prop_GetValue(Handle, (int)TUIDP.TUIDP_DPC, ref dpc, 0);
        Assert.Equal(new[] { 2.0, 3, pi == "PI On" ? 1 : 0 }, new[] { fan, dpc, onSensor });   // PI toggles what the camera had
        // The binning chosen through the resolution also becomes the driver's BinX, with the full
        // binned frame.
        Assert.Equal(2, camera.BinX);
        Assert.Equal(new[] { 512, 384 }, new[] { camera.NumX, camera.NumY });
        Assert.Equal(90, Expose(0.05)[0, 0]);                                   // 100 e/s x 0.05 s x 4 pixels x 4 + 10
    }

    [Fact]
    public void ResolutionIsLockedWhileAnExposureRuns()
    {
        camera.Connected = true;
        // A 2 s exposure keeps running while the dialog is open.
        camera.StartExposure(2, true);
        bool enabled = true;
        OnDialog(100, f => { enabled = Find<ComboBox>(f, "ResCombox").Enabled; Ok(f); });
        camera.SetupDialog();
        Assert.False(enabled);
        Assert.Throws<ASCOM.InvalidOperationException>(() => camera.BinX = 4);  // nor does the camera take it
        camera.AbortExposure();
        // After the abort the binning is accepted, and BinY follows BinX.
        camera.BinX = 4;
        Assert.Equal(4, camera.BinY);
    }

    [Fact]
    public void ApplySendsTheInputTriggerAndMirrorsItForTheDriver()
    {
        camera.Connected = true;
        OnDialog(100, f =>
        {
            Find<RadioButton>(f, "Standardradio").Checked = true;
            Find<RadioButton>(f, "Fallingradio").Checked = true;
            Find<NumericUpDown>(f, "DelayUpDown").Value = 1500;
            Find<Button>(f, "Applybutton").PerformClick();
            Ok(f);
        });
        camera.SetupDialog();
        var trigger = new TUCAM_TRIGGER_ATTR();
        // Reads the trigger back from the camera itself.
        TUCamera.TUCAM_Cap_GetTrigger(Handle, ref trigger);
        Assert.Equal(new[] { (int)TUTRIGGERMODE.TUCCM_SEQUENCE, (int)TUTRIGEXPMODE.TUEM_TIMED, (int)TUTRIGTGREDmode.TUTRGEDGEM_FALLING, 1500, 1 },
            new[] { trigger.nTgrMode, trigger.nExpMode, trigger.nEdgeMode, trigger.nDelayTm, trigger.nFrames });
        // The driver's static copy matches what the camera holds.
        Assert.Equal(trigger, Camera.attrTgr);
        // Both flags show that a trigger was set.
        Assert.True(Camera.m_bSetTgr && Camera.m_bTgrFlag);
        OnDialog(100, f =>                                                       // the camera's trigger comes back; pipeline
        {                                                                        // mode forces width exposure and no delay
            Assert.True(Find<RadioButton>(f, "Standardradio").Checked);
            Find<RadioButton>(f, "SHNradio").Checked = true;
            Find<Button>(f, "Applybutton").PerformClick();
            Ok(f);
        });
        camera.SetupDialog();
        Assert.Equal(new[] { (int)TUTRIGGERMODE.TUCCM_PIPELINE, (int)TUTRIGEXPMODE.TUEM_WIDTH, 0 },
            new[] { Camera.attrTgr.nTgrMode, Camera.attrTgr.nExpMode, Camera.attrTgr.nDelayTm });
    }

    [Fact]
    public void OutputTriggerSendsEachPortAndIsRestoredOnReopening()
    {
        camera.Connected = true;
        OnDialog(100, f =>
        {
            Find<ComboBox>(f, "Portcombox").SelectedIndex = 1;
            Find<ComboBox>(f, "Kindcombox").SelectedIndex = 3;                   // Low: no edge, delay or width
            Assert.False(Find<NumericUpDown>(f, "OutWidhtUpDown").Enabled);
            Find<ComboBox>(f, "Portcombox").SelectedIndex = 2;
            Find<NumericUpDown>(f, "OutWidhtUpDown").Value = 750;
            Ok(f);
        });
        camera.SetupDialog();
        var port = new TUCAM_TRGOUT_ATTR();
        TUCamera.TUCAM_Cap_GetTriggerOut(Handle, ref port);
        // Only the port selected at OK was sent to the camera: port 2, start-of-exposure output,
        // width 750.
        Assert.Equal(new[] { 2, (int)TUTRIGTGROUTMO.TUTRGOUTM_EXPSTART, 750 }, new[] { port.nTgrOutPort, port.nTgrOutMode, port.nWidth });
        // The driver's per-port table keeps the Low kind chosen while the earlier port was
        // selected.
        Assert.Equal((int)TUTRIGTGROUTMO.TUTRGOUTM_LOW, Camera.tgrOutAttr.TgrPort2.nTgrOutMode);
        Assert.Equal(port, Camera.attrTgrOut);
        Assert.True(Camera.m_bSetTgrOut);
        OnDialog(100, f =>
        {
            Assert.Equal(2, Find<ComboBox>(f, "Portcombox").SelectedIndex);       // the port the camera reports
            Find<ComboBox>(f, "Portcombox").SelectedIndex = 1;
            Assert.Equal("Low", Find<ComboBox>(f, "Kindcombox").Text);           // port 2 from the driver's table
            Ok(f);
        });
        camera.SetupDialog();
    }

    [Fact]
    public void ConnectsAndExposesRegionsAtEachBinning()
    {
        camera.Connected = true;
        // Normal gain and black level 100 are set straight through the SDK, so pixel values can be
        // predicted.
        TUCamera.TUCAM_Prop_SetValue(Handle, (int)TUIDP.TUIDP_GLOBALGAIN, (int)TUGAIIODE.TUGAINORMAL, 0);
        TUCamera.TUCAM_Prop_SetValue(Handle, (int)TUIDP.TUIDP_BLACKLEVEL, 100, 0);
        camera.BinX = 1;
        camera.NumX = 1024;
        camera.NumY = 768;
        Assert.Equal(new[] { 1024, 768, 4 }, new[] { camera.CameraXSize, camera.CameraYSize, camera.MaxBinX });
        camera.StartExposure(0.3, true);
        // The exposure runs in the background: the image is not ready yet and the state is
        // exposing.
        Assert.False(camera.ImageReady);
        Assert.Equal(CameraStates.cameraExposing, camera.CameraState);
        // 0.4 s covers the 0.3 s exposure.
        Thread.Sleep(400);
        var image = (int[,])camera.ImageArray;
        Assert.Equal(new[] { 1024, 768, 130 }, new[] { image.GetLength(0), image.GetLength(1), image[0, 0] });   // 100 e/s x 0.3 + 100
        // The far corner reads more than the origin.
        Assert.True(image[1023, 767] > image[0, 0]);
        Assert.Equal(CameraStates.cameraIdle, camera.CameraState);
        camera.BinY = 4;
        camera.StartX = 100;
        camera.StartY = 50;
        camera.NumX = 20;
        camera.NumY = 10;
        image = Expose(0.3);
        Assert.Equal(new[] { 20, 10 }, new[] { image.GetLength(0), image.GetLength(1) });
        Assert.Equal((int)((100 + 900.0 * 600 / 1792) * 0.3 * 16 + 100), image[0, 0]);   // sensor 400, 200 binned 4 x 4
        camera.Connected = false;
        // Once disconnected, even ImageReady throws.
        Assert.Throws<NotConnectedException>(() => camera.ImageReady);
    }

    [Fact]
    public void RefusesABinningARegionOrATimeTheCameraHasNot()
    {
        camera.Connected = true;
        // 3 is not one of this camera's binnings (1, 2, 4).
        Assert.Throws<InvalidValueException>(() => camera.BinX = 3);
        camera.BinX = 2;
        camera.NumX = 513;                                                       // one over the binned 512
        // The oversize region is accepted when set and refused only when the exposure starts.
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(0.1, true));
        camera.NumX = 512;
        camera.NumY = 384;
        // A negative exposure time is refused too.
        Assert.Throws<InvalidValueException>(() => camera.StartExposure(-1, true));
        Assert.Equal(CameraStates.cameraIdle, camera.CameraState);
        // No image has been taken, so reading one is an invalid operation.
        Assert.Throws<ASCOM.InvalidOperationException>(() => camera.ImageArray);
    }

    [Fact]
    public void RefusesToConnectOrSetUpWithoutACamera()
    {
        // With no cameras, both connecting and the setup dialog refuse, and the driver stays
        // disconnected.
        Environment.SetEnvironmentVariable("TUCAM_COUNT", "0");
        Assert.Throws<NotConnectedException>(() => camera.Connected = true);
        Assert.Throws<NotConnectedException>(() => camera.SetupDialog());
        Assert.False(camera.Connected);
    }
}
