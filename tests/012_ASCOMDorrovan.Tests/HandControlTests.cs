using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM.Dorrovan;
using Server = ASCOM.ElbeRa.Server;
using Xunit;

// The hand control window, which the mount shows on the local server's window thread when it connects. The server
// runs as its own program (its exe, the ASCOM stand-in, this driver and this assembly in a folder of their own) in
// an application domain of its own, where HcProbe does a COM client's part: it makes the Telescope as the server's
// class factory does and calls it on the server's thread, as COM would.
public class HandControlTests
{
    [Fact]
    public void ConnectingInTheServerShowsTheHandControlWhoseButtonsMoveTheMount()
    {
        var device = Mount.Start();
        string dir = Path.Combine(Mount.Work, "server");
        Directory.CreateDirectory(dir);
        foreach (string file in new[] { "ElbeRaServer.exe", "ElbeRaServer.exe.config", "ASCOM.Platform.dll", "ASCOMElbeRa.dll", "ASCOMDorrovan.dll", Path.GetFileName(typeof(HcProbe).Assembly.Location) })
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), Path.Combine(dir, file), true);
        AppDomain domain = AppDomain.CreateDomain(dir, null, new AppDomainSetup { ApplicationBase = dir });
        var server = new Thread(() => domain.ExecuteAssembly(Path.Combine(dir, "ElbeRaServer.exe"))) { IsBackground = true };
        server.SetApartmentState(ApartmentState.STA);
        server.Start();
        var probe = (HcProbe)domain.CreateInstanceFromAndUnwrap(Path.Combine(dir, Path.GetFileName(typeof(HcProbe).Assembly.Location)), typeof(HcProbe).FullName);
        try
        {
            Mount.WaitFor(() => probe.ServerShown);
            probe.Connect(true);
            Mount.WaitFor(() => probe.HcVisible);
            double dec = probe.Declination;
            probe.Press("Dec/Alt -", true);                        // rate 5: 2.5 degrees a second
            Thread.Sleep(1000);
            probe.Press("Dec/Alt -", false);
            Thread.Sleep(600);
            Assert.InRange(dec - probe.Declination, 1.5, 4.0);
            probe.Connect(false);
            Assert.False(probe.HcVisible);
            probe.CloseServer();
            Assert.True(server.Join(10000));
        }
        finally
        {
            Mount.Stop(device);
        }
    }
}

public class HcProbe : MarshalByRefObject
{
    Telescope telescope;

    static T OnServer<T>(Func<T> call) => (T)Server.MainForm.Invoke(call);

    static HandControlForm Hc => Application.OpenForms.OfType<HandControlForm>().FirstOrDefault(f => f.Visible);

    public bool ServerShown => Server.MainForm != null && Server.MainForm.IsHandleCreated && Server.MainForm.Visible;

    public bool HcVisible => OnServer(() => Hc != null);

    public double Declination => OnServer(() => telescope.Declination);

    /// <summary>The Telescope made as the class factory makes it, with the setup dialog's "Show hand control" on.</summary>
    public void Connect(bool value) => OnServer(() =>
    {
        if (telescope == null)
        {
            telescope = (Telescope)Activator.CreateInstance(typeof(Telescope));
            DorrovanMount.showHc = true;
        }
        return telescope.Connected = value;
    });

    public void Press(string button, bool down) => OnServer(() =>
    {
        typeof(Control).GetMethod(down ? "OnMouseDown" : "OnMouseUp", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(Hc.Controls[button], new object[] { new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0) });
        return 0;
    });

    public void CloseServer() => Server.MainForm.BeginInvoke(new Action(Server.MainForm.Close));
}
