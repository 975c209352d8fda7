using System;
using System.Linq;
using System.Windows.Forms;
using ASCOM.NiteCrawler;
using Xunit;

// The shared hardware layer as the focuser and the rotator reach it, against the stand-in controller.
public class HardwareTests : IDisposable
{
    /// <summary>
    /// This uses the default controller type "3.0" and no temperature drift.
    /// </summary>
    readonly NiteCrawlerDevice device = new NiteCrawlerDevice("/tmp/ttyNiteCrawler027Test");

    public void Dispose() => device.Dispose();

    [Fact]
    public void FocuserAndRotatorShareOnePort()
    {
        var focuser = device.Add(new Focuser());
        var rotator = device.Add(new Rotator());
        focuser.Connected = true;
        rotator.Connected = true;
        focuser.Connected = false;                   // the rotator still holds the port
        Assert.True(rotator.Connected);
        // With no sync offset stored, the rotator reads 0.
        Assert.Equal(0f, rotator.Position);
        rotator.Connected = false;                   // the last one closes it
        Assert.False(focuser.Connected);
        focuser.Connected = true;
        // After the last disconnect closed the port, reconnecting opens it again and reads the
        // position from the controller.
        Assert.Equal(5000, focuser.Position);
    }

    [Fact]
    public void SettingsComeFromAndGoToTheProfile()
    {
        NiteCrawlerDevice.Write("MaxSteps", "60000");
        NiteCrawlerDevice.Write("SyncOffset", "12.5");
        var rotator = device.Add(new Rotator());
        Assert.Equal(60000, device.Add(new Focuser()).MaxStep);
        rotator.Connected = true;
        // The stored sync offset of 12.5 appears as the position while the controller is at 0.
        Assert.Equal(12.5f, rotator.Position);
        // Sync stores the offset that turns the current position into 100.25, and the Reverse
        // setter writes to the Profile.
        rotator.Sync(100.25f);
        rotator.Reverse = true;
        Assert.Equal("100.25", NiteCrawlerDevice.Read("SyncOffset"));
        Assert.Equal("60000", NiteCrawlerDevice.Read("MaxSteps"));
        Assert.Equal("True", NiteCrawlerDevice.Read("Reverse"));
        var again = device.Add(new Rotator());       // a new client reads them back
        Assert.True(again.Reverse);
        Assert.Equal(100.25f, again.Position);
    }

    [Fact]
    public void SetupDialogSavesOnOkOnly()
    {
        var focuser = device.Add(new Focuser());
        Setup(focuser, "/tmp/ttyOther", 35000, "cmdOK");
        Setup(focuser, "/tmp/ttyNone", 1000, "cmdCancel");
        Assert.Equal("/tmp/ttyOther", NiteCrawlerDevice.Read("PortName"));
        Assert.Equal("35000", NiteCrawlerDevice.Read("MaxSteps"));
        Assert.Equal(35000, focuser.MaxStep);
    }

    void Setup(Focuser focuser, string port, int steps, string button)
    {
        // The handler is declared as null first so that the lambda can refer to itself when it
        // unsubscribes.
        EventHandler fill = null;
        fill = (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            // It unsubscribes before touching the form, so the fill runs once.
            Application.Idle -= fill;
            form.Controls.Find("comboBoxPort", true)[0].Text = port;
            ((NumericUpDown)form.Controls.Find("numericSteps", true)[0]).Value = steps;
            ((Button)form.Controls.Find(button, true)[0]).PerformClick();
        };
        // Application.Idle fires when the modal dialog's message loop runs idle, which happens
        // after the dialog is shown.
        Application.Idle += fill;
        focuser.SetupDialog();
    }

    [Fact]
    public void RotatorStepsFollowTheControllerType()
    {
        device.Start("2.5");
        var rotator = device.Add(new Rotator());
        rotator.Connected = true;
        // 374920 steps a turn gives 360 / 374920 degrees a step.
        Assert.Equal(360f / 374920, rotator.StepSize);
        Assert.Contains("NiteCrawler WR25 2.5", rotator.DriverInfo);
        rotator.Connected = false;
        device.Start("4.0");                         // a type it does not know: no steps a turn
        rotator.Connected = true;
        Assert.Equal(float.PositiveInfinity, rotator.StepSize);
    }
}
