using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ASCOM.SyvoRix;
using ASCOM.Utilities;
using Xunit;

// The driver as a client creates it, with the stand-in rotator (bin/Devices.exe rotator1500001 SyvoRix) as the only
// serial port. 1142 steps a degree, sent with 1000000 added.
public class RotatorTests
{
    [Fact]
    public void ConnectsMovesAndKeepsThePosition() => Alone.Run("SyvoRix", () =>
    {
        var rotator = new Rotator();
        Assert.Equal(3, rotator.InterfaceVersion);
        rotator.Connected = true;
        Assert.True(rotator.Connected);
        Assert.Equal("Device Firmware : 20240101", rotator.DriverInfo);
        Assert.NotNull(Alone.Shown("Form1"));
        rotator.Move(6);
        Assert.Equal(6, rotator.Position);
        rotator.MoveAbsolute(10);
        Assert.Equal(10, rotator.Position);
        // From 10 degrees, 15 back is 17130 steps, sent as 1000000 - 17130 = 982870.
        rotator.Move(-15);                                  // through zero
        Assert.Equal(355, rotator.Position);
        rotator.Connected = false;
        Assert.False(rotator.Connected);
        // The panel is looked for only after 500 ms, giving it time to close after the disconnect.
        Thread.Sleep(500);
        Assert.DoesNotContain(Application.OpenForms.Cast<Form>(), f => f.Name == "Form1");
        Assert.Equal(355, new Rotator().Position);          // kept in the Profile
    }, device => Assert.Contains("<- 1006852\n", device));

    [Fact]
    public void ReadsTheDeviceReportWhereTheDecimalMarkIsAComma() => Alone.Run("SyvoRix", () =>
    {
        // The thread's culture writes decimals with a comma, while the device reports "6.00A" with
        // a point; a position of 6 holds only if that report is read independently of this
        // culture.
        Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Move(6);                                    // reported as "6.00A"
        Assert.Equal(6, rotator.Position);
        rotator.Connected = false;
    });

    [Fact]
    public void AddsBacklashWhenTheDirectionTurns() => Alone.Run("SyvoRix", () =>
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
        // Out: 10 × 1142 = 11420, sent as 1011420. The turn back is 5.5 × 1142 = 6281 steps, sent
        // as 1000000 - 6281 = 993719. The next -5 keeps the direction: 1000000 - 5710 = 994290.
        Assert.Contains("<- 1011420\n", device);
        Assert.Contains("<- 993719\n", device);
        Assert.Contains("<- 994290\n", device);
    });

    [Fact]
    public void ReversesAndKeepsTheDirection() => Alone.Run("SyvoRix", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Reverse = true;
        // Reversed, 10 degrees forward go out as 1000000 - 11420 = 988580.
        rotator.Move(10);
        Assert.Equal(10, rotator.Position);                 // this read stores the direction
        rotator.Connected = false;
        var again = new Rotator();
        again.Connected = true;
        Assert.True(again.Reverse);
        again.Connected = false;
    }, device => Assert.Contains("<- 988580\n", device));

    [Fact]
    public void GoesToZeroFromThePanel() => Alone.Run("SyvoRix", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Move(20);
        Alone.Click("Go Zero");
        Assert.Equal(0, rotator.Position);
        Assert.Equal(0, rotator.MechanicalPosition);
        rotator.Connected = false;
    }, device => Assert.Contains("<- 977160\n-> -20.00A  at 0.00", device));

    [Fact]
    public void HaltsAMove() => Alone.Run("SyvoRix", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        // Move returns only when the move ends, so it runs on another task. Halt, 1.5 s in, stops
        // the rotator short of 90 degrees.
        Task move = Task.Run(() => rotator.Move(90));
        Thread.Sleep(1500);
        Assert.True(rotator.IsMoving);
        rotator.Halt();
        move.Wait();
        Assert.False(rotator.IsMoving);
        Assert.InRange(rotator.Position, 10, 60);           // where the rotator stopped
        rotator.Connected = false;
    }, device => Assert.Contains("<- Stop", device));

    [Fact]
    public void SyncsTheSkyPositionAndMovesMechanically() => Alone.Run("SyvoRix", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        rotator.Move(10);
        // Sync sets the sky position to 100 while the mechanical position stays 10, an offset of
        // 90. MoveMechanical(15) sends 5 × 1142 = 5710 as 1005710, and the sky position follows to
        // 105.
        rotator.Sync(100);
        Assert.Equal(100, rotator.Position);
        Assert.Equal(10, rotator.MechanicalPosition);
        rotator.MoveMechanical(15);
        Assert.Equal(15, rotator.MechanicalPosition);
        Assert.Equal(105, rotator.Position);                // the sync offset kept
        rotator.Connected = false;
    }, device => Assert.Contains("<- 1005710\n", device));

    [Fact]
    public void RefusesAnotherModel() => Alone.Run("QuateBex", () =>
    {
        var rotator = new Rotator();
        rotator.Connected = true;
        Assert.False(rotator.Connected);
    }, device => Assert.Contains("-> QuateBexA", device));

    [Fact]
    public void WarnsOfAStoredDirectionThatIsNeitherTrueNorFalse() => Alone.Run("SyvoRix", () =>
    {
        // Stores "yes" under the Profile name "false"; connecting must then raise exactly one
        // message box.
        new Profile { DeviceType = "Rotator" }.WriteValue("ASCOM.SyvoRix.Rotator", "false", "yes");
        var rotator = new Rotator();
        rotator.Connected = true;
        Assert.Single(Alone.Boxes);
        rotator.Connected = false;
    });
}

static partial class Alone { const string Device = "Rotator1500001"; }
