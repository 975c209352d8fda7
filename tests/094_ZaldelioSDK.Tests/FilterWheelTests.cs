/*
 * Exercises the filter wheel wrapper end to end, checking both the AOReturn codes and the values
 * read back. xUnit builds a new instance for each test, so the constructor opens wheel 3 before
 * every test body. Dispose then waits for the wheel to stop, restores its factory settings and
 * closes it, so each test starts from the same state whatever the one before moved or renamed.
 * Moves and calibration carry on after their call returns, so WaitForIdle polls the status between
 * steps that need the wheel at rest.
 */
using System;
using System.Threading;
using Zaldelio.SDK;
using Xunit;
using static Zaldelio.SDK.OasisFilterWheelWrapper;

// The wrapper as a caller uses it, over the stand-in filter wheel library (bin/libOasisFilterWheel64.so):
// wheel 3 with 7 slots, wheel 4 with 5, slots counted from 1.
public class FilterWheelTests : IDisposable
{
    readonly OasisFilterWheelWrapper wheel = new OasisFilterWheelWrapper();
    const int Id = 3;

    public FilterWheelTests()
    {
        // Asserting here fails the test before its body runs if wheel 3 cannot be opened.
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.Open(Id));
    }

    public void Dispose()
    {
        // Waiting first lets a move or calibration that the test left running finish before the
        // reset is issued.
        WaitForIdle();
        // This clears the friendly name and other settings a test changed, so they do not carry
        // into the next test.
        wheel.FactoryReset(Id);
        wheel.Close(Id);
    }

    /// <summary>
    /// Polls every 50 ms until the wheel reports idle, giving up after 101 reads (about 5 s). It
    /// returns the last status either way, so a stuck wheel shows up as a failed assertion rather
    /// than a hang.
    /// </summary>
    OFWStatus WaitForIdle()
    {
        OFWStatus status;
        for (int i = 0; ; i++)
        {
            wheel.GetStatus(Id, out status);
            if (status.filterStatus == STATUS_IDLE || i == 100) return status;
            Thread.Sleep(50);
        }
    }

    [Fact]
    public void ScansTheWheelsAndReadsTheirInfo()
    {
        // Scan returns the IDs of the attached wheels. Wheel 4's info is read even though only
        // wheel 3 was opened.
        Assert.Equal(new[] { 3, 4 }, wheel.Scan());
        OFWInfo info;
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.GetInfo(4, out info));
        Assert.Equal("OasisFilterWheel", info.productModel);
        Assert.Equal("FW000002", info.serialNumber);
        Assert.Equal(5, info.slotNum);
        Assert.Equal(0x010100u, info.version.firmware);
    }

    [Fact]
    public void OpensAndClosesAWheel()
    {
        OFWStatus status;
        // A closed wheel answers INVALID_STATE, while an unknown ID such as 99 answers INVALID_ID.
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.Close(Id));
        Assert.Equal(AOReturn.AO_ERROR_INVALID_STATE, wheel.GetStatus(Id, out status));
        // Reopening is needed so Dispose can wait, reset and close the wheel as usual.
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.Open(Id));
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.GetStatus(Id, out status));
        Assert.Equal(AOReturn.AO_ERROR_INVALID_ID, wheel.Open(99));
    }

    [Fact]
    public void SetsNamesWithinTheirCharactersAndLength()
    {
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.SetFriendlyName(Id, "Imaging wheel"));
        Assert.Equal("Imaging wheel", wheel.GetFriendlyName(Id));
        // A 40-character name is not refused; it is kept as its first 32 characters.
        wheel.SetFriendlyName(Id, new string('x', 40));
        Assert.Equal(new string('x', 32), wheel.GetFriendlyName(Id));
        // A tab makes a friendly name invalid, though spaces are fine. Bluetooth names also refuse
        // spaces and commas.
        Assert.Equal(AOReturn.AO_ERROR_INVALID_PARAMETER, wheel.SetFriendlyName(Id, "tab\there"));
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.SetBluetoothName(Id, "OFW-Main"));
        Assert.Equal("OFW-Main", wheel.GetBluetoothName(Id));
        Assert.Equal(AOReturn.AO_ERROR_INVALID_PARAMETER, wheel.SetBluetoothName(Id, "two words"));
        Assert.Equal(AOReturn.AO_ERROR_INVALID_PARAMETER, wheel.SetBluetoothName(Id, "a,b"));
        // FactoryReset brings the friendly name back to empty.
        wheel.FactoryReset(Id);
        Assert.Equal("", wheel.GetFriendlyName(Id));
    }

    [Fact]
    public void ChangesOnlyTheMaskedConfig()
    {
        // Only TURBO and AUTORUN are in the mask, so the zeros given for speed and bluetoothOn are
        // ignored and those fields keep 1. Autorun becomes 0 and turbo becomes 1, giving 1, 0, 1,
        // 1 on read-back.
        OFWConfig config = new OFWConfig { mask = MASK_TURBO | MASK_AUTORUN, speed = 0, autorun = 0, bluetoothOn = 0, turbo = 1 };
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.SetConfig(Id, ref config));
        wheel.GetConfig(Id, out config);
        Assert.Equal(new[] { 1, 0, 1, 1 }, new[] { config.speed, config.autorun, config.bluetoothOn, config.turbo });
    }

    [Fact]
    public void MovesToASlotWithItsNameOffsetAndColour()
    {
        // SetPosition returns once the move has started. The status read straight after shows
        // MOVING, and a second move is refused as BUSY until the wheel is idle.
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.SetPosition(Id, 5));
        OFWStatus status;
        wheel.GetStatus(Id, out status);
        Assert.Equal((int)STATUS_MOVING, status.filterStatus);
        Assert.Equal(AOReturn.AO_ERROR_BUSY, wheel.SetPosition(Id, 2));
        Assert.Equal(5, WaitForIdle().filterPosition);
        // Slots run from 1 to 7 on this wheel, so 8 is refused.
        Assert.Equal(AOReturn.AO_ERROR_INVALID_PARAMETER, wheel.SetPosition(Id, 8));

        string name;
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.SetSlotName(Id, 5, "Hydrogen-alpha-7nm"));
        wheel.GetSlotName(Id, 5, out name);
        Assert.Equal("Hydrogen-alpha-7", name);                       // cut to 16
        // Slot 0 is refused, and the out name is still set, to empty.
        Assert.Equal(AOReturn.AO_ERROR_INVALID_PARAMETER, wheel.GetSlotName(Id, 0, out name));
        Assert.Equal("", name);

        // One offset per slot, with count 7 covering the whole wheel. The read array is reused
        // below for the colours.
        int[] offsets = { 0, 12, -8, 30, 5, 0, 7 }, read = new int[7];
        wheel.SetFocusOffset(Id, 7, offsets);
        wheel.GetFocusOffset(Id, 7, read);
        Assert.Equal(offsets, read);
        // Count 2 writes and reads only the first two slots' colours, so only read[1] is checked.
        wheel.SetColor(Id, 2, new[] { 0xff0000, 0x00ff00 });
        wheel.GetColor(Id, 2, read);
        Assert.Equal(0x00ff00, read[1]);
    }

    [Fact]
    public void CalibratesAndReadsTheCalibration()
    {
        // Mode 3 is refused as a parameter, while the quick mode is accepted.
        Assert.Equal(AOReturn.AO_ERROR_INVALID_PARAMETER, wheel.Calibrate(Id, 3));
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.Calibrate(Id, (int)CALIBRATE_MODE_QUICK));
        OFWCalibrateData data;
        // Calibration data cannot be read while calibration runs. Afterwards the wheel is idle at
        // slot 1, and the data carries the same temperature the status reports.
        Assert.Equal(AOReturn.AO_ERROR_BUSY, wheel.GetCalibrateData(Id, out data));
        OFWStatus status = WaitForIdle();
        Assert.Equal(1, status.filterPosition);
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.GetCalibrateData(Id, out data));
        Assert.Equal(1, data.active);
        Assert.Equal(status.temperature, data.temperature);
        Assert.True(data.high[0] > data.low[0]);
    }

    [Fact]
    public void UpgradesTheFirmwareOnlyAfterUpgrade()
    {
        OFWVersion before, after;
        wheel.GetVersion(Id, out before);
        byte[] image = { 1, 2, 3, 4 };
        // The image is refused until Upgrade puts the wheel into upgrade mode. After it is
        // accepted, the firmware version reads one higher.
        Assert.Equal(AOReturn.AO_ERROR_INVALID_STATE, wheel.FirmwareUpgrade(Id, image, image.Length));
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.Upgrade(Id));
        Assert.Equal(AOReturn.AO_SUCCESS, wheel.FirmwareUpgrade(Id, image, image.Length));
        wheel.GetVersion(Id, out after);
        Assert.Equal(before.firmware + 1, after.firmware);
    }

    [Fact]
    public void PacksTheSdkVersion()
    {
        // The text form fills a buffer of OFW_VERSION_LEN bytes padded with NULs, hence the trim.
        // The numeric form packs "1.1.2" as 0x01010200, one byte per part from the top with the
        // low byte zero.
        byte[] text = new byte[OFW_VERSION_LEN];
        wheel.GetSDKVersion(text);
        Assert.Equal("1.1.2", System.Text.Encoding.ASCII.GetString(text).TrimEnd('\0'));
        Assert.Equal(0x01010200u, wheel.GetSDKVersion());
    }
}
