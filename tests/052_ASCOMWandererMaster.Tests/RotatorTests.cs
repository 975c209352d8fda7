using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ASCOM.WandererMaster;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, with the stand-in rotator (bin/Devices.exe rotator1500001 WandererMasterRotator)
// as the only serial port. 106 steps a degree; 1500010 goes before each move.
public class RotatorTests
{
    [Fact]
    public void SavesTheSetup() => Alone.Run("WandererMasterRotator", () =>
    {
        var rotator = new Rotator();
        // SetupDialog below blocks until its form closes, so the form is filled in and confirmed
        // from another task, which waits up to 5 s for the form to appear.
        Task.Run(() =>
        {
            Form dialog = Alone.Shown("SetupDialogForm");
            dialog.Invoke((Action)(() =>
            {
                // The first combo box and the first check box of the form; the Profile reads below
                // show that they hold the port and the trace setting.
                dialog.Controls.OfType<ComboBox>().First().Text = "COM7";
                dialog.Controls.OfType<CheckBox>().First().Checked = true;
                dialog.Controls.OfType<Button>().First(b => b.Text == "OK").PerformClick();
            }));
        });
        rotator.SetupDialog();
        var profile = new Profile { DeviceType = "Rotator" };
        Assert.Equal("COM7", profile.GetValue("ASCOM.WandererMaster.Rotator", "COM Port"));
        Assert.Equal("True", profile.GetValue("ASCOM.WandererMaster.Rotator", "Trace Level"));
    });

    [Fact]
    public void ConnectsMovesAndKeepsThePosition() => Alone.Run("WandererMasterRotator", () =>
    {
        var rotator = new Rotator();
        Assert.Equal(3, rotator.InterfaceVersion);
        rotator.Connected = true;
        Assert.True(rotator.Connected);
        Assert.Equal("Device Firmware : 20240101", rotator.DriverInfo);
        // Connecting shows the control panel Form1; Alone.Shown waits up to 5 s for it.
        Assert.NotNull(Alone.Shown("Form1"));
        // 12 degrees is 12 × 106 = 1272 steps, which the log check after the body expects right
        // after 1500010.
        rotator.Move(12);
        Assert.Equal(12, rotator.Position);
        rotator.MoveAbsolute(20);
        Assert.Equal(20, rotator.Position);
        rotator.MoveAbsolute(5);                            // 15.5 degrees sent, 15 counted
        Assert.Equal(5, rotator.Position);
        rotator.Move(-10);                                  // through zero
        Assert.Equal(355, rotator.Position);
        Assert.Empty(Alone.Boxes);                          // every move made in full: no cable wrap
        rotator.Connected = false;
        Assert.False(rotator.Connected);
        // The panel is looked for only after 500 ms, giving it time to close after the disconnect.
        Thread.Sleep(500);
        Assert.DoesNotContain(Application.OpenForms.Cast<Form>(), f => f.Name == "Form1");
        Assert.Equal(355, new Rotator().Position);          // kept in the Profile
    }, device => Assert.Contains("<- 1500010\n<- 1272\n", device));

    [Fact]
    public void AddsBacklashWhenTheDirectionTurns() => Alone.Run("WandererMasterRotator", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Move(10);
        rotator.Move(-5);                                   // 5.5 degrees sent, 5 counted
        Assert.Equal(5, rotator.Position);
        rotator.Move(-5);
        Assert.Equal(0, rotator.Position);
        rotator.Connected = false;
    }, device =>
    {
        // Out: 10 × 106 = 1060. The turn back adds 0.5 degree, so 5.5 × 106 = 583 steps are sent
        // negative. The second -5 keeps the direction, so only 5 × 106 = 530 are sent.
        Assert.Contains("<- 1060\n", device);
        Assert.Contains("<- -583\n", device);
        Assert.Contains("<- -530\n", device);
    });

    [Fact]
    public void ReversesAndKeepsTheDirection() => Alone.Run("WandererMasterRotator", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Reverse = true;
        // With Reverse set, 10 degrees forward go out as -1060 steps.
        rotator.Move(10);
        Assert.Equal(10, rotator.Position);                 // this read stores the direction
        rotator.Connected = false;
        // A new instance gets the stored direction back when it connects.
        var again = new Rotator();
        again.Connected = true;
        Assert.True(again.Reverse);
        again.Connected = false;
    }, device => Assert.Contains("<- -1060\n", device));

    [Fact]
    public void GoesToZeroFromThePanel() => Alone.Run("WandererMasterRotator", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Move(20);
        Alone.Click("Go Zero");
        Assert.Equal(0, rotator.Position);
        Assert.Equal(0, rotator.MechanicalPosition);
        rotator.Connected = false;
    }, device => Assert.Contains("<- -2120\n-> -20.00A  at 0.00", device));

    [Fact]
    public void HaltsAMove() => Alone.Run("WandererMasterRotator", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        // Move runs on another task because it returns only when the move ends. After 1.5 s the
        // rotator is still on its way to 90 degrees, and Halt lets the task return early.
        Task move = Task.Run(() => rotator.Move(90));
        Thread.Sleep(1500);
        Assert.True(rotator.IsMoving);
        rotator.Halt();
        move.Wait();
        Assert.False(rotator.IsMoving);
        Assert.InRange(rotator.Position, 10, 60);           // where the rotator stopped
        Assert.Empty(Alone.Boxes);                          // no cable wrap
        rotator.Connected = false;
    }, device => Assert.Contains("<- Stop", device));

    [Fact]
    public void SyncsTheSkyPositionAndMovesMechanically() => Alone.Run("WandererMasterRotator", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Move(10);
        // Sync changes only the sky position, leaving an offset of 90 between sky (100) and
        // mechanical (10). MoveMechanical(15) then turns 5 degrees, 5 × 106 = 530 steps.
        rotator.Sync(100);
        Assert.Equal(100, rotator.Position);
        Assert.Equal(10, rotator.MechanicalPosition);
        rotator.MoveMechanical(15);
        Assert.Equal(15, rotator.MechanicalPosition);
        Assert.Empty(Alone.Boxes);                          // the full 5 degrees: no cable wrap
        rotator.Connected = false;
    }, device => Assert.Contains("<- 530\n", device));

    [Fact]
    public void RefusesAnotherModel() => Alone.Run("QuateBex", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        Assert.False(rotator.Connected);
    }, device => Assert.Contains("-> QuateBexA", device));

    [Fact]
    public void WarnsOfAStoredDirectionThatIsNeitherTrueNorFalse() => Alone.Run("WandererMasterRotator", () =>
    {
        // Stores "yes" under the Profile name "false" before the driver reads it; connecting must
        // then raise exactly one message box.
        new Profile { DeviceType = "Rotator" }.WriteValue("ASCOM.WandererMaster.Rotator", "false", "yes");
        var rotator = new Rotator();
        rotator.Connected = true;
        Assert.Single(Alone.Boxes);
        rotator.Connected = false;
    });
}

static partial class Alone { const string Device = "Rotator1500001"; }
