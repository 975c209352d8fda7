using System;
using System.IO;
using System.IO.Ports;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;

namespace ASCOM.qfoc
{
    /// <summary>
    /// The serial port as the driver and its setup dialog use it (in this namespace the name stands for this class):
    /// System.IO.Ports.SerialPort with two things that Mono's lacks.
    /// ReadExisting returns an empty string at once when nothing waits; Mono's waits for a byte (without end, at
    /// the default ReadTimeout).
    /// DataReceived is raised: the driver reads every reply in its handler, but Mono's port never raises it (its
    /// OnDataReceived has no caller). So a background thread raises it through OnDataReceived, one call at a time,
    /// whenever bytes wait to be read while the port is open. Where the runtime has no such member (it raises the
    /// event itself) the thread is not started.
    /// </summary>
    internal class SerialPort : System.IO.Ports.SerialPort
    {
        static readonly MethodInfo onDataReceived = typeof(System.IO.Ports.SerialPort).GetMethod("OnDataReceived",
            BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(SerialDataReceivedEventArgs) }, null);

        public SerialPort()
        {
            if (onDataReceived == null)
                return;
            object[] chars = { Activator.CreateInstance(typeof(SerialDataReceivedEventArgs),
                BindingFlags.Instance | BindingFlags.NonPublic, null, new object[] { SerialData.Chars }, null) };
            // The thread holds the port weakly, so that it ends once the port is no longer used.
            var port = new WeakReference(this);
            new Thread(() => { while (Poll(port, chars)) Thread.Sleep(20); }) { IsBackground = true, Name = "DataReceived" }.Start();
        }

        public new string ReadExisting()
        {
            return BytesToRead > 0 ? base.ReadExisting() : "";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static bool Poll(WeakReference port, object[] chars)
        {
            var sp = (SerialPort)port.Target;
            if (sp == null)
                return false;
            try
            {
                if (sp.IsOpen && sp.BytesToRead > 0)
                    onDataReceived.Invoke(sp, chars);
            }
            catch (InvalidOperationException) { }   // closed meanwhile
            catch (IOException) { }
            return true;
        }
    }
}
