/*
 * Tests the settings, the serial link and the setup dialog that telescope clients share, using
 * instances from NewTelescope. The checks read both the stored profile and the static Settings
 * fields. The shared port opens when the first client connects and closes only after the last one
 * disconnects.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using ASCOM.SelteDex;
using ASCOM.Utilities;
using Xunit;

// The shared settings, serial link and setup dialog, as 047's Telescope uses them.
public class SharedResourcesTests : MountTest
{
    const string Id = "ASCOM.SelteDex.Telescope";

    [Fact]
    public void SetupDialogStoresTheSettingsOnOkOnly()
    {
        Telescope t = NewTelescope();
        Setup(t, "/tmp/ttySelteDexOther", "cmdOK");
        var profile = new Profile { DeviceType = "Telescope" };
        Assert.Equal("/tmp/ttySelteDexOther", profile.GetValue(Id, "COM port"));
        Assert.Equal("True", profile.GetValue(Id, "Auto unpark after connect"));
        Assert.True(Settings.autoUnparkAfterConnect);
        // Cancel leaves both the profile and Settings.comPortName at the value that the OK run
        // saved.
        Setup(t, "COM3", "cmdCancel");
        Assert.Equal("/tmp/ttySelteDexOther", profile.GetValue(Id, "COM port"));
        Assert.Equal("/tmp/ttySelteDexOther", Settings.comPortName);
    }

    static void Setup(Telescope t, string port, string button)
    {
        // The handler is declared as null first so that the lambda can remove itself. It runs on
        // Application.Idle inside the modal dialog's loop, waits for a visible form, and detaches
        // before it fills the form, so it acts only once.
        EventHandler fill = null;
        fill = (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            Application.Idle -= fill;
            form.Controls.Find("tfComPort", true)[0].Text = port;
            ((CheckBox)form.Controls.Find("chkAutoUnpark", true)[0]).Checked = true;
            ((Button)form.Controls.Find(button, true)[0]).PerformClick();
        };
        Application.Idle += fill;
        t.SetupDialog();
    }

    [Fact]
    public void TwoClientsShareThePortUntilTheLastLetsGo()
    {
        Telescope a = NewTelescope(), b = NewTelescope();
        a.Connected = true;
        b.Connected = true;
        a.Connected = false;
        Assert.False(a.Connected);
        Assert.True(b.Connected);
        Assert.Equal(2.0, b.RightAscension, 6);    // the port stays open for the other client
        // The port closes only when this last client disconnects, and the next connect opens it
        // again.
        b.Connected = false;
        Assert.False(SharedResources.isConnected());
        Assert.False(SharedResources.SharedSerial.Connected);
        a.Connected = true;                        // and opens again for the next
        Assert.Equal(2.0, a.RightAscension, 6);
    }

    [Fact]
    public void AFailedOpenIsShownAndNotCounted()
    {
        Settings.comPortName = "/tmp/ttySelteDexMissing";
        Telescope t = NewTelescope();
        // A failed open shows a message box and is not counted as a connection, so a later send
        // returns an empty string instead of going out.
        Assert.Equal("LORDARIO_Multidriver Serial port not opened for /tmp/ttySelteDexMissing", MessageBoxOf(() => t.Connected = true));
        Assert.False(t.Connected);
        Assert.False(SharedResources.isConnected());
        Assert.Equal("", SharedResources.SendMessage(":GVH#\n"));
        Settings.comPortName = Port;
        t.Connected = true;
        Assert.True(t.Connected);
        Assert.Equal("", SharedResources.SendMessage(""));   // an empty command is not sent
        Assert.Equal("=P#\n", SharedResources.SendMessage(":GSS#\n"));
    }
}
