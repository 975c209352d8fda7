/*
 * Tests the camera helpers BinUtil, EnumUtil and DllUtil against the Toupcam library and a Profile
 * folder created for each test. The constructor points ASCOM_PROFILE at a fresh temporary folder
 * and clears TOUPCAM_COUNT, and Dispose deletes the folder. Each test therefore starts with no
 * registrations and the library's default device count. Model builds a ModelV2 whose resolutions
 * list the sizes from full size down.
 */
using System;
using System.IO;
using System.Linq;
using ASCOM.Utilities;
using Xunit;

// The camera family's shared helpers, over the stand-in camera SDK (bin/libtoupcam.so through the Toupcam wrapper
// stand-in) and the ASCOM Profile stand-in.
public class HelperTests : IDisposable
{
    /// <summary>
    /// The Guid keeps the folder unique to this instance, and xUnit creates one instance per test.
    /// </summary>
    readonly string profile = Path.Combine(Path.GetTempPath(), "hidlibrary011-" + Guid.NewGuid());

    public HelperTests()
    {
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", profile);
        // Cleared because one test sets it to 0, and environment variables are shared by the whole
        // process.
        Environment.SetEnvironmentVariable("TOUPCAM_COUNT", null);
    }

    public void Dispose()
    {
        if (Directory.Exists(profile)) Directory.Delete(profile, true);
    }

    /// <summary>
    /// Takes width and height pairs, so 4000, 3000, 2000, 1500 gives two resolutions; preview is
    /// set to their count.
    /// </summary>
    static Toupcam.ModelV2 Model(params uint[] sizes)
    {
        var res = new Toupcam.Resolution[sizes.Length / 2];
        for (int i = 0; i < res.Length; i++)
            res[i] = new Toupcam.Resolution { width = sizes[2 * i], height = sizes[2 * i + 1] };
        return new Toupcam.ModelV2 { preview = (uint)res.Length, res = res };
    }

    [Fact]
    public void HardwareBinsStopAtTheFirstMissingFactor()
    {
        // 4000/2000 is 2 and 4000/1000 is 4, but no size gives 3, so maxHardwareBin stops at 2.
        var m = Model(4000, 3000, 2000, 1500, 1000, 750);                  // bin 2 and 4, no bin 3
        Assert.Equal(2, BinUtil.maxHardwareBin(m));
        Assert.Equal(2, BinUtil.maxbin(m));
        BinUtil.Bin2Res(m, 2, out uint res, out int digital);
        Assert.Equal(new[] { 1, 1 }, new[] { (int)res, digital });
        BinUtil.Bin2Res(m, 4, out res, out digital);                        // past maxbin: the full size
        Assert.Equal(new[] { 0, 1 }, new[] { (int)res, digital });
        // Resolution 1 with digital 1 maps back to bin 2, and resolution 3, absent from the model,
        // maps to -1.
        Assert.Equal(2, BinUtil.Res2Bin(m, 1, 1));
        Assert.Equal(-1, BinUtil.Res2Bin(m, 3, 1));
    }

    [Fact]
    public void WithoutHardwareBinsEveryBinIsDigital()
    {
        // 640 is not 1000 divided by a whole number, so no hardware bin exists, yet maxbin still
        // reaches 4 with digital binning.
        var m = Model(1000, 750, 640, 480);
        Assert.Equal(4, BinUtil.maxbin(m));
        BinUtil.Bin2Res(m, 3, out uint res, out int digital);
        Assert.Equal(new[] { 0, 3 }, new[] { (int)res, digital });
        Assert.Equal(3, BinUtil.Res2Bin(m, 0, 3));
        // Rounds down to a multiple of 24: 1000 / 24 is 41.67, and 41 * 24 is 984.
        Assert.Equal(984, BinUtil.Round24(1000));
        Assert.Equal(374, BinUtil.Binning(750, 2));
    }

    [Fact]
    public void CamerasAndFilterWheelsSplitTheDevices()
    {
        // Together the two lists hold every enumerated device exactly once, and every wheel has
        // FLAG_FILTERWHEEL set.
        var all = Toupcam.EnumV2();
        var cameras = EnumUtil.EnumCamera();
        var wheels = EnumUtil.EnumFilterWheel();
        Assert.Equal(all.Length, cameras.Length + wheels.Length);
        Assert.Contains(cameras, d => d.id == "tp-1");
        Assert.All(wheels, w => Assert.NotEqual(0ul, w.model.flag & Toupcam.FLAG_FILTERWHEEL));
        // With TOUPCAM_COUNT set to 0, the library lists no devices.
        Environment.SetEnvironmentVariable("TOUPCAM_COUNT", "0");
        Assert.Empty(EnumUtil.EnumCamera());
    }

    [Fact]
    public void RegistersAndUnregistersADriverOnce()
    {
        // Registering stores the description as the id's default value.
        DllUtil.RegUnregASCOM(true, "FilterWheel", "ASCOM.Test011.FilterWheel", "Test wheel", typeof(HelperTests));
        using (var p = new Profile { DeviceType = "FilterWheel" })
        {
            Assert.Equal("Test wheel", p.GetValue("ASCOM.Test011.FilterWheel", ""));
            DllUtil.RegUnregASCOM(false, "FilterWheel", "ASCOM.Test011.FilterWheel", "", typeof(HelperTests));
            Assert.False(p.IsRegistered("ASCOM.Test011.FilterWheel"));
        }
        // A second unregister of an id that is already gone runs with no assert, so the test only
        // requires that it does not throw.
        DllUtil.RegUnregASCOM(false, "FilterWheel", "ASCOM.Test011.FilterWheel", "", typeof(HelperTests));
    }

    [Fact]
    public void LoadsTheCameraLibraryOnlyWhileNoneIsLoaded()
    {
        IntPtr dll = IntPtr.Zero;
        // Starting from IntPtr.Zero, TrytoLoadDll stores a handle.
        DllUtil.TrytoLoadDll(ref dll);
        Assert.NotEqual(IntPtr.Zero, dll);
        // A handle that is already non-zero, 42 here, is left unchanged.
        IntPtr kept = new IntPtr(42);
        DllUtil.TrytoLoadDll(ref kept);
        Assert.Equal(new IntPtr(42), kept);
    }
}
