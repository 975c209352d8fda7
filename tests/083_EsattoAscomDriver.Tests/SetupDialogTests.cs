using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Linq;
using System.Windows.Forms;
using EsattoAscomDriver;
using Xunit;

// 083's setup dialog as its driver's SetupDialog opens it; the user's choices go in on the dialog's own thread.
// A pseudo-terminal under /dev gives the list a port of its own.
public class SetupDialogTests : IDisposable
{
    const string Port = "/dev/ttyUSB83";
    readonly Process socat;

    public SetupDialogTests()
    {
        File.Delete(Port);
        socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " pty,raw,echo=0") { UseShellExecute = false });
        for (int i = 0; i < 100 && !File.Exists(Port); i++) Thread.Sleep(50);
    }

    public void Dispose()
    {
        socat.Kill();
        socat.WaitForExit();
        File.Delete(Port);
    }

    static void Setup(Action<Form> act)
    {
        Exception failure = null;
        EventHandler idle = null;
        idle = (s, e) =>
        {
            Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault(f => f.Visible);
            if (form == null) return;
            Application.Idle -= idle;
            try { act(form); }
            catch (Exception ex) { failure = ex; form.Close(); }
        };
        Application.Idle += idle;
        new FocuserB().SetupDialog();
        if (failure != null) throw failure;
    }

    static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    [Fact]
    public void OkKeepsThePortAndTheLogFlagAndCancelNothing()
    {
        string[] listed = null;
        Setup(f =>
        {
            var ports = Find<ComboBox>(f, "ComPortCombo");
            listed = ports.Items.Cast<string>().ToArray();
            ports.SelectedItem = Port;
            Find<CheckBox>(f, "LogCheck").Checked = true;
            Find<Button>(f, "OkButton").PerformClick();
        });
        Assert.Contains(Port, listed);                  // the ports Mono lists (other tests add and remove theirs meanwhile)
        Assert.Equal(Port, FocuserB.comPort);
        Assert.True(FocuserB.logEnabled);

        object shown = null;
        Setup(f =>
        {
            shown = Find<ComboBox>(f, "ComPortCombo").SelectedItem;   // the port chosen before
            Find<CheckBox>(f, "LogCheck").Checked = false;
            Find<Button>(f, "CancelCmdButton").PerformClick();
        });
        Assert.Equal(Port, shown);
        Assert.True(FocuserB.logEnabled);

        Setup(f => Find<Button>(f, "OkButton").PerformClick());   // OK alone keeps logging on
        Assert.True(FocuserB.logEnabled);
    }
}
