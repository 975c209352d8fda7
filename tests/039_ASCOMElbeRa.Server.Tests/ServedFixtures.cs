using System;
using System.Collections;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM;
using ASCOM.ElbeRa;

// Test fixtures: served classes that the server finds beside its exe (this assembly is copied there), and a
// probe that runs in the server's own application domain and does COM's part there.
namespace ASCOM.ServerTest
{
    [ServedClassName("Test Focuser"), ProgId("ASCOM.ServerTest.Focuser"), Guid("3b0f4a52-8d4e-4c6e-9b1c-0d3f4b5a6e71"), ClassInterface(ClassInterfaceType.None)]
    public class Focuser : ReferenceCountedObjectBase { }

    [ServedClassName(null), ProgId("ASCOM.ServerTest.Switch"), Guid("9e2c7d14-5a3b-4f08-8c61-2b7e0a9d4c35"), ClassInterface(ClassInterfaceType.None)]
    public class Switch : ReferenceCountedObjectBase { }

    public class ServerProbe : MarshalByRefObject
    {
        static object Field(string name) => typeof(Server).GetField(name, BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
        static Form MainForm => (Form)Field("s_MainForm");
        static IClassFactory FocuserFactory =>
            (IClassFactory)((ArrayList)Field("s_ClassFactories"))[((ArrayList)Field("s_ComObjectTypes")).IndexOf(typeof(Focuser))];

        public bool Shown => MainForm != null && MainForm.IsHandleCreated && MainForm.Visible && Field("s_ClassFactories") != null;
        public bool StartedByCOM => Server.StartedByCOM;
        public string[] Served => ((ArrayList)Field("s_ComObjectTypes")).Cast<Type>().Select(t => t.FullName).ToArray();
        public int Factories => ((ArrayList)Field("s_ClassFactories")).Count;
        public int Objects => Server.ObjectsCount;
        public int Locks => Server.ServerLockCount;

        /// <summary>As a COM client's call would: the Focuser's class factory makes an object, which is then released.</summary>
        public void CreateAndRelease()
        {
            Guid iUnknown = new Guid("00000000-0000-0000-C000-000000000046");
            FocuserFactory.CreateInstance(IntPtr.Zero, ref iUnknown, out IntPtr unknown);
            Marshal.Release(unknown);
        }

        public void LockServer(bool fLock) => FocuserFactory.LockServer(fLock);

        public void Collect()
        {
            GC.Collect();
            GC.WaitForPendingFinalizers();
        }

        public void Close() => MainForm.BeginInvoke(new Action(MainForm.Close));

        /// <summary>Caption and text of the message box that is open, which is then closed; null while there is none.</summary>
        public string[] TakeMessageBox()
        {
            Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
            if (box == null || !box.IsHandleCreated) return null;
            string text = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
            box.BeginInvoke(new Action(box.Close));
            return new[] { box.Text, text };
        }
    }
}
