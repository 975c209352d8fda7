/*
 * A test opens the local server window through TelescopeHardware.SetupDialog, which blocks the
 * test thread while the window runs. A second thread waits for the window, works its controls
 * through Invoke on the window's thread, and checks TelescopeHardware's state after each step.
 * ShowAndWork joins the two threads: the worker closes the window when it finishes or fails, which
 * lets SetupDialog return, and any failure is rethrown afterwards on the test thread.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM.DalsaBex.Telescope;
using ASCOM.DeviceInterface;
using ASCOM.LocalServer;
using Xunit;

// The local server's window, as SetupDialog shows it, worked by a user on a thread of their own: each control is
// set or clicked on the window's thread, as a click would.
public class WindowTests : MountTest
{
    FrmMain form;

    /// <summary>
    /// The search goes recursively through nested controls and takes the first match. A missing
    /// name throws, because index 0 of an empty array is out of range.
    /// </summary>
    T Find<T>(string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    /// <summary>
    /// Invoke blocks the calling thread until the action has run on the window's thread, so later
    /// checks see its effects, and exceptions raised inside come back to the caller.
    /// </summary>
    void Ui(Action act) => form.Invoke(act);

    string TextOf(string name)
    {
        string text = null;
        // A control's Text is read on its own thread, and the lambda captures the value out.
        Ui(() => text = Find<Control>(name).Text);
        return text;
    }

    /// <summary>
    /// This reflects into the protected OnMouseDown/OnMouseUp, sending a left press at (5,5).
    /// Holding a button down and then releasing it is something PerformClick cannot do.
    /// </summary>
    static void Mouse(Control button, string what) =>
        typeof(Control).GetMethod(what, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(button, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0) });

    // An open, shown window of the type named; read from the user's thread while the window's thread may change the list.
    static Form Open(string type)
    {
        // A null result, whether no match or a list changed mid-enumeration, makes WaitUntil poll
        // again.
        try { return Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == type && f.Visible && f.IsHandleCreated); }
        catch (System.InvalidOperationException) { return null; }
    }

    void ShowAndWork(Action user)
    {
        Exception failure = null;
        var thread = new Thread(() =>
        {
            try
            {
                // The window is stored in the field that Find and Ui use, after about 10 s of
                // polling at most.
                WaitUntil(() => (form = (FrmMain)Open("FrmMain")) != null);
                user();
            }
            catch (Exception e) { failure = e; }
            finally { form?.BeginInvoke(new Action(form.Close)); }
        });
        thread.Start();
        // This call returns only once the window is closed. The worker's finally closes it through
        // BeginInvoke even when the user action throws, so the test cannot hang here.
        TelescopeHardware.SetupDialog();
        thread.Join();
        // The worker's exception stays attached as the inner exception.
        if (failure != null) throw new Exception("in the window: " + failure.Message, failure);
    }

    [Fact]
    public void ConnectsShowsTheMountAndSendsEachControl()
    {
        ShowAndWork(() =>
        {
            // The device label stays hidden until a client connects, as checked near the end.
            Assert.False(Find<Label>("label_Device").Visible);
            Ui(() =>
            {
                ComboBox ports = Find<ComboBox>("comboBox_ComPort");
                // The pseudo-terminal path is added to the list before it is selected.
                ports.Items.Add(Port);
                ports.SelectedItem = Port;
                Find<Button>("Button_Connect").PerformClick();
            });
            Assert.True(TelescopeHardware.Connected);
            // The button caption switches to its disconnect text, spelled exactly as the window
            // shows it.
            Assert.Equal("Disconnet", TextOf("Button_Connect"));
            Assert.Equal("1.0.5", TextOf("label_FwVersion"));
            Assert.Equal("EQ", TextOf("ComboBox_WorkMode"));
            // The labels fill on the window's periodic refresh, so this polls. At home Dec is 90,
            // and RA must match the hardware value as HMS text.
            WaitUntil(() => TextOf("label_DEC") == "90° 00' 00\"" && TextOf("label_volt") == "12 V" && TextOf("label_Lst") != ""
                && TextOf("label_RA") == new ASCOM.Utilities.Util().HoursToHMS(TelescopeHardware.RightAscension));

            // Site: DMS text to the mount; a bad elevation is shown and changes nothing.
            Ui(() =>
            {
                // DMS text: 48:15:30 is 48 + 15/60 + 30/3600 = 48.258333 degrees.
                Find<TextBox>("textBox_Longitud").Text = "12:30:00";
                Find<TextBox>("textBox_Latitude").Text = "48:15:30";
                Find<TextBox>("textBox_Elevation").Text = "350";
                Find<Button>("Button_SiteSync").PerformClick();
            });
            Assert.Equal(48.258333, TelescopeHardware.SiteLatitude, 6);
            // With the mount at Dec 90, the altitude shown equals the new latitude.
            WaitUntil(() => TextOf("label_ALT") == "48° 15' 30\"");
            // BeginInvoke is used because the error box is modal, and an Invoke would block until
            // the box closed. This thread finds the box and closes it instead.
            form.BeginInvoke(new Action(() =>
            {
                Find<TextBox>("textBox_Elevation").Text = "abc";
                Find<Button>("Button_SiteSync").PerformClick();
            }));
            Form box = null;
            WaitUntil(() => (box = Open("MessageBoxForm")) != null);
            // The box keeps its text in a private field, which is read by reflection.
            Assert.Contains("format", (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
            box.Invoke(new Action(box.Close));
            // The bad text left the earlier 350 in place.
            Assert.Equal(350, TelescopeHardware.SiteElevation);

            // Tracking, its rate, the guide factor and the work mode.
            Ui(() =>
            {
                Find<CheckBox>("CheckBox_Track_On").Checked = false;
                Find<ComboBox>("ComboBox_TrackSpeed").SelectedIndex = 1;
                Find<ComboBox>("ComboBox_Guide_Factor").SelectedIndex = 6;
            });
            Assert.False(TelescopeHardware.Tracking);
            // Index 1 of the rate list selects lunar.
            Assert.Equal(DriveRates.driveLunar, TelescopeHardware.TrackingRate);
            Assert.True(PtlJson.Potocol_GuideFactor(10, out int factor));
            // After index 6 is chosen, the guide factor read back is 7.
            Assert.Equal(7, factor);
            Ui(() => Find<ComboBox>("ComboBox_WorkMode").SelectedIndex = 0);
            Assert.Equal(0, TelescopeHardware.workMode);
            // Work mode 0 turns off the guiding group.
            Ui(() => Assert.False(Find<GroupBox>("groupBox_guiding").Enabled));

            // Hand pad: Down held at speed 9 (without a speed the mount refuses the key), then Home.
            Ui(() => Mouse(Find<Button>("Button_Down"), "OnMouseDown"));
            Thread.Sleep(300);
            Ui(() => Mouse(Find<Button>("Button_Down"), "OnMouseUp"));
            // With no speed chosen, the 300 ms hold leaves Dec exactly at 90.
            Assert.Equal(90, TelescopeHardware.Declination, 6);
            Ui(() =>
            {
                Find<ComboBox>("comboBox_Manuanle_Speed").SelectedIndex = 8;
                Mouse(Find<Button>("Button_Down"), "OnMouseDown");
            });
            Thread.Sleep(1000);
            Ui(() => Mouse(Find<Button>("Button_Down"), "OnMouseUp"));
            // A one-second hold at speed 9 brings Dec into 88..89.5.
            Assert.InRange(TelescopeHardware.Declination, 88, 89.5);
            Ui(() => Find<Button>("Button_Home").PerformClick());
            WaitUntil(() => TelescopeHardware.AtHome);

            // Disconnect; a client's connection then shows the mount in place of the port picker.
            Ui(() => Find<Button>("Button_Connect").PerformClick());
            Assert.False(TelescopeHardware.Connected);
            // After disconnecting, the caption returns to its connect text.
            Assert.Equal("Connet", TextOf("Button_Connect"));
            // This client connection stays open, and MountTest's Dispose drops it.
            new Telescope().Connected = true;
            Ui(() =>
            {
                Assert.True(Find<Label>("label_Device").Visible);
                Assert.False(Find<Button>("Button_Connect").Visible);
            });
            // The label shows the device name in place of the port picker.
            Assert.Equal("DalsaBex EQ", TextOf("label_Device"));
        });
    }
}
