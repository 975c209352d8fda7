using System;
using System.Runtime.CompilerServices;

namespace ASCOM.TorlaRio
{
    /// <summary>
    /// The start of ASCOM.TorlaRio.Server.exe: the LocalServer's program (its Main: arguments, registration, class
    /// factories, message loop) with this server's window, which the hardware layer creates when it starts.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            ASCOM.ElbeRa.Server.CreateMainForm = () =>
            {
                RuntimeHelpers.RunClassConstructor(typeof(TelescopeHardware).TypeHandle);
                return Server.s_MainForm;
            };
            typeof(ASCOM.ElbeRa.Server).Assembly.EntryPoint.Invoke(null, new object[] { args });
        }
    }
}
