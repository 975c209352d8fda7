/*
 * Tests for the ZalteVan cover calibrator driver, covering the setup dialog, port discovery, cover
 * moves, the light panel, firmware checks and refused calls. Each test hands Alone.Run the
 * device's start arguments and a body, and sometimes a check that is given the device's transcript
 * as text. Settings builds a new Profile on each use, so every read sees what the driver last
 * wrote. Alone.Shown, Alone.Settle and Alone.Boxes supply the named forms, the waits and the
 * message boxes that the bodies assert on.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.ZalteVan;
using Xunit;

// The driver as a client creates it, with the stand-in cover (bin/Devices.exe zaltevan <model> [firmware] ...) as the
// only serial port. The cover turns at 40 degrees a second.
public class CoverCalibratorTests
{
    const string Id = "ASCOM.ZalteVan.CoverCalibrator";

    /// <summary>
    /// A new Profile is made on each access rather than one being kept.
    /// </summary>
    static Profile Settings => new Profile { DeviceType = "CoverCalibrator" };

    [Fact]
    public void SavesTheSetup() => Alone.Run("ZalteVan", () =>
    {
        var cover = new CoverCalibrator();
        // SetupDialog blocks this thread, so a task fills in the dialog through Invoke on the
        // dialog's own thread.
        Task.Run(() =>
        {
            Form dialog = Alone.Shown("SetupDialogForm");
            dialog.Invoke((Action)(() =>
            {
                dialog.Controls.OfType<ComboBox>().First().Text = "COM4";
                dialog.Controls.OfType<ComboBox>().Last().Text = "zh";
                // Ticking every box is what saves manualCOM and Trace Level as True.
                foreach (CheckBox box in dialog.Controls.OfType<CheckBox>()) box.Checked = true;
                dialog.Controls.OfType<Button>().First(b => b.Text == "OK").PerformClick();
            }));
        });
        cover.SetupDialog();
        Assert.Equal("COM4", Settings.GetValue(Id, "COM Port"));
        Assert.Equal("True", Settings.GetValue(Id, "manualCOM"));
        Assert.Equal("zh", Settings.GetValue(Id, "lang"));
        Assert.Equal("True", Settings.GetValue(Id, "Trace Level"));
    });

    [Fact]
    public void FindsTheV4CoverAndFollowsItsPosition() => Alone.Run("ZalteVan 20240315 5 120 12.4", () =>
    {
        // manualCOM is left unset, so the stored COM7 is replaced by the port that answered.
        Settings.WriteValue(Id, "COM Port", "COM7");
        var cover = new CoverCalibrator();
        cover.Connected = true;
        Assert.True(cover.Connected);
        Assert.Contains(Settings.GetValue(Id, "COM Port"), new[] { "COM0", "COM1" });   // the port that answered
        Assert.Equal("Device Firmware : 20240315", cover.DriverInfo);
        // The form named Form1 opens on connect and is gone after disconnect.
        Assert.NotNull(Alone.Shown("Form1"));
        Assert.Equal(CoverStatus.Closed, cover.CoverState);
        cover.OpenCover();
        // OpenCover returns while the cover is still moving.
        Assert.Equal(CoverStatus.Moving, cover.CoverState);
        Alone.Settle(() => cover.CoverState == CoverStatus.Moving);
        Assert.Equal(CoverStatus.Open, cover.CoverState);
        cover.CloseCover();
        Thread.Sleep(1000);
        // One second into the close, the cover is still moving.
        Assert.Equal(CoverStatus.Moving, cover.CoverState);
        Alone.Settle(() => cover.CoverState == CoverStatus.Moving);
        Assert.Equal(CoverStatus.Closed, cover.CoverState);
        cover.Connected = false;
        Assert.False(cover.Connected);
        Thread.Sleep(500);
        Assert.DoesNotContain(Application.OpenForms.Cast<Form>(), f => f.Name == "Form1");
    }, device => Assert.Contains("<- 1001\n", device));

    [Fact]
    public void FindsTheV3CoverAndWaitsForEachMove() => Alone.Run("WelriDexV3 20221020 1", () =>
    {
        var cover = new CoverCalibrator();
        cover.Connected = true;
        Assert.Equal("Device Firmware : 20221020", cover.DriverInfo);
        Assert.Equal(CoverStatus.Open, cover.CoverState);           // the status that it sent
        cover.CloseCover();                                         // returns once the cover is there
        Assert.Equal(CoverStatus.Closed, cover.CoverState);
        cover.OpenCover();
        Assert.Equal(CoverStatus.Open, cover.CoverState);
        cover.Connected = false;
    }, device => Assert.Contains("<- 1000\n   brightness 0, cover 110.0 to 0\n-> 0A", device));

    [Fact]
    public void LightsThePanel() => Alone.Run("WelriDexV3", () =>
    {
        var cover = new CoverCalibrator();
        cover.Connected = true;
        cover.CalibratorOn(200);
        Assert.Equal(200, cover.Brightness);
        cover.CalibratorOn(0);
        Assert.Equal(0, cover.Brightness);
        cover.CalibratorOn(35);
        cover.CalibratorOff();
        // After CalibratorOff, Brightness reads 0 even though 35 was set just before.
        Assert.Equal(0, cover.Brightness);
        Assert.Equal(CalibratorStatus.Ready, cover.CalibratorState);
        cover.Connected = false;
    }, device =>
    {
        Assert.Contains("<- 200\n   brightness 200,", device);
        // Splitting on the pattern gives one more piece than the number of matches.
        Assert.Equal(2, device.Split(new[] { "<- 9999\n   brightness 0," }, StringSplitOptions.None).Length - 1);   // 0 and off
    });

    [Fact]
    public void ConnectsToTheChosenPort() => Alone.Run("ZalteVan 20230620 5 120 11.8", () =>
    {
        // With manualCOM True, the driver connects on the stored COM1.
        Settings.WriteValue(Id, "manualCOM", "True");
        Settings.WriteValue(Id, "COM Port", "COM1");
        var cover = new CoverCalibrator();
        cover.Connected = true;
        Assert.True(cover.Connected);
        Assert.Equal("Device Firmware : 20230620", cover.DriverInfo);
        Assert.Equal(CoverStatus.Closed, cover.CoverState);
        Assert.NotNull(Alone.Shown("Form1"));
        cover.Connected = false;
    });

    [Fact]
    public void RefusesFirmwareOlderThanTheModelNeeds() => Alone.Run("ZalteVan 20230618", () =>
    {
        var cover = new CoverCalibrator();
        cover.Connected = true;
        Assert.False(cover.Connected);
        // Firmware 20230618 is too old for this model: the connect fails and exactly one box asks
        // for an upgrade.
        Assert.StartsWith("Please upgrade", Assert.Single(Alone.Boxes));
    });

    [Fact]
    public void AsksForThePositionsWhileTheyAreNotSet() => Alone.Run("WelriDexV3 20221020 255", () =>
    {
        var cover = new CoverCalibrator();
        cover.Connected = true;
        // This cover starts with its positions not set, so CoverState reads Unknown.
        Assert.Equal(CoverStatus.Unknown, cover.CoverState);
        cover.OpenCover();                                          // refused by the cover
        Assert.Equal(CoverStatus.Closed, cover.CoverState);
        // Two message boxes ask for the positions.
        Assert.Equal(2, Alone.Boxes.Count);
        cover.Connected = false;
    }, device =>
    {
        Assert.Contains("<- 10000\n", device);
        // 1001 is answered with ErrorA.
        Assert.Contains("<- 1001\n-> ErrorA", device);
    });

    [Fact]
    public void RefusesCommandsWhileNotConnected() => Alone.Run("ZalteVan", () =>
        Assert.Throws<NotConnectedException>(() => new CoverCalibrator().CommandString("1500001", true)));
}

static partial class Alone { const string Device = "ZalteVan"; }
