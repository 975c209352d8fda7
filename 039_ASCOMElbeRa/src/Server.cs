using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using ASCOM;

namespace ASCOM.ElbeRa
{
	/// <summary>
	/// Provides helpers for the COM server lifecycle
	/// </summary>
	public static class Server
	{
		//
		// Class data
		//
		static int objsInUse = 0;
		/// <summary>
		/// ExitIf treats the server as idle only when this count and objsInUse are both zero or
		/// below.
		/// </summary>
		static int serverLocks = 0;

		static Form s_MainForm = null;

		public static Form MainForm { get { return s_MainForm; } }

		/// <summary>Makes the window that Main runs: this server's own, unless a server with a window of its own sets it before Main runs.</summary>
		public static Func<Form> CreateMainForm = () => new frmMain();

		static ArrayList s_ComObjectAssys;
		static ArrayList s_ComObjectTypes;
		static ArrayList s_ClassFactories;
		/// <summary>
		/// Written as the APPID key and as the AppId value of every served CLSID. RegisterObjects
		/// and UnregisterObjects both use this field, so they always refer to the same key.
		/// </summary>
		static string s_appId = "{0f62a5d9-3213-44f5-9719-f8708d9b870a}";

		//
		// Object locking
		//
		static readonly object lockObject = new object();

		//
		// Exported variables
		//
		private static uint s_mainThreadId = 0;
		private static bool s_startedByCOM = false;

		#region OLE32 Wrappers

		[Flags()]
		enum CLSCTX : uint
		{
			CLSCTX_INPROC_SERVER = 0x1,
			CLSCTX_INPROC_HANDLER = 0x2,
			CLSCTX_LOCAL_SERVER = 0x4,
			CLSCTX_INPROC_SERVER16 = 0x8,
			CLSCTX_REMOTE_SERVER = 0x10,
			CLSCTX_INPROC_HANDLER16 = 0x20,
			CLSCTX_RESERVED1 = 0x40,
			CLSCTX_RESERVED2 = 0x80,
			CLSCTX_RESERVED3 = 0x100,
			CLSCTX_RESERVED4 = 0x200,
			CLSCTX_NO_CODE_DOWNLOAD = 0x400,
			CLSCTX_RESERVED5 = 0x800,
			CLSCTX_NO_CUSTOM_MARSHAL = 0x1000,
			CLSCTX_ENABLE_CODE_DOWNLOAD = 0x2000,
			CLSCTX_NO_FAILURE_LOG = 0x4000,
			CLSCTX_DISABLE_AAA = 0x8000,
			CLSCTX_ENABLE_AAA = 0x10000,
			CLSCTX_FROM_DEFAULT_CONTEXT = 0x20000,
			CLSCTX_INPROC = CLSCTX_INPROC_SERVER | CLSCTX_INPROC_HANDLER,
			CLSCTX_SERVER = CLSCTX_INPROC_SERVER | CLSCTX_LOCAL_SERVER | CLSCTX_REMOTE_SERVER,
			CLSCTX_ALL = CLSCTX_SERVER | CLSCTX_INPROC_HANDLER
		}

		[Flags()]
		enum REGCLS : uint
		{
			REGCLS_SINGLEUSE = 0,		// class object used only with a single class
			REGCLS_MULTIPLEUSE = 1,		// class object used with more than one class
			REGCLS_MULTI_SEPARATE = 2,	// class used to manage resources for multiple classes
			REGCLS_SUSPENDED = 4,		// class registered as suspended
			REGCLS_SURROGATE = 8		// class object surrogate
		}

		[Flags()]
		enum COINIT : uint
		{
			COINIT_MULTITHREADED = 0x0,
			COINIT_APARTMENTTHREADED = 0x2,
			COINIT_DISABLE_OLE1DDE = 0x4,
			COINIT_SPEED_OVER_MEMORY = 0x8
		}

		[DllImport("ole32.dll")]
		private static extern int CoInitializeEx(IntPtr pvReserved, uint dwCoInit);

		[DllImport("ole32.dll")]
		private static extern void CoUninitialize();

		[DllImport("user32.dll")]
		static extern bool PostThreadMessage(uint idThread, uint Msg, UIntPtr wParam, IntPtr lParam);

		[DllImport("kernel32.dll")]
		private static extern uint GetCurrentThreadId();

