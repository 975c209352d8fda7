using System;

namespace ASCOM.LocalServer
{
    /// <summary>
    /// The start of the DalsaBex local server: the LocalServer's program with this server's window, FrmMain, as its
    /// main form, its device row hidden until a mount is connected.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            ASCOM.ElbeRa.Server.CreateMainForm = () =>
            {
                FrmMain form = new FrmMain();
                form.DefaultHide();
                return form;
            };
            typeof(ASCOM.ElbeRa.Server).Assembly.EntryPoint.Invoke(null, new object[] { args });
        }
    }
}
