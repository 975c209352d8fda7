using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.GarriRia;
using ASCOM.Utilities;
using Zaldelio.SDK;
using Xunit;

// The driver as a client creates it, over the stand-in focuser library (bin/libOasisFocuser64.so): focuser 5
// ("Main", AF000001) with a temperature probe at 18.5 degrees, focuser 9 ("Guide", AF000002) without; the
// boards read 23.45 degrees.
public class FocuserTests : IDisposable
{
    const string Id = "ASCOM.AOFocuser.Focuser2";
    readonly string profile = Path.Combine(Path.GetTempPath(), "ascom028-" + Guid.NewGuid());
    readonly AOFocuserWrapper sdk = new AOFocuserWrapper();     // looks at the device beside the driver
    Focuser2 focuser;

    public FocuserTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        Environment.SetEnvironmentVariable("AOFOCUSER_COUNT", null);
        Environment.SetEnvironmentVariable("AOFOCUSER_SDK_VERSION", null);
    }

    public void Dispose()
    {
        // Only a connected focuser is halted; a test may leave it disconnected or not create one
        // at all.
        if (focuser != null && focuser.Connected)
        {
            focuser.Halt();
            focuser.Connected = false;
        }
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    /// <summary>
    /// The defaults write empty strings and False, which gives the "first focuser" case.
    /// </summary>
    Focuser2 Create(string model = "", string serial = "", string friendly = "", bool boardToAmbient = false)
    {
        using (var p = new Profile { DeviceType = "Focuser" })
        {
            p.WriteValue(Id, "ProductModel", model);
            p.WriteValue(Id, "SerialNumber", serial);
            p.WriteValue(Id, "FriendlyName", friendly);
            // bool.ToString writes "True" or "False".
            p.WriteValue(Id, "BoardToAmbient", boardToAmbient.ToString());
        }
        // Assigning the field lets WaitForStop and Dispose reach the same driver.
        return focuser = new Focuser2();
    }

    int WaitForStop()
    {
        // This waits at most about 5 s: 100 polls of 50 ms.
        for (int i = 0; i < 100 && focuser.IsMoving; i++) Thread.Sleep(50);
        return focuser.Position;
    }

    static IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));

    // The dialog is modal: a timer of this thread fires inside its loop and works it as a user would.
    static void OnDialog(Action<Form> act)
    {
        var timer = new System.Windows.Forms.Timer { Interval = 100 };
        timer.Tick += (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            timer.Stop();
            act(form);
        };
        timer.Start();
    }

    /// <summary>
    /// First finds the button by its exact text and throws if there is none.
    /// </summary>
    static void Click(Form f, string button) => All(f).OfType<Button>().First(b => b.Text == button).PerformClick();

    [Fact]
    public void SetupDialogChoosesTheFocuserAndAlwaysWritesTheProfile()
    {
        Create();
        // Deleting the folder right after Create removes every stored value, so anything the
        // Cancel path writes becomes visible.
        Directory.Delete(profile, true);
        OnDialog(f => Click(f, "Cancel"));
        focuser.SetupDialog();
        using (var p = new Profile { DeviceType = "Focuser" })
            Assert.Equal("100", p.GetValue(Id, "FineStep"));        // written on Cancel too
        OnDialog(f =>
        {
            // Index 1 is the second focuser, whose serial AF000002 is checked below.
            All(f).OfType<ComboBox>().First().SelectedIndex = 1;
            // The fine step is assumed to be the first NumericUpDown.
            All(f).OfType<NumericUpDown>().First().Value = 250;
            // This ticks the checkbox whose text begins with "Board", which turns board-to-ambient
            // on.
            All(f).OfType<CheckBox>().First(c => c.Text.StartsWith("Board")).Checked = true;
            Click(f, "OK");
        });
        focuser.SetupDialog();
        using (var p = new Profile { DeviceType = "Focuser" })
        {
            Assert.Equal("AF000002", p.GetValue(Id, "SerialNumber"));
            Assert.Equal("250", p.GetValue(Id, "FineStep"));
        }
        focuser.Connected = true;
        // Focuser 9 has no probe, and board-to-ambient is on, so the board's 23.45 is reported.
        Assert.Equal(23.45, focuser.Temperature);                     // the board of focuser 9
    }

    [Theory]
    [InlineData("OasisFocuser", "AF000002", "", 9)]          // by serial number
    [InlineData("OasisFocuser", "AF999999", "Guide", 9)]     // by friendly name
    [InlineData("OasisFocuser", "", "", 5)]                  // by model: the first of it
    [InlineData("Other", "AF000002", "Guide", 5)]            // the model must match: else the first
    public void ConnectsBySerialThenFriendlyNameThenModel(string model, string serial, string friendly, int id)
    {
        // Create sets the field, so focuser below is this same driver.
        Create(model, serial, friendly).Connected = true;
        Assert.True(focuser.Connected);
        // Only focuser 9 has no probe: its ambient temperature is not set.
        if (id == 9) Assert.Throws<ValueNotSetException>(() => focuser.Temperature);
        else Assert.Equal(18.5, focuser.Temperature);
        focuser.Connected = false;
        Assert.Throws<NotConnectedException>(() => focuser.Position);
    }

    [Fact]
    public void RefusesToConnectWithoutFocuser()
    {
        Environment.SetEnvironmentVariable("AOFOCUSER_COUNT", "0");
        // Create runs before the setter throws, so focuser is already assigned for the next line.
        Assert.Throws<NotConnectedException>(() => Create().Connected = true);
        Assert.False(focuser.Connected);
    }

    [Fact]
    public void MovesToAnAbsolutePositionAndHalts()
    {
        Create().Connected = true;
        Assert.True(focuser.Absolute);
        Assert.Equal(50000, focuser.MaxStep);
        Assert.Equal(50000, focuser.MaxIncrement);
        int start = focuser.Position;
        focuser.Move(start + 1000);
        Assert.True(focuser.IsMoving);
        Assert.Equal(start + 1000, WaitForStop());
        // This target is 9000 steps from start, far enough that the move is still going when Halt
        // comes 300 ms later.
        focuser.Move(start + 9000);
        Thread.Sleep(300);
        focuser.Halt();
        Assert.False(focuser.IsMoving);
        Assert.InRange(focuser.Position, start + 1001, start + 8999);
        int halted = focuser.Position;
        Assert.Throws<NotConnectedException>(() => focuser.Move(60000)); // past MaxStep: refused, the focuser stays
        Assert.Equal(halted, WaitForStop());
        focuser.Move(start);
        WaitForStop();
    }

    [Theory]
    [InlineData(null, "AF000002", 23.45)]      // the board of focuser 9, which has no probe
    [InlineData("1.0.2", "AF000002", 23.4)]    // before 1.0.3 the library gives tenths
    [InlineData("1.0.2", "AF000001", 18.5)]    // a probe comes before the board
    public void ReadsTheTemperatureAtTheScaleOfTheLibrary(string version, string serial, double expected)
    {
        Environment.SetEnvironmentVariable("AOFOCUSER_SDK_VERSION", version);
        // The model, serial and board-to-ambient setting are given; the friendly name stays empty.
        Create("OasisFocuser", serial, boardToAmbient: true).Connected = true;
        Assert.Equal(expected, focuser.Temperature);
    }

    [Fact]
    public void SwitchesTheHeatingThroughActions()
    {
        Create().Connected = true;
        Assert.Equal(new[] { "Turn on heating", "Turn off heating" }, focuser.SupportedActions.Cast<string>());
        // The parameter 30.5 is stored as 3050, in hundredths of a degree. The action returns
        // null.
        Assert.Null(focuser.Action("Turn on heating", "30.5"));
        AOFocuserWrapper.AOFocuserConfig config;
        // This reads focuser 5's configuration from the library directly, bypassing the driver.
        sdk.GetConfig(5, out config);
        Assert.Equal(1, config.heatingOn);
        Assert.Equal(3050, config.heatingTemperature);
        Assert.Equal(50000, config.maxStep);                          // only the masked fields change
        focuser.Action("Turn off heating", "");
        focuser.Action("Turn on heating", "");                        // no temperature: the target stays
        sdk.GetConfig(5, out config);
        Assert.Equal(1, config.heatingOn);
        Assert.Equal(3050, config.heatingTemperature);
        focuser.Action("Turn off heating", null);
        sdk.GetConfig(5, out config);
        Assert.Equal(0, config.heatingOn);
        // A parameter that is not a number is refused.
        Assert.Throws<InvalidValueException>(() => focuser.Action("Turn on heating", "warm"));
        // Action names are matched case-sensitively, so the lowercase name is unknown.
        Assert.Throws<ActionNotImplementedException>(() => focuser.Action("turn on heating", ""));
    }

    [Fact]
    public void ReportsWhatItDoesNotImplement()
    {
        Create().Connected = true;
        Assert.Throws<PropertyNotImplementedException>(() => focuser.StepSize);
        Assert.False(focuser.TempComp);
        // TempComp reads false, and only the write throws, with a message that mentions writing.
        var e = Assert.Throws<PropertyNotImplementedException>(() => focuser.TempComp = true);
        Assert.Contains("write", e.Message);
        Assert.Throws<MethodNotImplementedException>(() => focuser.CommandString("x", false));
    }

    [Fact]
    public void RegistersUnderFocuser()
    {
        Focuser2.RegisterASCOM(typeof(Focuser2));
        using (var p = new Profile { DeviceType = "Focuser" })
        {
            // The driver's description is stored as the empty-named value.
            Assert.Equal("Oasis Focuser 2", p.GetValue(Id, ""));
            Focuser2.UnregisterASCOM(typeof(Focuser2));
            Assert.False(p.IsRegistered(Id));
        }
    }
}