		public static uint MainThreadId
		{
			get { return Server.s_mainThreadId; }
			private set { Server.s_mainThreadId = value; }
		}

		public static bool StartedByCOM
		{
			get { return Server.s_startedByCOM; }
			private set { Server.s_startedByCOM = value; }
		}

		#endregion

		#region Object count and server locking (and exit if idle)

		/// <summary>
		/// Return count of created objects
		/// </summary>
		public static int ObjectsCount
		{
			// ExitIf calls this while already holding lockObject. Monitor is re-entrant on the
			// same thread, so this nested Enter does not deadlock.
			get
			{
				bool bLockTaken = false;
				try
				{
					System.Threading.Monitor.Enter(lockObject, ref bLockTaken);
					return objsInUse;
				}
				finally
				{
					if (bLockTaken)
						System.Threading.Monitor.Exit(lockObject);
				}
			}
		}

		/// <summary>
		/// Increment the count of objects in use
		/// </summary>
		/// <returns></returns>
		public static int CountObject()
		{
			// Using Interlocked is faster than explicitly lock/synchronize.
			return Interlocked.Increment(ref objsInUse);
		}

		/// <summary>
		/// Decrement the count of objects in use
		/// </summary>
		/// <returns></returns>
		public static int UncountObject()
		{
			// Using Interlocked is faster than explicitly lock/synchronize.
			return Interlocked.Decrement(ref objsInUse);
		}

		/// <summary>
		/// Return count of server locks
		/// </summary>
		public static int ServerLockCount
		{
			get
			{
				bool bLockTaken = false;
				try
				{
					System.Threading.Monitor.Enter(lockObject, ref bLockTaken);
					return serverLocks;
				}
				finally
				{
					if (bLockTaken)
						System.Threading.Monitor.Exit(lockObject);
				}
			}
		}

		/// <summary>
		/// Increment the count of server locks
		/// </summary>
		/// <returns></returns>
		public static int CountLock()
		{
			// Using Interlocked is faster than explicitly lock/synchronize.
			return Interlocked.Increment(ref serverLocks);
		}

		/// <summary>
		/// Decrement the count of server locks
		/// </summary>
		/// <returns></returns>
		public static int UncountLock()
		{
			// Using Interlocked is faster than explicitly lock/synchronize.
			return Interlocked.Decrement(ref serverLocks);
		}

		/// <summary>
		/// Called when an object or lock is released. It asks the main thread to end its message
		/// loop, but only when the process was started by COM. A server the user launched stays
		/// open with no clients.
		/// </summary>
		public static void ExitIf()
		{
			bool bLockTaken = false;
			try
			{
				System.Threading.Monitor.Enter(lockObject, ref bLockTaken);
				if ((ObjectsCount <= 0) && (ServerLockCount <= 0))
				{
					if (StartedByCOM)
					{
						UIntPtr wParam = new UIntPtr(0);
						IntPtr lParam = new IntPtr(0);
						// Must target the thread that runs Application.Run. MainThreadId is
						// captured in Main for this purpose.
						PostThreadMessage(Server.MainThreadId, 18, wParam, lParam);
					}
				}
			}
			finally
			{
				//If we do not use a Try...Finally block the 'lock' below will not release if the PostThreadMessage
				//function throws, so we now use Try...Finally to ensure release even in the case of unusual errors
				if (bLockTaken)
					System.Threading.Monitor.Exit(lockObject);
			}
		}

		#endregion

		public static void DebugMarker(string message) { Debug.WriteLine(message); }

		#region Server creation

