using System.Runtime.InteropServices;
using ASCOM.LORMELOR.APP.Classes;
using Xunit;

// The MG3 guider's link over its stand-in library (bin/libMG3lib.so, reached through ASCOMLORMELORAPP.dll.config).
public class MG3Tests
{
    [Fact]
    public void ResultCodesReadAsTheirText()
    {
        Assert.Equal("Function busy", Marshal.PtrToStringAnsi(MG3API.FormatResult((int)MG3API.StatusValues.MG3_FUNC_BUSY)));
    }
}
