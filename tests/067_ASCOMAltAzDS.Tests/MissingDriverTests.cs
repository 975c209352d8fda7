using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using ASCOM;
using ASCOM.AltAzDS;
using Xunit;

// The hub's drivers with no real drivers named in the Profile, in an application domain of their own (the cores are
// made once a process): every call gives an ASCOM error that names the missing real driver.
public class MissingDriverTests
{
    [Fact]
    public void EachCallNamesTheMissingRealDriver()
    {
        string before = Environment.GetEnvironmentVariable("ASCOM_PROFILE");
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "AltAzDS.Empty." + Process.GetCurrentProcess().Id));
        AppDomain domain = AppDomain.CreateDomain("no real drivers", null, AppDomain.CurrentDomain.SetupInformation);
        try
        {
            domain.DoCallBack(Calls);
            Assert.Equal(new[] {
                "The real rotator driver does not exist: the Profile of ASCOM.AltAzDS2.Rotator names no \"Rotator ProgId\"",
                "The real rotator driver does not exist: the Profile of ASCOM.AltAzDS.Rotator names no \"Rotator ProgId\"",
                "The real telescope driver does not exist: the Profile of ASCOM.AltAzDS.Rotator names no \"Telescope ProgId\"" },
                (string[])domain.GetData("errors"));
        }
        finally
        {
            AppDomain.Unload(domain);
            Environment.SetEnvironmentVariable("ASCOM_PROFILE", before);
        }
    }

    static void Calls()
    {
        var errors = new List<string>();
        foreach (Action call in new Action[] { () => new Rotator2().Connected = true, () => new Rotator().Move(10), () => new Telescope().Connected = true })
            try { call(); errors.Add("no error"); }
            catch (DriverException e) { errors.Add(e.Message); }
        AppDomain.CurrentDomain.SetData("errors", errors.ToArray());
    }
}