		/// <summary>
		/// Scans every DLL beside the entry assembly and records each type that carries
		/// ServedClassNameAttribute. s_ComObjectTypes and s_ComObjectAssys are filled together, so
		/// the same index refers to a type and its assembly. Native DLLs raise
		/// BadImageFormatException and are skipped. Any other load failure, including GetTypes
		/// throwing, stops start-up.
		/// </summary>
		private static bool LoadComObjectAssemblies()
		{
			s_ComObjectAssys = new ArrayList();
			s_ComObjectTypes = new ArrayList();

			// Load and register all the ComVisible served classes
			string sEntryAssy = Assembly.GetEntryAssembly().Location;
			sEntryAssy = Path.GetDirectoryName(sEntryAssy);

			DirectoryInfo dir = new DirectoryInfo(sEntryAssy);

			foreach (FileInfo fi in dir.GetFiles("*.dll"))
			{
				// Get a full filename and reflect it into an assembly
				string sAssy = fi.FullName;
				try
				{
					Assembly assy = Assembly.LoadFrom(sAssy);

					Type[] ts = assy.GetTypes();
					foreach (Type t in ts)
					{
						object[] assyAtts = t.GetCustomAttributes(typeof(ServedClassNameAttribute), false);

						if (assyAtts.Length > 0)
						{
							s_ComObjectTypes.Add(t);
							s_ComObjectAssys.Add(assy);
						}
					}
				}
				catch (BadImageFormatException)
				{ }
				catch (Exception e)
				{
					MessageBox.Show("Failed to load served COM class assembly " + fi.Name + " - " + e.Message, "ElbeRaServer", MessageBoxButtons.OK, MessageBoxIcon.Hand);
					return false;
				}
			}
			return true;
		}

		private static bool IsAdministrator
		{
			get
			{
				WindowsIdentity i = WindowsIdentity.GetCurrent();
				WindowsPrincipal p = new WindowsPrincipal(i);
				return p.IsInRole(WindowsBuiltInRole.Administrator);
			}
		}

