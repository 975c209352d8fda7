/*
 * Runs the focuser driver as a client would and checks what its control pad shows and what reaches
 * the drive. Pad.Run takes the drive's reply as its first argument: empty for the default drive, a
 * firmware string for another drive, or null for no port. It runs the body, then passes the
 * drive's command log to the optional check at the end. Connect waits for the version label,
 * Settled waits until the shared position stops changing, and Count tallies commands in the log.
 * The tests find the pad's controls by name and raise their events, so each step follows a user's
 * click.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using ASCOM.LocalServer;
using ASCOM.LocalServer.Servers.Properties;
using ASCOM.SytedorFD_v2;
using Xunit;
using Driver = ASCOM.SytedorFocuser_v1.Focuser.Focuser;

// The driver as a client creates it: connecting opens the control pad on the stand-in drive (Pad.cs), which starts
// at 0 and moves 2000 steps a second; its limits are ±999999 until set.
public class PadTests
{
    /// <summary>
    /// The version the default drive reports; Connect compares LabelVersion against it, and the
    /// other tests pass their own firmware string.
    /// </summary>
    const string V13 = "Sytedor Focuser Drive v1.3";

    static Driver Connect(string version = V13)
    {
        // Setting Connected opens the pad, and the pad fills its labels after connecting. Waiting
        // for the version label keeps later steps from reading controls that are still empty.
        var focuser = new Driver();
        focuser.Connected = true;
        Pad.WaitFor(() => Pad.Text("LabelVersion") == version, "version shown");
        return focuser;
    }

    static long Settled()
    {
        long was;
        // Samples the shared position every 300 ms and stops only when two samples agree and the
        // driver's static moving flag is clear. Example: readings of 2400, then 3000, then 3000
        // with _IsMoving false return 3000.
        do { was = CtrlPad.FD_pos; Thread.Sleep(300); } while (was != CtrlPad.FD_pos || Driver._IsMoving);
        return was;
    }

    /// <summary>
    /// Counts lines in the log where the "&lt;- " marker is followed by the command. Regex.Escape
    /// keeps the command's characters literal, so ":P#" pressed twice counts 2.
    /// </summary>
    static int Count(string log, string command) => Regex.Matches(log, "<- " + Regex.Escape(command)).Count;

    [Fact]
    public void OpensThePadAndMovesThroughTheDriver() => Pad.Run("", () =>
    {
        Control.CheckForIllegalCrossThreadCalls = true;         // as under a debugger: a control used off its thread throws
        Driver focuser = Connect();
        // Opacity is read through Invoke on the pad's thread because the cross-thread check set
        // above would throw on a direct read.
        Pad.WaitFor(() => (double)Pad.Window.Invoke((Func<double>)(() => Pad.Window.Opacity)) == 1, "pad shown");
        Pad.WaitFor(() => Pad.Text("lbID") == "Serial No: SY200417", "serial number shown");
        Assert.True(Pad.Get<Control>("btnSetLimitPos").Enabled);
        Assert.Equal(21.5, focuser.Temperature);
        Pad.WaitFor(() => Pad.Text("labelHumidityNum") == "45.00", "humidity shown");   // at the tick after the first reading

        // The wait for IsMoving stops Settled from returning the old position 0 before the move
        // begins. The log check after the body expects exactly one :L3000# for this move.
        focuser.Move(3000);
        Pad.WaitFor(() => focuser.IsMoving, "moving");
        Assert.Equal(3000, Settled());
        Assert.Equal(3000, focuser.Position);
        Pad.WaitFor(() => Pad.Text("LabelPositionNum") == "3000", "position shown");
        Assert.Equal(3000, Settings.Default.LastPos);          // kept for a drive without v1.3

        // A second client connecting to the same pad raises the user count to 2. It disconnects
        // again before the halt below, and only the first client is counted for that.
        var second = new Driver { Connected = true };
        Pad.WaitFor(() => Pad.Text("lbUserNum") == "Users: 2", "two clients counted");
        second.Connected = false;

        // At 2000 steps a second, half a second down from 3000 covers about 1000 steps. The halt
        // therefore leaves the drive strictly between the start and the target.
        focuser.Move(-4000);
        Thread.Sleep(500);
        focuser.Halt();
        Assert.InRange(Settled(), -4000 + 1, 3000 - 1);
        focuser.Connected = false;
    }, device => Assert.Equal(1, Count(device, ":L3000#")));

    [Fact]
    public void ReadsTheDottedReadingsWhereTheCultureWritesAComma() => Pad.Run("", () =>
    {
        // A German culture formats the label as "21,50". The driver still has to read the device's
        // dotted "21.50" as 21.5.
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.GetCultureInfo("de-DE");
        Driver focuser = Connect();
        Pad.WaitFor(() => Pad.Text("LabelTempNum") == "21,50", "temperature shown");
        Assert.Equal(21.5, focuser.Temperature);
        Assert.Equal(45, Driver.humidity);
        focuser.Connected = false;
    });

    [Fact]
    public void JogsStopsHomesAndSendsFromThePad() => Pad.Run("", () =>
    {
        Connect();
        var press = new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0);
        // Holding the outward jog for half a second moves the drive up. Releasing the button stops
        // it above 0.
        Pad.Raise("btn_focus_out", "MouseDown", press);
        Thread.Sleep(500);
        Pad.Raise("btn_focus_out", "MouseUp", press);
        Assert.True(Settled() > 0);
        Pad.Set(p => Pad.Get<CheckBox>("chkBoxInvert").Checked = true);
        // With inversion on, the same button runs inward. One second at 2000 steps a second
        // outruns the earlier half second, so the drive ends below 0.
        Pad.Raise("btn_focus_out", "MouseDown", press);         // inverted: runs in
        Thread.Sleep(1000);
        Pad.Raise("btn_focus_out", "MouseUp", press);
        Assert.True(Settled() < 0);

        // Answer sets the reply to the next message box. After Cancel the drive does not move, and
        // LastBox holds the question that was asked.
        Pad.Answer = "Cancel";
        Pad.Raise("btnHome", "Click");
        Assert.Equal("Are you sure to go home?", Pad.LastBox);
        Pad.Answer = "OK";
        // The menu item homes the drive like the button, and with OK the drive settles at 0. The
        // log check expects exactly one :H#.
        Pad.Raise("homeToolStripMenuItem", "Click");
        Assert.Equal(0, Settled());

        // A raw command typed into the box is sent, and the box is cleared. All three stop
        // controls are then pressed, and the drive halts between -9000 and 0.
        Pad.Set(p => Pad.Get<TextBox>("TextBoxCommand").Text = ":L-9000#");
        Pad.Raise("BtnSendCommand", "Click");
        Assert.Equal("", Pad.Text("TextBoxCommand"));
        Thread.Sleep(500);
        foreach (string stop in new[] { "btnStop", "btnStop2", "stopToolStripMenuItem" }) Pad.Raise(stop, "Click");
        Assert.InRange(Settled(), -9000 + 1, -1);

        // Pressing at (10,10) and moving to (40,30) on the bottom bar drags the window by (30,20).
        System.Drawing.Point at = Pad.Window.Location;           // dragged by the bottom bar
        Pad.Raise("panelbottom", "MouseDown", new MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0));
        Pad.Raise("panelbottom", "MouseMove", new MouseEventArgs(MouseButtons.Left, 0, 40, 30, 0));
        Assert.Equal(new System.Drawing.Point(at.X + 30, at.Y + 20), Pad.Window.Location);
    }, device =>
    {
        Assert.Equal(2, Count(device, ":P#"));                   // one press sends it twice
        Assert.Equal(2, Count(device, ":N#"));
        Assert.Equal(1, Count(device, ":H#"));
        Assert.True(Count(device, ":e#") >= 5);
    });

    [Fact]
    public void GoesAndSetsPositionOnlyWithinTheSoftLimits() => Pad.Run("", () =>
    {
        Connect();
        Thread.Sleep(500);                                       // the window takes its narrow width from X first
        int narrow = Pad.Window.Width;
        Pad.Raise("advencedToolStripMenuItem", "Click");
        // Opening the advanced panel widens the window by the panel's width plus 5. Closing the
        // panel returns the narrow width.
        Assert.Equal(narrow + Pad.Get<Panel>("panelAdvanced").Width + 5, Pad.Window.Width);
        Pad.Set(p => Pad.Get<NumericUpDown>("numericUpDownLimitPos").Value = 5000);
        Pad.Raise("btnSetLimitPos", "Click");
        // The wait holds until the driver's static + limit and the pad's label both show 5000.
        Pad.WaitFor(() => Driver.Limit_pos == 5000 && Pad.Text("NumLimitPos") == "5000", "+ limit taken");

        // The pad refuses a - limit of 6000 with a message box. It also refuses a move to 6000,
        // which is past the + limit of 5000, so neither value reaches the drive.
        Pad.Set(p => Pad.Get<NumericUpDown>("numericUpDownLimitNeg").Value = 6000);
        Pad.Raise("btnSetLimitNeg", "Click");
        Assert.StartsWith("Invalid Setting", Pad.LastBox);
        Pad.Set(p => Pad.Get<NumericUpDown>("numericUpDown_Position").Value = 6000);
        Pad.Raise("btn_target_go", "Click");
        Assert.Equal("Over Limit :0", Pad.LastBox);

        Pad.Set(p => Pad.Get<NumericUpDown>("numericUpDown_Position").Value = 1500);
        // Pressing Return in the position box asks for confirmation first, then moves to 1500.
        Pad.Raise("numericUpDown_Position", "KeyDown", new KeyEventArgs(Keys.Return));
        Assert.Equal("Move to 1500 ?", Pad.LastBox);
        Assert.Equal(1500, Settled());
        // This button takes the current position, 1500, as the - limit, so the soft range becomes
        // 1500 to 5000.
        Pad.Raise("btnBoxSetNegLim", "Click");
        Pad.WaitFor(() => Driver.Limit_neg == 1500, "- limit taken");

        // Setting the current position to 7000, outside 1500 to 5000, is refused. 4000 is
        // accepted, and the log check expects :Y4000# once and :Y7000# never.
        Pad.Set(p => Pad.Get<NumericUpDown>("numericUpDownSetCurrentPos").Value = 7000);
        Pad.Raise("btnSetCurrentPos", "Click");
        Assert.Equal("Invalid Input", Pad.LastBox);
        Pad.Set(p => Pad.Get<NumericUpDown>("numericUpDownSetCurrentPos").Value = 4000);
        Pad.Raise("btnSetCurrentPos", "Click");
        Assert.Equal(4000, Settled());

        Pad.Raise("btnClearLimit", "Click");
        // Clearing restores the default limits of ±999999 in the driver.
        Pad.WaitFor(() => Driver.Limit_pos == 999999 && Driver.Limit_neg == -999999, "limits cleared");
        Pad.Raise("btnFormClose", "Click");
        Assert.Equal(narrow, Pad.Window.Width);
    }, device =>
    {
        Assert.Equal(0, Count(device, ":Z6000#") + Count(device, ":L6000#") + Count(device, ":Y7000#"));
        Assert.Equal(1, Count(device, ":Y4000#"));
    });

    [Fact]
    public void OtherFirmwareTakesTheLastPositionWithoutLimits() => Pad.Run("Sytedor Focuser Drive v1.2 product=FDR51", () =>
    {
        Settings.Default.LastPos = 4321;                         // left by the last session
        Settings.Default.Save();
        // With v1.2 firmware the driver sends the saved LastPos to the drive, so the drive
        // position becomes 4321.
        Connect("Sytedor Focuser Drive v1.2");
        Pad.WaitFor(() => CtrlPad.FD_pos == 4321, "last position set");
        // The product named in the reply disables homing. The limit controls are disabled too, yet
        // the window stays usable and no message box opens.
        Pad.WaitFor(() => !Pad.Get<Control>("btnHome").Enabled, "no home on an FDR51");
        Assert.False(Pad.Get<Control>("btnSetLimitPos").Enabled);
        Assert.True(Pad.Window.Enabled);
        Assert.Empty(Pad.Boxes);
    });

    [Fact]
    public void AnIncompatibleDriveShowsTheErrorWindow() => Pad.Run("Other Drive v2", () =>
    {
        // A reply that is not a known drive opens the error window, disables the pad and closes
        // the shared port. The only message box is the version warning.
        Driver focuser = Connect("Other Drive v2");
        Pad.WaitFor(() => Application.OpenForms.OfType<ErrorDialog>().Any(f => f.Visible), "error window shown");
        Pad.WaitFor(() => !Pad.Window.Enabled, "pad disabled");
        Assert.False(CtrlPad.SharedSerial.IsOpen);
        Thread.Sleep(1000);                                      // the reader stops with the port: no box after the warning
        Assert.Equal("Driver version incompatible,\n please check your driver version", Pad.Boxes.Single());
        Pad.Ends(() => focuser.Connected = false);
    });

    [Fact]
    public void AMissingPortShowsTheErrorWindowUntilDisconnected() => Pad.Run(null, () =>
    {
        // With no port the driver shows the error window and a single "Serial Error" box.
        var focuser = new Driver { Connected = true };
        Pad.WaitFor(() => Application.OpenForms.OfType<ErrorDialog>().Any(f => f.Visible), "error window shown");
        Assert.Equal("Serial Error", Pad.Boxes.Single());
        Pad.Ends(() => focuser.Connected = false);
    });

    [Fact]
    public void ClosingThePadEndsTheProgram() => Pad.Run("", () =>
    {
        Connect();
        // Closing asks first: after Cancel the program keeps running, and after OK Pad.Ends wraps
        // the click that closes it.
        Pad.Answer = "Cancel";
        Pad.Raise("lbClose", "Click");
        Assert.StartsWith("Are you sure to close", Pad.LastBox);
        Pad.Answer = "OK";
        Pad.Ends(() => Pad.Raise("lbClose", "Click"));
    });
}
