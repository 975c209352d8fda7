/*
 * Tests the EAF focuser driver over a focuser library whose plugged-in focusers are set through
 * EAF_COUNT; leaving it unset lets IDs 0 and 2 both be found. The constructor reloads
 * Settings.Default from the test's own profile folder. Connect writes the chosen ID and the
 * firmware-warning choice before creating a connected Focuser. The reconnection tests shorten the
 * driver's private timer to 100 ms by reflection, then remove and restore the focusers by changing
 * EAF_COUNT. Dialogs and message boxes are answered through User, which runs a handler when a form
 * of a given type appears and records message texts.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using AlvaRa.EAFSDK;
using ASCOM;
using ASCOM.EAF;
using ASCOM.EAF.Properties;
using ASCOM.EAF_MSGBOX;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, over the stand-in focuser library (bin/libEAF_focuser_ASCOM_x64.so): focuser
// ID 0 (firmware 3.3.6, 21.5 degrees) and ID 2 (firmware 3.0.9); EAF_COUNT says how many are plugged in. Its
// settings live in a Profile folder of the test's own.
public class FocuserTests : IDisposable
{
    readonly string profile = Path.Combine(Path.GetTempPath(), "081_" + Guid.NewGuid().ToString("N"));
    Focuser focuser;

    public FocuserTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        Environment.SetEnvironmentVariable("EAF_COUNT", null);
        // Reload drops values a previous test left in memory, so this test starts from its empty
        // profile.
        Settings.Default.Reload();
    }

    public void Dispose()
    {
        Environment.SetEnvironmentVariable("EAF_COUNT", null);
        // Runs whether or not the test connected; a focuser that was never connected is simply set
        // to false.
        if (focuser != null) focuser.Connected = false;
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    Focuser Connect(int id, string donotAskAgain = "true")
    {
        Settings.Default.EAFID = id;
        Settings.Default.DonotAskAgain = donotAskAgain;
        // If connecting throws, the new Focuser is never assigned, so the field keeps its earlier
        // value.
        focuser = new Focuser { Connected = true };
        return focuser;
    }

    static string Stored(string name)
    {
        using (var p = new Profile { DeviceType = "Focuser" }) return p.GetValue("ASCOM.EAF.Focuser", name);
    }

    int WaitForStop()
    {
        // Polls up to 100 times at 50 ms for the move to finish.
        for (int i = 0; i < 100 && focuser.IsMoving; i++) Thread.Sleep(50);
        return focuser.Position;
    }

    [Fact]
    public void ConnectsToTheSavedFocuserAndDisconnects()
    {
        Connect(0);
        Assert.True(focuser.Connected);
        Assert.Equal(21.5, focuser.Temperature);
        focuser.Connected = false;
        Assert.False(focuser.Connected);
        Assert.Throws<NotConnectedException>(() => focuser.Position);
    }

    [Theory]
    [InlineData("0", 0, "No EAF Connection")]        // nothing plugged in
    [InlineData("1", 2, "Communication Failure")]    // the saved focuser is not among those plugged in
    public void RefusesToConnectWithoutItsFocuser(string count, int id, string message)
    {
        // Set before connecting: "0" leaves no focuser, while "1" leaves one plugged in that is
        // not ID 2.
        Environment.SetEnvironmentVariable("EAF_COUNT", count);
        var e = Assert.Throws<DriverException>(() => Connect(id));
        Assert.Equal(message, e.Message);
    }

    [Fact]
    public void MovesToAnAbsolutePositionAndHalts()
    {
        Connect(0);
        // Both limits are 60000 steps after connecting.
        Assert.Equal(60000, focuser.MaxStep);
        Assert.Equal(60000, focuser.MaxIncrement);
        int start = focuser.Position;
        focuser.Move(start + 1000);
        Assert.True(focuser.IsMoving);
        Assert.Equal(start + 1000, WaitForStop());
        focuser.Move(start + 9000);
        Thread.Sleep(300);
        focuser.Halt();
        Assert.False(focuser.IsMoving);
        int halted = focuser.Position;
        Assert.InRange(halted, start + 1001, start + 8999);
        focuser.Move(-5);                                               // dropped: the focuser stays
        Assert.False(focuser.IsMoving);
        // 60001 is one past MaxStep; it throws instead of being clamped, and the position does not
        // change.
        Assert.Equal("Move Failure", Assert.Throws<DriverException>(() => focuser.Move(60001)).Message);
        Assert.Equal(halted, focuser.Position);
        // Moves back to the start so the focuser ends where the test found it.
        focuser.Move(start);
        WaitForStop();
    }

    /// <summary>
    /// The private m_timer drives reconnection; at 100 ms the retries finish quickly enough to
    /// test.
    /// </summary>
    void ReconnectEvery100ms() =>
        ((System.Timers.Timer)typeof(Focuser).GetField("m_timer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(focuser)).Interval = 100;

    [Fact]
    public void ReopensARemovedFocuserWithinFiveTriesEachTime()
    {
        Connect(0);
        ReconnectEvery100ms();
        int at = focuser.Position;
        // Each round removes the focuser and restores it in time. The first round then removes it
        // for longer than the retries last and reconnects by hand, so the second round checks that
        // the retry count has started over.
        for (int round = 0; round < 2; round++)
        {
            Environment.SetEnvironmentVariable("EAF_COUNT", "0");
            Assert.True(focuser.Connected);                             // removed: the retries begin
            Thread.Sleep(250);
            Environment.SetEnvironmentVariable("EAF_COUNT", null);
            // Gives the timer time to reopen the restored focuser.
            Thread.Sleep(600);
            Assert.True(focuser.Connected);
            Assert.Equal(at, focuser.Position);                         // open again
            if (round == 1) break;
            Environment.SetEnvironmentVariable("EAF_COUNT", "0");
            Assert.True(focuser.Connected);
            Thread.Sleep(1500);                                         // five tries failed
            Assert.False(focuser.Connected);
            Environment.SetEnvironmentVariable("EAF_COUNT", null);
            focuser.Connected = true;
        }
    }

    [Fact]
    public void StaysDisconnectedWhenDisconnectedWhileRetrying()
    {
        Connect(0);
        ReconnectEvery100ms();
        Environment.SetEnvironmentVariable("EAF_COUNT", "0");
        Assert.True(focuser.Connected);                                 // removed: the retries begin
        // Disconnecting while retrying must stop the retries, so restoring the focuser does not
        // reopen it.
        focuser.Connected = false;
        Environment.SetEnvironmentVariable("EAF_COUNT", null);
        Thread.Sleep(600);
        Assert.False(focuser.Connected);
        Assert.Throws<NotConnectedException>(() => focuser.Position);
    }

    [Fact]
    public void DisconnectsAtOnceWhenNotToReconnect()
    {
        // With Reconnect off, losing the focuser disconnects it at once, which the next read of
        // Connected shows.
        Settings.Default.Reconnect = false;
        Connect(0);
        Environment.SetEnvironmentVariable("EAF_COUNT", "0");
        Assert.False(focuser.Connected);
        Environment.SetEnvironmentVariable("EAF_COUNT", null);
        Assert.Throws<NotConnectedException>(() => focuser.Position);
    }

    [Fact]
    public void WarnsOfOldFirmwareUntilToldNotTo()
    {
        // One answer is taken for each warning box, in order; an answer left over means that a
        // warning did not appear.
        var answers = new Queue<string>(new[] { "btnIgnore", "btnDonotAsk" });
        using (var user = new User())
        {
            user.On<TipsMsgBox>(box => User.Find<Button>(box, answers.Dequeue()).PerformClick());
            Connect(0, "false").Connected = false;                      // 3.3.6: no warning
            Assert.Equal(2, answers.Count);
            Connect(2, "false").Connected = false;                      // 3.0.9: "Continue to use"
            // Continue leaves the choice unsaved, so the next connect warns again.
            Assert.Equal("false", Stored("DonotAskAgain"));
            focuser.Connected = true;                                   // warned again: "Don't remind me again"
            focuser.Connected = false;
            Assert.Equal("true", Stored("DonotAskAgain"));
            focuser.Connected = true;                                   // no more
            Assert.Empty(answers);
        }
    }

    [Fact]
    public void SetupDialogEditsTheFocusersAndSavesTheChoice()
    {
        focuser = new Focuser();
        Environment.SetEnvironmentVariable("EAF_COUNT", "0");
        using (var user = new User())
        {
            // With no focuser present the dialog must not open; only a message is shown.
            user.On<SetupDialogForm>(f => Assert.Fail("no focuser: no dialog"));
            focuser.SetupDialog();
            Assert.Equal(new[] { "No EAF detected" }, user.Messages);
        }
        Environment.SetEnvironmentVariable("EAF_COUNT", null);
        using (var user = new User())
        {
            user.On<RWIDForm>(f =>
            {
                User.Find<TextBox>(f, "textBox_ID").Text = "Lab1";
                User.Find<Button>(f, "button_ok").PerformClick();
            });
            user.On<SetupDialogForm>(f =>
            {
                var combo = User.Find<ComboBox>(f, "comboBox_focuser");
                Assert.Equal("EAF(ID0)", combo.Text);
                // Opens RWIDForm, which the handler above answers with Lab1, and the combo then
                // shows the new alias.
                User.Find<Button>(f, "button_set_alias").PerformClick();
                Assert.Equal("EAF(Lab1)", combo.Text);
                User.Find<Button>(f, "button_set_zero").PerformClick();          // answered Yes
                Assert.Equal("0", User.Find<Label>(f, "label_currentStep").Text);

                combo.SelectedIndex = 1;                                          // ID 2, firmware 3.0.9
                // The alias button is hidden for firmware 3.0.9.
                Assert.False(User.Find<Button>(f, "button_set_alias").Visible);
                User.Find<CheckBox>(f, "checkBox_direction").Checked = true;
                // 300 is above the 255 limit; the message and the backlash of 255 read below show
                // what the driver did with it.
                User.Find<TextBox>(f, "textBox_backlash").Text = "300";
                // 70000 is past 60000 and brings a message; 50000 is then accepted.
                User.Find<TextBox>(f, "textBox_maxstep").Text = "70000";
                User.Find<TextBox>(f, "textBox_maxstep").Text = "50000";
                User.Find<CheckBox>(f, "checkBox_reconncet").Checked = false;
                EAFdll.GetReverse(2, out bool reverse);
                EAFdll.GetBacklash(2, out int backlash);
                EAFdll.GetMaxStep(2, out int maxStep);
                Assert.Equal((true, 255, 50000), (reverse, backlash, maxStep));
                User.Find<Button>(f, "cmdOK").PerformClick();
            });
            focuser.SetupDialog();
            // The messages come in this order: the zero question, then the backlash range, then
            // the max step range.
            Assert.Equal(new[] { "Do you want to set current position as zero?", "Please set the backlash between 0~255!",
                "The correct range of the max step is: 1~60000" }, user.Messages);
        }
        // The chosen ID 2 is saved, with the name EAF(ID2) rather than an alias.
        Assert.Equal("2", Stored("EAFID"));
        Assert.Equal("EAF(ID2)", Stored("EAFRname"));
        Assert.Equal("False", Stored("Reconnect"));
        Assert.Equal(EAFdll.EAF_ERROR_CODE.EAF_ERROR_CLOSED, EAFdll.GetBeep(2, out bool beep));  // the dialog closed it
    }

    [Fact]
    public void SetupDialogBearsBoxesEmptiedToBeRetyped()
    {
        focuser = new Focuser();
        using (var user = new User())
        {
            user.On<SetupDialogForm>(f =>
            {
                // All four boxes are emptied, as by a user about to retype them.
                foreach (string box in new[] { "textBox_move_step", "textBox_maxstep", "textBox_backlash", "textBox_target_step" })
                    User.Find<TextBox>(f, box).Text = "";
                var move = User.Find<Button>(f, "button_move");
                // Focus moves to the button before the click, as it would when a user clicks.
                move.Focus();
                move.PerformClick();                                              // nothing to move to
                User.Find<TextBox>(f, "textBox_backlash").Text = "20";
                EAFdll.GetBacklash(0, out int backlash);
                Assert.Equal(20, backlash);
                User.Find<Button>(f, "cmdOK").PerformClick();
            });
            focuser.SetupDialog();
            // Only the empty move step brings a message; the other emptied boxes bring none.
            Assert.Equal(new[] { "Step scale is [0, 60000]" }, user.Messages);
        }
    }
}
