using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ASCOM.ArcoEsatto;
using ASCOM.ArcoEsatto.Properties;
using Xunit;

// The drivers share static state (one port a device), so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The stand-in box (bin/Devices.exe arcoesatto) on a pseudo-terminal under /dev, where the setup window lists it.
sealed class Box : IDisposable
{
    public const string Primary = "/dev/ttyUSB66", Secondary = "/dev/ttyUSB67";
    readonly Process socat;
    readonly string link;

    public Box(string link = Primary, params string[] state)
    {
        this.link = link;
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Robotics.slnx"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        File.Delete(link);
        socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + link + " EXEC:\"mono " +
            Path.Combine(root, "bin/Devices.exe") + " arcoesatto " + string.Join(" ", state) + "\"") { UseShellExecute = false, RedirectStandardError = true });
        for (int i = 0; i < 100 && !File.Exists(link); i++) Thread.Sleep(50);
        if (link == Primary) Settings.Default.COMport = link;
        else Settings.Default.COMportSecondary = link;
    }

    public void Dispose()
    {
        // A port still open belongs to this box: it closes with it, and both drivers of the device lose it.
        foreach (bool isSec in new[] { false, true })
        {
            var port = isSec ? SharedResources.SecondarySerial : SharedResources.PrimarySerial;
            if (port.IsOpen && port.PortName == link) SharedResources.De_initSerial(isSec);
        }
        SharedResources.isFocuserConnected = SharedResources.isRotatorConnected = false;
        SharedResources.isSecondaryFocuserConnected = SharedResources.isSecondaryRotatorConnected = false;
        socat.Kill();
        socat.WaitForExit();
        File.Delete(link);
    }
}

// Answers the windows that the drivers open, on their own thread, as their user would: each message box is
// closed (as with its close button) and its text kept; a window of type T, once shown, gets what a test does
// with it, and is then closed unless that closed it.
sealed class User : IDisposable
{
    public readonly List<string> Messages = new List<string>();
    Exception failure;
    readonly List<EventHandler> handlers = new List<EventHandler>();

    public User()
    {
        Add((s, e) =>
        {
            foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm" && f.Visible).ToList())
            {
                Messages.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                box.Close();
            }
        });
    }

    public void On<T>(Action<T> act) where T : Form
    {
        bool done = false;
        Add((s, e) =>
        {
            T form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible);
            if (done || form == null) return;
            done = true;
            try { act(form); }
            catch (Exception ex) { failure = ex; }
            finally { if (!form.IsDisposed && form.Visible) form.Close(); }
        });
    }

    void Add(EventHandler handler)
    {
        handlers.Add(handler);
        Application.Idle += handler;
    }

    public void Dispose()
    {
        foreach (EventHandler handler in handlers) Application.Idle -= handler;
        if (failure != null) throw new Exception("in the window: " + failure.Message, failure);
    }

    public static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];
}
