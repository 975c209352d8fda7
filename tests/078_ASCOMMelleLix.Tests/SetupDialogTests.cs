/*
 * Works the focuser's setup dialog from a pool thread while the test thread is blocked in
 * SetupDialog. Each test runs inside Alone.Run with a temperature argument, and its second lambda
 * checks the device's log after the dialog has closed. Controls are found by name anywhere in the
 * form and are touched only through Invoke or BeginInvoke, because the form belongs to the
 * driver's UI thread. Settings are checked afterwards by reading the profile under the driver's
 * id.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Forms;
using ASCOM.MelleLix;
using ASCOM.Utilities;
using Xunit;

// The setup dialog as the driver opens it, beside the stand-in focuser (bin/Devices.exe mellelix -2.15) as the only
// serial port (Alone); its controls are worked as its user works them.
public class SetupDialogTests
{
    const string Id = "ASCOM.MelleLix.Focuser";

    /// <summary>
    /// Reads one value back from the profile under the driver's id.
    /// </summary>
    static string Stored(string name)
    {
        using (var p = new Profile { DeviceType = "Focuser" }) return p.GetValue(Id, name);
    }

    // Works the dialog on its own thread while the driver shows it; the dialog is closed in the end whatever happens.
    static void WithDialog(Focuser focuser, Action<Form, Func<string, Control>> user)
    {
        // The user's actions run on a pool thread because SetupDialog below does not return until
        // the form is closed.
        Task task = Task.Run(() =>
        {
            // Blocks until the driver's form with this name is visible, with 15 passed as the
            // limit.
            Form form = Alone.Shown("SetupDialogForm", 15);
            // Find also searches nested controls; [0] takes the first match and throws if no
            // control has that name.
            try { user(form, name => form.Controls.Find(name, true)[0]); }
            catch { form.BeginInvoke((Action)form.Close); throw; }    // the user's OK has closed it otherwise
        });
        focuser.SetupDialog();
        // Rethrows any assertion failure from the user's thread on the test thread.
        task.Wait();
    }

    /// <summary>
    /// Invoke waits for PerformClick to run on the form's thread, so the click's effects can be
    /// seen as soon as this returns.
    /// </summary>
    static void Click(Form form, Control button) => form.Invoke((Action)((Button)button).PerformClick);

    [Fact]
    public void FindsTheFocuserAndKeepsItsPort() => Alone.Run("-2.15", () =>
    {
        var focuser = new Focuser();
        string port = null, temperature = null;
        // Reading both values and clicking OK happen in one Invoke, so the form closes only after
        // both are taken.
        WithDialog(focuser, (form, control) => form.Invoke((Action)(() =>
        {
            port = control("comboBoxComPort").Text;
            temperature = control("currtemp").Text;
            ((Button)control("cmdOK")).PerformClick();
        })));
        Assert.Equal("/dev/ttyUSB77", port);
        Assert.Equal("-2.15", temperature);
        Assert.Equal("/dev/ttyUSB77", Stored("COM Port"));
        focuser.Connected = true;
        Assert.Equal(32000, focuser.Position);
        focuser.Connected = false;
    }, device => Assert.Contains("<- :B000000#  -> :B010050#:B020020#", device));

    [Fact]
    public void SetsThePositionAndTheAdvancedSettingsOnceTheLinkIsOpen() => Alone.Run("-2.15", () =>
    {
        var focuser = new Focuser();
        WithDialog(focuser, (form, control) =>
        {
            var menu = (MenuStrip)control("menuStrip1");
            Click(form, control("Btnclose"));
            // BeginInvoke is used instead of Invoke because the click opens a message box that
            // holds the UI thread; Alone.Box reads that box.
            form.BeginInvoke((Action)((Button)control("buttonzero")).PerformClick);
            Assert.Contains("通信端口没有打开", Alone.Box());
            // Unchecking the language box makes the next message come in English, as the assertion
            // below shows.
            form.Invoke((Action)(() => ((CheckBox)control("checklang")).Checked = false));
            form.BeginInvoke((Action)menu.Items["advancedToolStripMenuItem"].PerformClick);
            Assert.Equal("Please Connect Comm Port First", Alone.Box());

            Click(form, control("Btnopen"));
            form.Invoke((Action)(() => control("zeroposition").Text = "1"));
            Click(form, control("buttonzero"));
            form.BeginInvoke((Action)menu.Items["advancedToolStripMenuItem"].PerformClick);
            // The advanced form is shown as a form of its own, so it is found by name and worked
            // through its own Invoke.
            Form advanced = Alone.Shown("advancedsetup", 15);
            advanced.Invoke((Action)(() =>
            {
                Assert.Equal(4m, ((NumericUpDown)advanced.Controls["motorspeed"]).Value);    // as read from the focuser
                ((NumericUpDown)advanced.Controls["motorspeed"]).Value = 8;
                ((CheckBox)advanced.Controls["chkReverse"]).Checked = true;
                ((Button)advanced.Controls["cmdOK"]).PerformClick();
            }));
            // Closing and reopening the link makes the driver read its settings from the device
            // again, which the reverse check below depends on.
            Click(form, control("Btnclose"));
            Click(form, control("Btnopen"));
            form.Invoke((Action)(() => ((CheckBox)control("chkTrace")).Checked = true));
            Click(form, control("cmdOK"));
        });
        Assert.True(Focuser.motorreverseState);                 // read back from the focuser
        Assert.Equal("1", Stored("Last Position"));
        Assert.Equal("8", Stored("mymotorspped"));
        Assert.Equal("True", Stored("Trace Level"));
        Assert.Equal("False", Stored("language CHN"));
    }, device =>
    {
        // Zeroing with 1 in the box sends S000001.
        Assert.Contains("<- :S000001#\n", device);
        // The advanced OK sends its frames in this order, one per line, with the new speed 8
        // appearing as Z000008.
        Assert.Contains("<- :Z000008#\n<- :R000001#\n<- :F000001#\n<- :B010050#\n<- :B020020#\n", device);
        // A Z000000 query made after the change gets Z000008 back from the device.
        Assert.Contains("<- :Z000000#  -> :Z000008#", device);
    });
}

static partial class Alone { const string Device = "MelleLix"; }
