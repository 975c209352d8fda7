using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Rotarion;
using ASCOM.Utilities;
using Xunit;

// The external filter wheel of these tests: 7 filters (two lines a port in the dialog), found by its class name
// as a client finds a driver.
public class Wheel035
{
    public static short Reached;
    public static bool Moving;
    public bool Connected { get; set; }
    public string[] Names => new[] { "L", "R", "G", "B", "Ha", "OIII", "SII" };
    public short Position { get => Moving ? (short)-1 : Reached; set => Reached = value; }
}

// The Rotarion driver as a client creates it (by its ProgId); its setup opens the Chooser, then FormCombos.
// The Profile is a folder of the test's own.
public class RotarionTests : IDisposable
{
    const string ProgId = "ASCOM.Rotarion.FilterWheel";
    readonly string folder = Path.Combine(Path.GetTempPath(), "rotarion035-" + Guid.NewGuid().ToString("N"));
    readonly Profile profile = new Profile { DeviceType = "FilterWheel" };
    Exception failure;

    public RotarionTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", folder);
        profile.Register("Wheel035", "Test wheel");
        Wheel035.Moving = false;
    }

    public void Dispose() => Directory.Delete(folder, true);

    static ASCOM.DriverAccess.FilterWheel Driver() => new ASCOM.DriverAccess.FilterWheel(ProgId);

    // Acts on the dialog that matches, once it shows.
    void When(Func<Form, bool> match, Action<Form> act)
    {
        EventHandler idle = null;
        idle = (s, e) =>
        {
            Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && match(f));
            if (form == null) return;
            Application.Idle -= idle;
            try { act(form); }
            catch (Exception ex) { failure = failure ?? ex; form.Close(); }
        };
        Application.Idle += idle;
    }

    void ChooseWheel() => When(f => f.Text.EndsWith("Chooser"), f =>
    {
        ListBox list = f.Controls.OfType<ListBox>().Single();
        list.SelectedIndex = list.Items.Cast<string>().ToList().FindIndex(s => s.EndsWith("[Wheel035]"));
        f.AcceptButton.PerformClick();
    });

    // Each port's box, then its filter boxes.
    static CheckBox[][] Ports(Form f) =>
        f.Controls.OfType<GroupBox>().OrderBy(g => g.Top).Select(g => g.Controls.OfType<CheckBox>().ToArray()).ToArray();

    static Button Button(Form f, string text) => f.Controls.OfType<Button>().Single(b => b.Text == text);

    [Fact]
    public void SetupKeepsTheWheelAndTheActiveCombinations()
    {
        // Port 1 without L, port 2 without SII; ports 3 and 4 have no characters, so they are on.
        profile.WriteValue(ProgId, "ActiveCombos", "0111111" + "1111110");
        ChooseWheel();
        When(f => f is FormCombos, f =>
        {
            CheckBox[][] p = Ports(f);
            Assert.Equal(new[] { "Port 1", "L", "R", "G", "B", "Ha", "OIII", "SII" }, p[0].Select(c => c.Text).ToArray());
            Assert.Equal(new[] { CheckState.Indeterminate, CheckState.Indeterminate, CheckState.Checked, CheckState.Checked },
                p.Select(x => x[0].CheckState).ToArray());
            Assert.False(p[0][1].Checked);
            p[1][0].CheckState = CheckState.Unchecked;  // a click on a partly set port: all its filters off
            p[2][3].Checked = false;
            Assert.Equal(CheckState.Indeterminate, p[2][0].CheckState);
            Button(f, "OK").PerformClick();
        });
        Driver().SetupDialog();
        Assert.Null(failure);
        Assert.Equal("Wheel035", profile.GetValue(ProgId, "ExtFilterWheel"));
        Assert.Equal("0111111" + "0000000" + "1101111" + "1111111", profile.GetValue(ProgId, "ActiveCombos"));
    }

    [Fact]
    public void SetupRefusesAnEmptySelectionAndCancelKeepsTheStoredOne()
    {
        profile.WriteValue(ProgId, "ActiveCombos", "1");
        ChooseWheel();
        When(f => f is FormCombos, f =>
        {
            CheckBox[][] p = Ports(f);
            foreach (CheckBox[] port in p)
                port[0].CheckState = CheckState.Indeterminate;  // a click on a checked port box clears it
            Assert.All(p.SelectMany(x => x), c => Assert.Equal(CheckState.Unchecked, c.CheckState));
            bool told = false;
            When(m => m.Text == "Cannot be empty", m => { told = true; m.Close(); });
            Button(f, "OK").PerformClick();
            Assert.True(told);
            Assert.Equal(DialogResult.None, f.DialogResult);
            p[1][0].CheckState = CheckState.Checked;
            Assert.All(p[1], c => Assert.True(c.Checked));
            Button(f, "Cancel").PerformClick();
        });
        var driver = Driver();
        driver.SetupDialog();
        Assert.Null(failure);
        Assert.Equal("1", profile.GetValue(ProgId, "ActiveCombos"));
        driver.Connected = true;
        driver.Position = 27;                                   // all 4 x 7 combinations still on
        driver.Connected = false;
    }

    [Fact]
    public void PositionsAreThePortsOrTheActiveCombinations()
    {
        var driver = Driver();
        driver.Connected = true;
        driver.Position = 3;
        Assert.Equal(3, driver.Position);
        Assert.Throws<InvalidValueException>(() => driver.Position = 4);
        driver.Connected = false;

        // Port 1 without L, port 2 none, ports 3 and 4 all: 6 + 7 + 7 positions.
        profile.WriteValue(ProgId, "ExtFilterWheel", "Wheel035");
        profile.WriteValue(ProgId, "ActiveCombos", "0111111" + "0000000" + "11");
        driver = Driver();
        driver.Connected = true;
        driver.Position = 5;
        Assert.Equal(6, Wheel035.Reached);
        driver.Position = 6;
        Assert.Equal(0, Wheel035.Reached);
        driver.Position = 19;
        Assert.Equal(6, Wheel035.Reached);
        Assert.Throws<InvalidValueException>(() => driver.Position = 20);
        Assert.Throws<InvalidValueException>(() => driver.Position = -1);
        Wheel035.Moving = true;
        Assert.Equal(-1, driver.Position);
        Wheel035.Moving = false;
        Assert.Equal(19, driver.Position);
        driver.Connected = false;
    }
}
