using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ASCOM.QuateBex;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, with the stand-in rotator (bin/Devices.exe rotator1500001 QuateBex) as the only
// serial port. 133 steps a degree; the wrap command 1500010 goes before each move.
public class RotatorTests
{
    [Fact]
    public void ConnectsMovesAndKeepsThePosition() => Alone.Run("QuateBex", () =>
    {
        var rotator = new Rotator();
        Assert.Equal(3, rotator.InterfaceVersion);
        rotator.Connected = true;
        Assert.True(rotator.Connected);
        Assert.Equal("Device Firmware : 20240101", rotator.DriverInfo);
        Assert.NotNull(Alone.Shown("Form1"));
        // 12 × 133 = 1596 steps; the log check after the body looks for this number without a line
        // end.
        rotator.Move(12);
        Assert.Equal(12, rotator.Position);
        rotator.MoveAbsolute(20);
        Assert.Equal(20, rotator.Position);
        // From 20 degrees, 25 back passes zero and ends at 355.
        rotator.Move(-25);                                  // through zero
        Assert.Equal(355, rotator.Position);
        rotator.Connected = false;
        Assert.False(rotator.Connected);
        // The panel is looked for only after 500 ms, giving it time to close after the disconnect.
        Thread.Sleep(500);
        Assert.DoesNotContain(Application.OpenForms.Cast<Form>(), f => f.Name == "Form1");
        Assert.Equal(355, new Rotator().Position);          // kept in the Profile
    }, device => Assert.Contains("<- 1596", device));

    [Fact]
    public void AddsBacklashWhenTheDirectionTurns() => Alone.Run("QuateBex", () =>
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
        // Out: 10 × 133 = 1330, right after the wrap command. The turn back is 5.5 × 133 = 731.5
        // steps, logged as -731. The next -5 keeps the direction: -665.
        Assert.Contains("<- 1500010\n<- 1330\n", device);
        Assert.Contains("<- -731\n", device);
        Assert.Contains("<- -665\n", device);
    });

    [Fact]
    public void ReversesAndKeepsTheDirection() => Alone.Run("QuateBex", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Reverse = true;
        // Reversed, 10 degrees forward go out as -1330.
        rotator.Move(10);
        Assert.Equal(10, rotator.Position);                 // this read stores the direction
        rotator.Connected = false;
        var again = new Rotator();
        again.Connected = true;
        Assert.True(again.Reverse);
        again.Connected = false;
    }, device => Assert.Contains("<- -1330\n", device));

    [Fact]
    public void GoesToZeroFromThePanel() => Alone.Run("QuateBex", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Move(20);
        Alone.Click("Go Zero");
        Assert.Equal(0, rotator.Position);
        Assert.Equal(0, rotator.MechanicalPosition);
        rotator.Connected = false;
    }, device => Assert.Contains("<- -2660\n-> -20.00A  at 0.00", device));

    [Fact]
    public void HaltsAMove() => Alone.Run("QuateBex", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        // Move runs on another task because it returns only when the move ends; Halt, 1.5 s in,
        // stops it short of 90 degrees.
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
    public void SyncsTheSkyPositionAndMovesMechanically() => Alone.Run("QuateBex", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Move(10);
        // Sync moves nothing. MoveMechanical(15) from 10 then turns 5 × 133 = 665 steps.
        rotator.Sync(100);
        Assert.Equal(100, rotator.Position);
        Assert.Equal(10, rotator.MechanicalPosition);
        rotator.MoveMechanical(15);
        Assert.Equal(15, rotator.MechanicalPosition);
        Assert.Empty(Alone.Boxes);                          // the full 5 degrees: no cable wrap
        rotator.Connected = false;
    }, device => Assert.Contains("<- 665\n", device));

    [Fact]
    public void RefusesAnotherModel() => Alone.Run("SyvoRix", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        Assert.False(rotator.Connected);
    }, device => Assert.Contains("-> SyvoRixA", device));

    [Fact]
    public void WarnsOfAStoredDirectionThatIsNeitherTrueNorFalse() => Alone.Run("QuateBex", () =>
    {
        // Stores "yes" under the Profile name "false"; connecting must then raise exactly one
        // message box.
        new Profile { DeviceType = "Rotator" }.WriteValue("ASCOM.QuateBex.Rotator", "false", "yes");
        var rotator = new Rotator();
        rotator.Connected = true;
        Assert.Single(Alone.Boxes);
        rotator.Connected = false;
    });
}

static partial class Alone { const string Device = "Rotator1500001"; }
