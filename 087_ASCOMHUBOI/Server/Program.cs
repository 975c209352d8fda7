using System;

namespace ASCOM.HUBOI
{
    /// <summary>
    /// The start of the Hubo-i local server: the LocalServer's program with this server's window, frmMain, as its main
    /// form.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            ASCOM.ElbeRa.Server.CreateMainForm = () => new frmMain();
            typeof(ASCOM.ElbeRa.Server).Assembly.EntryPoint.Invoke(null, new object[] { args });
        }
    }
}
