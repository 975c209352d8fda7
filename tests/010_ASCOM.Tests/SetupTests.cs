/*
 * Opens the Beaver dome's setup form through Dome.SetupDialog and reads the Profile back to check
 * that OK writes the form's values and Cancel leaves them as they were.
 */
using System.Windows.Forms;
using ASCOM.Beaver;
using ASCOM.Utilities;
using Xunit;

// The driver's setup dialog, opened by SetupDialog as a client opens it.
public class SetupTests
{
    /// <summary>
    /// Reads one ASCOM.Beaver.Dome value from the Profile folder that ASCOM_PROFILE points at, or
    /// "" if it is absent.
    /// </summary>
    static string Stored(string name)
    {
        using (var profile = new Profile { DeviceType = "Dome" })
            return profile.GetValue("ASCOM.Beaver.Dome", name, "");
    }

    [Fact]
    public void StoresTheLinkOnOkOnly()
    {
        // Serial with this path is stored first, so the port box shows it, and a Conn type of 2
        // after OK can only come from the form.
        Controller.Settings(1, "/tmp/ttyBeaverSetup", "");
        var dome = new Dome();
        string shownPort = null;
        using (new User().On<SetupDialogForm>(f =>
        {
            shownPort = User.Find<ComboBox>(f, "comboBoxComPort").Text;
            User.Find<RadioButton>(f, "radioUdp").Checked = true;
            User.Find<TextBox>(f, "textBoxIP").Text = "127.0.0.1";
            User.Find<TextBox>(f, "textBoxPort").Text = "10099";
            User.Find<CheckBox>(f, "chkStatusWin").Checked = true;
            User.Find<CheckBox>(f, "chkAlwaysVisible").Checked = true;
            User.Find<CheckBox>(f, "chkTrace").Checked = true;
            User.Find<Button>(f, "cmdOK").PerformClick();
        }))
            dome.SetupDialog();
        Assert.Equal("/tmp/ttyBeaverSetup", shownPort);
        // 2 is the UDP link type, as Controller.Settings writes it.
        Assert.Equal("2", Stored("Conn type"));
        Assert.Equal("10099", Stored("UDP port"));
        Assert.Equal("127.0.0.1", Stored("IP address"));
        Assert.Equal("True", Stored("Status window always visible"));
        Assert.Equal("True", Stored("Trace Level"));

        using (new User().On<SetupDialogForm>(f =>
        {
            // Switching to serial and then cancelling must leave Conn type at the UDP value stored
            // before.
            User.Find<RadioButton>(f, "radioSerial").Checked = true;
            User.Find<Button>(f, "cmdCancel").PerformClick();
        }))
            dome.SetupDialog();
        Assert.Equal("2", Stored("Conn type"));
        dome.Dispose();
    }
}