		/// <summary>
		/// Relaunches this exe with the "runas" verb and returns without waiting; the elevated copy
		/// does the work. Win32Exception is the case where the elevation prompt was declined.
		/// </summary>
		private static void ElevateSelf(string arg)
		{
			ProcessStartInfo si = new ProcessStartInfo();
			si.Arguments = arg;
			si.WorkingDirectory = Environment.CurrentDirectory;
			si.FileName = Application.ExecutablePath;
			si.Verb = "runas";
			try
			{
				Process.Start(si);
			}
			catch (Win32Exception)
			{
				MessageBox.Show("The ElbeRaServer was not " + ((arg == "/register") ? "registered" : "unregistered") + " because you did not allow it.", "ElbeRaServer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.ToString(), "ElbeRaServer", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			}
		}

		/// <summary>
		/// Without admin rights nothing is written here. The elevated copy performs the
		/// registration instead.
		/// </summary>
		private static void RegisterObjects()
		{
			if (!IsAdministrator)
			{
				ElevateSelf("/register");
				return;
			}

			Assembly assy = Assembly.GetExecutingAssembly();
			AssemblyTitleAttribute assyTitle = (AssemblyTitleAttribute)Attribute.GetCustomAttribute(assy, typeof(AssemblyTitleAttribute));
			string assyName = assyTitle.Title;
			AssemblyDescriptionAttribute assyDesc = (AssemblyDescriptionAttribute)Attribute.GetCustomAttribute(assy, typeof(AssemblyDescriptionAttribute));
			string assyDescription = assyDesc.Description;

			try
			{
				using (RegistryKey appIdKey = Registry.ClassesRoot.CreateSubKey("APPID\\" + s_appId))
				{
					appIdKey.SetValue(null, assyDescription);
					appIdKey.SetValue("AppID", s_appId);
					appIdKey.SetValue("AuthenticationLevel", 1, RegistryValueKind.DWord);
				}

				// Maps the bare executable name to the AppID. For example, "...\Server.exe" gives
				// the key "APPID\Server.exe". UnregisterObjects derives the name the same way.
				using (RegistryKey exeKey = Registry.ClassesRoot.CreateSubKey(String.Format("APPID\\{0}", Application.ExecutablePath.Substring(Application.ExecutablePath.LastIndexOf('\\') + 1))))
				{
					exeKey.SetValue("AppID", s_appId);
				}
			}
			catch (Exception e)
			{
				MessageBox.Show("Error while registering the server:\n" + e.ToString(), "ElbeRaServer", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				return;
			}
			finally
			{
			}

			// The first class that fails stops the loop. Classes registered before it keep their
			// entries.
			foreach (Type ct in s_ComObjectTypes)
			{
				bool bBreak = false;
				try
				{
					// The "B" format wraps the GUID in braces, matching the CLSID key names.
					String sGuid = Marshal.GenerateGuidForType(ct).ToString("B");
					String sProgId = Marshal.GenerateProgIdForType(ct);
					String sClassName = ct.Name;

					// Create the CLSID\\{guid} entries
					using (RegistryKey clsIdKey = Registry.ClassesRoot.CreateSubKey(String.Format("CLSID\\{0}", sGuid)))
					{
						clsIdKey.SetValue(null, sProgId);
						clsIdKey.SetValue("AppId", s_appId);

						using (RegistryKey catKey = clsIdKey.CreateSubKey("Implemented Categories"))
						{
							// UnregisterObjects deletes this same category key, so the two
							// literals must stay identical.
							catKey.CreateSubKey("{62C8FE65-4EBB-45e7-B440-6E39B2CDBF29}");
						}

						using (RegistryKey progKey = clsIdKey.CreateSubKey("ProgId"))
						{
							progKey.SetValue(null, sProgId);
						}

						clsIdKey.CreateSubKey("Programmable");

						using (RegistryKey localServerKey = clsIdKey.CreateSubKey("LocalServer32"))
						{
							// COM starts this exe from here when a client asks for the class,
							// passing the embedding argument that ProcessArguments recognises.
							localServerKey.SetValue(null, Application.ExecutablePath);
						}
					}

					// Create entries under ROOT\\ProgID and the default value pointing to the GUID and CLSID key that we just added
					using (RegistryKey progKey = Registry.ClassesRoot.CreateSubKey(sProgId))
					{
						progKey.SetValue(null, assyName);
						using (RegistryKey win32Key = progKey.CreateSubKey("CLSID"))
						{
							win32Key.SetValue(null, sGuid);
						}
					}

					//
					// Register with ASCOM
					//

					// Get the assembly for the served class
					assy = ct.Assembly;

					// Get the display name from the served class attribute
					Attribute assyAtt = Attribute.GetCustomAttribute(ct, typeof(ServedClassNameAttribute));
					// A served class with no display name is listed in the profile as
					// "MultiServer".
					string sAscomDeviceName = ((ServedClassNameAttribute)assyAtt).DisplayName ?? "MultiServer";

					// Register the served class in the ASCOM profile
					using (ASCOM.Utilities.Profile objProfile = new ASCOM.Utilities.Profile())
					{
						// The served class's own type name is used as the profile device type.
						objProfile.DeviceType = sClassName;
						objProfile.Register(sProgId, sAscomDeviceName);
					}
				}
				catch (Exception e)
				{
					MessageBox.Show("Error while registering the server:\n" + e.ToString(), "ElbeRaServer", MessageBoxButtons.OK, MessageBoxIcon.Hand);
					bBreak = true;
				}
				finally
				{
				}
				if (bBreak)
					break;
			}
		}

		/// <summary>
		/// Subkeys are deleted before their parents, because DeleteSubKey refuses a key that still
		/// has children. Passing false means missing keys are ignored, so unregistering twice is
		/// harmless. Profile errors are swallowed so the remaining classes are still processed.
		/// </summary>
		private static void UnregisterObjects()
		{
			if (!IsAdministrator)
			{
				ElevateSelf("/unregister");
				return;
			}

			Registry.ClassesRoot.DeleteSubKey(String.Format("APPID\\{0}", s_appId), false);
			Registry.ClassesRoot.DeleteSubKey(String.Format("APPID\\{0}", Application.ExecutablePath.Substring(Application.ExecutablePath.LastIndexOf('\\') + 1)), false);

			foreach (Type ct in s_ComObjectTypes)
			{
				String sGuid = Marshal.GenerateGuidForType(ct).ToString("B");
				String sProgId = Marshal.GenerateProgIdForType(ct);
				String sClassName = ct.Name;

				Registry.ClassesRoot.DeleteSubKey(String.Format(@"{0}\CLSID", sProgId), false);
				Registry.ClassesRoot.DeleteSubKey(sProgId, false);
                
				Registry.ClassesRoot.DeleteSubKey(String.Format(@"CLSID\{0}\Implemented Categories\{{62C8FE65-4EBB-45e7-B440-6E39B2CDBF29}}", sGuid), false);
				Registry.ClassesRoot.DeleteSubKey(String.Format(@"CLSID\{0}\Implemented Categories", sGuid), false);
                Registry.ClassesRoot.DeleteSubKey(String.Format(@"CLSID\{0}\ProgId", sGuid), false);
				Registry.ClassesRoot.DeleteSubKey(String.Format(@"CLSID\{0}\LocalServer32", sGuid), false);
				Registry.ClassesRoot.DeleteSubKey(String.Format(@"CLSID\{0}\Programmable", sGuid), false);
				Registry.ClassesRoot.DeleteSubKey(String.Format(@"CLSID\{0}", sGuid), false);

				try
				{
					// Remove entries in the registry
					using (ASCOM.Utilities.Profile objProfile = new ASCOM.Utilities.Profile())
					{
						objProfile.DeviceType = sClassName;
						objProfile.Unregister(sProgId);
					}
				}
				catch (Exception)
				{ }
			}
		}

		/// <summary>
		/// ResumeClassObjects runs only after every factory has registered. A failure returns
		/// before resuming, leaving the earlier factories registered.
		/// </summary>
		private static bool RegisterClassFactories()
		{
			s_ClassFactories = new ArrayList();

			// Register a class factory for each served class

			foreach (Type ct in s_ComObjectTypes)
			{
				ClassFactory cf = new ClassFactory(ct);
				s_ClassFactories.Add(cf);
				if (!cf.RegisterClassObject())
				{
					MessageBox.Show("Failed to register class factory for " + ct.Name, "ElbeRaServer", MessageBoxButtons.OK, MessageBoxIcon.Hand);
					return false;
				}
			}
			ClassFactory.ResumeClassObjects();
			return true;
		}

		private static void RevokeClassFactories()
		{
			// Suspends first so no new objects are handed out while the factories are revoked one
			// by one.
			ClassFactory.SuspendClassObjects();
			foreach (ClassFactory cf in s_ClassFactories)
				cf.RevokeClassObject();
		}

		#endregion

		/// <returns>False if exiting early</returns>
		private static bool ProcessArguments(string[] args)
		{
			bool bRun = true;
			if (args.Length > 0)
			{
				switch (args[0].ToLower())
				{
					case "-embedding":
						StartedByCOM = true;
						break;
					case "-register":
					case "/register":
					case "-regserver":
					case "/regserver":
						RegisterObjects();
						bRun = false;
						break;
					case "-unregister":
					case "/unregister":
					case "-unregserver":
					case "/unregserver":
						UnregisterObjects();
						bRun = false;
						break;
					default:
						MessageBox.Show("Unknown argument: " + args[0] + "\nValid are : -register, -unregister and -embedding", "ElbeRaServer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
						break;
				}
			}
			else
				StartedByCOM = false;

			return bRun;
		}

		[STAThread]
		static void Main(string[] args)
		{
			// Must run before ProcessArguments, because registering and unregistering iterate
			// s_ComObjectTypes.
			if (!LoadComObjectAssemblies())
				return;

			if (!ProcessArguments(args))
				return;

			objsInUse = 0;
			serverLocks = 0;

			//Set some global server variables
			Server.MainThreadId = Server.GetCurrentThreadId();
			Thread.CurrentThread.Name = "Main Thread";		//Set the thread name here because naming it in Device Start() 
															//means that the name may be set only after the thread has started to run, which takes time in some cases

			//Set some global CLI variables
			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);

			s_MainForm = CreateMainForm();	// Create the form but don't run it just yet,
			// so that StartedByCOM will be set...

			if (Server.StartedByCOM)
				s_MainForm.WindowState = FormWindowState.Minimized;

			// From this point COM clients can create objects.
			RegisterClassFactories();	// Once this is done we are running, whether or not as a COM server

			GarbageCollection GCWatch = new GarbageCollection(1000);
			Thread GCThread = new Thread(new ThreadStart(GCWatch.GCWatch));
            GCThread.Name = "Garbage Collection Thread";	//Set the thread name here because naming it in Device Start() 
															//means that the name may be set only after the thread has started to run, which takes time in some cases
			GCThread.IsBackground = true;					//This is a background thread so that it doesn't stop application termination if it doesn't finish
			GCThread.Start();


			try
			{
				Application.Run(s_MainForm);
			}
			finally
			{
				// Revoked first so no client can create objects while the process shuts down. Then
				// the watcher thread is stopped and joined.
				RevokeClassFactories();
				GCWatch.StopThread();
				GCWatch.WaitForThreadToStop();
			}
		}
	}
}
