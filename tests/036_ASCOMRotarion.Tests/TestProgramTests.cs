/*
 * Drives the Rotarion test program's main window through its buttons, as a user would. Wheel036
 * stands as the external wheel: its static Reached records where it was sent, and its Position
 * reads -1 while Moving. When hooks Application.Idle, acts once on the first visible form that
 * matches, records the first exception and closes that form, so the blocking setup call returns.
 * Each test first points the Profile at its own folder and registers Wheel036 there, so the
 * Chooser can list it.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Utilities;
using Xunit;

// The external filter wheel of these tests: 7 filters, found by its class name as a client finds a driver.
public class Wheel036
{
    /// <summary>
    /// Static, so the test can see what the driver's own instance of the wheel was sent.
    /// </summary>
    public static short Reached;
    public static bool Moving;
    public bool Connected { get; set; }
    public string[] Names => new[] { "L", "R", "G", "B", "Ha", "OIII", "SII" };
    public short Position { get => Moving ? (short)-1 : Reached; set => Reached = value; }
}

// The test program's window as its start shows it, driven by its buttons; the driver it reaches by its ProgId
// opens the Chooser and FormCombos on setup. The Profile is a folder of the test's own.
public class TestProgramTests : IDisposable
{
    readonly string folder = Path.Combine(Path.GetTempPath(), "rotarion036-" + Guid.NewGuid().ToString("N"));
    readonly Form form;
    Exception failure;

    public TestProgramTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", folder);
        new Profile { DeviceType = "FilterWheel" }.Register("Wheel036", "Test wheel");
        // Reset because the static value carries over from earlier tests.
        Wheel036.Moving = false;
        form = new ASCOM.Rotarion.Form1();
        form.Show();
    }

    public void Dispose()
    {
        form.Close();
        Directory.Delete(folder, true);
    }

    // Acts on the dialog that matches, once it shows.
    void When(Func<Form, bool> match, Action<Form> act)
    {
        EventHandler idle = null;
        idle = (s, e) =>
        {
            // Idle keeps firing inside a modal dialog's message loop; forms that are not visible
            // are skipped.
            Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && match(f));
            if (dialog == null) return;
            // Unhooked before act, so the handler does not run again for a dialog that act itself
            // opens.
            Application.Idle -= idle;
            try { act(dialog); }
            catch (Exception ex) { failure = failure ?? ex; dialog.Close(); }
        };
        Application.Idle += idle;
    }

    /// <summary>
    /// Searches nested controls and takes the first match; a missing name throws.
    /// </summary>
    T Find<T>(string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    void Click(string name) => Find<Button>(name).PerformClick();

    [Fact]
    public void WithoutAWheelSetupConnectsToTheFourPorts()
    {
        // Cancelling the Chooser leaves no external wheel, so only the four ports are positions.
        When(f => f.Text.EndsWith("Chooser"), f => f.CancelButton.PerformClick());
        Click("btnSetupRotarion");
        Assert.Null(failure);
        Assert.True(Find<Button>("buttonConnect").Enabled);
        Click("buttonConnect");
        Assert.Equal("Disconnect", Find<Button>("buttonConnect").Text);
        Assert.False(Find<Button>("btnSetupRotarion").Enabled);
        Click("cmdGoto3");
        Click("cmdGetPos");
        Assert.Equal("3", Find<Label>("lblPos").Text);
        // With four positions, the fifth button is refused, and the exception passes through
        // PerformClick to the test.
        Assert.Throws<InvalidValueException>(() => Click("cmdGoto5"));
        Click("buttonConnect");
        Assert.Equal("Connect", Find<Button>("buttonConnect").Text);
        Assert.False(Find<Button>("cmdGoto1").Enabled);
    }

    [Fact]
    public void WithAWheelGetPosShowsDashesWhileItMoves()
    {
        When(f => f.Text.EndsWith("Chooser"), f =>
        {
            ListBox list = f.Controls.OfType<ListBox>().Single();
            list.SelectedIndex = list.Items.Cast<string>().ToList().FindIndex(s => s.EndsWith("[Wheel036]"));
            f.AcceptButton.PerformClick();
        });
        // OK keeps the combinations as the dialog shows them.
        When(f => f is ASCOM.Rotarion.FormCombos, f => f.Controls.OfType<Button>().Single(b => b.Text == "OK").PerformClick());
        Click("btnSetupRotarion");
        Assert.Null(failure);
        Click("buttonConnect");
        Click("cmdGoto5");
        Assert.Equal(4, Wheel036.Reached);
        // While the wheel reports -1, the label shows dashes; once it stops, it shows the position
        // again.
        Wheel036.Moving = true;
        Click("cmdGetPos");
        Assert.Equal("---", Find<Label>("lblPos").Text);
        Wheel036.Moving = false;
        Click("cmdGetPos");
        Assert.Equal("5", Find<Label>("lblPos").Text);
    }
}
