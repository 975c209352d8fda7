//tabs=4
// --------------------------------------------------------------------------------
//
// ASCOM Switch driver for DigitalLoggersWebpower
//
// Description:	A Digital loggers power switch
//
// --------------------------------------------------------------------------------
//

using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace ASCOM.DigitalLoggers1
{
	//
	// Your driver's DeviceID is ASCOM.DigitalLoggers1.Switch
	//
	// The Guid attribute sets the CLSID for ASCOM.DigitalLoggers1.Switch
	// The ClassInterface/None attribute prevents an empty interface called
	// _DigitalLoggers1 from being created and used as the [default] interface
	//

	/// <summary>
	/// ASCOM Switch Driver for DigitalLoggers1.
	/// </summary>
	[Guid("67DBDB23-F080-4610-A48A-E9D559A6DD98")]
	[ClassInterface(ClassInterfaceType.None)]
	public class Switch : ISwitchV2
	{
		/// <summary>
		/// ASCOM DeviceID (COM ProgID) for this driver.
		/// The DeviceID is used by ASCOM applications to load the driver at runtime.
		/// </summary>
		internal static string ASCOMDriverID = "ASCOM.DigitalLoggers1.Switch";
		/// <summary>
		/// Driver description that displays in the ASCOM Chooser.
		/// </summary>
		private static string ASCOMDriverDesc = "Digital Loggers Switch Driver 1";

		/// <summary>
		/// These static fields are evaluated once when the type loads. A change to the Documents
		/// folder after that is not picked up.
		/// </summary>
		internal static string myDocumentsFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
		internal static string cURLResultsFolder = Path.Combine(myDocumentsFolder, @"ASCOM");
		/// <summary>
		/// All requests, from every instance of this driver, use this one file. Each request
		/// overwrites the previous response. curl's -o option does not create the folder, so the
		/// ASCOM folder under My Documents must already exist.
		/// </summary>
		internal static string cURLResultsFilename = Path.Combine(cURLResultsFolder, "DLWebSwitch1Results.txt");
		// The IP Address of the Digital Loggers Webswitch - Therefore, no need to check Connect button clicked to get IP Address
		internal static string SwitchIPAddress;


		/// <summary>
		/// Constructor. Initializes hardware access and profile storage
		/// </summary>
		public Switch()
		{
			// The trace logger must exist before ReadProfile runs, because ReadProfile sets
			// tl.Enabled from the stored trace state.
			tl = new TraceLogger("", "DigitalLogger#1");
			// The profile is read before any logging, so whether these startup messages are
			// written depends on the stored trace setting.
			ReadProfile(); // Read device configuration from the ASCOM Profile store

			this.LogMessage("Switch", "Starting initialisation");

			this.LogMessage("Switch", "Retrieve info from ASCOM Profile");
			this.LogMessage("Profile", string.Format("IPAddress: {0} ", SwitchIPAddress));
			this.LogMessage("Profile", string.Format("User: {0} ", m_User));
			// The passcode is never written to the log, only a fixed mask.
			this.LogMessage("Profile", "Passcode: ******** ");
			this.LogMessage("Profile", string.Format("Outlet#1: {0} ", m_OutletName[0]));
			this.LogMessage("Profile", string.Format("Outlet#2: {0} ", m_OutletName[1]));
			this.LogMessage("Profile", string.Format("Outlet#3: {0} ", m_OutletName[2]));
			this.LogMessage("Profile", string.Format("Outlet#4: {0} ", m_OutletName[3]));
			this.LogMessage("Profile", string.Format("Outlet#5: {0} ", m_OutletName[4]));
			this.LogMessage("Profile", string.Format("Outlet#6: {0} ", m_OutletName[5]));
			this.LogMessage("Profile", string.Format("Outlet#7: {0} ", m_OutletName[6]));
			this.LogMessage("Profile", string.Format("Outlet#8: {0} ", m_OutletName[7]));

			connectedState = false; // Initialise connected to false

			utilities = new Util(); //Initialise util object
			astroUtilities = new AstroUtils(); // Initialise astro-utilities object

			tl.LogMessage("Switch", "Completed initialisation");
		}

	//
	// PUBLIC COM INTERFACE ISwitchV2 IMPLEMENTATION
	//

		#region Common properties and methods.
		/// <summary>
		/// Displays the Setup Dialog form.
		/// If the user clicks the OK button to dismiss the form, then
		/// the new settings are saved, otherwise the old values are reloaded.
		/// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
		/// </summary>
		public void SetupDialog()
		{
			// consider only showing the setup dialog if not connected
			// or call a different dialog if connected
			if (connectedState)
			{
				// The settings cannot be changed while connected, so the address and credentials
				// in use stay fixed for the session.
				System.Windows.Forms.MessageBox.Show("Already connected, just press OK");
				return;
			}

			// Values are copied back only when the user presses OK. Cancel leaves both the fields
			// and the stored profile unchanged.
			using (SetupDialogForm F = new SetupDialogForm(tl))
			{
				var result = F.ShowDialog();
				if (result == DialogResult.OK)
				{
					//
					// Set Up Dialog
					//
					SwitchIPAddress = F.IPAddress.Trim();
					m_User = F.User.Trim();
					m_Passcode = F.Passcode.Trim();
					m_OutletName[0] = F.Outlet1Name.Trim();
					m_OutletName[1] = F.Outlet2Name.Trim();
					m_OutletName[2] = F.Outlet3Name.Trim();
					m_OutletName[3] = F.Outlet4Name.Trim();
					m_OutletName[4] = F.Outlet5Name.Trim();
					m_OutletName[5] = F.Outlet6Name.Trim();
					m_OutletName[6] = F.Outlet7Name.Trim();
					m_OutletName[7] = F.Outlet8Name.Trim();
					tl.Enabled = F.LoggingEnabled; // Update the state variable with the logging checkbox value

					// SwitchIPAddress is static, so the new address applies to every instance in
					// this process, not only to this one.
					WriteProfile(); // Persist device configuration values to the ASCOM Profile store
					F.Dispose();	// Release objects
				}
			}
		}

		public ArrayList SupportedActions
		{
			get
			{
				tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
				return new ArrayList();
			}
		}

		public string Action(string actionName, string actionParameters)
		{
			LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
			throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
		}

		public void CommandBlind(string command, bool raw)
		{
			throw new ASCOM.MethodNotImplementedException("CommandBlind");
		}

		public bool CommandBool(string command, bool raw)
		{
			throw new ASCOM.MethodNotImplementedException("CommandBool");
		}

		public string CommandString(string command, bool raw)
		{
			throw new ASCOM.MethodNotImplementedException("CommandString");
		}

		public void Dispose()
		{
			// Clean up the tracelogger and util objects
			try
			{
				// Every step depends on the one before it. A second call fails on the null tl, and
				// the empty catch hides that, so repeated Dispose calls do nothing.
				tl.Enabled = false;
				tl.Dispose();
				tl = null;
				utilities.Dispose();
				utilities = null;
				astroUtilities.Dispose();
				astroUtilities = null;
				connectedState = false;
			}
			catch (Exception)
			{
			}
		}

		public bool Connected
		{
			get
			{
				LogMessage("Connected", "'Get' current connection status: {0}", connectedState);
				return connectedState;
			}
			set
			{
				LogMessage("Connected", "'Set' connected command invoked");
				LogMessage("Connected", "'Set' connectedState current value: {0}", connectedState);

				// Quit if already connected and true (no action required)
				if (value && connectedState)
				{
					LogMessage("Connected", "'Set' (true) -> switch already connected");
					return;
				}

				if (value)
				{
					//
					// Connect = True
					//
					LogMessage("Connected", "'Set' connecting to IP address {0}", SwitchIPAddress);

					// Connecting contacts the device at once. Connected becomes true only if the
					// listing request finished in time.
					connectedState = ValidateSwitchAccess();

					// Report the state
					LogMessage("Connected", "Connected state set to:" + connectedState);
				}
				else
				{
					//
					// Connect = False
					LogMessage("Connected", @"Disconnecting from IP Address {0}", SwitchIPAddress);
					// Disconnecting sends nothing to the device and only clears the flag.
					connectedState = false;

					// Report the state
					LogMessage("Connected", "Connected state set to:" + connectedState);

				}
			}
		}
		//
		// PRIVATE METHODS SUPPORTING APIs
		//

		private bool ExecuteCmd()
		{
			bool ReturnStatus = true;

			//
			//	Fire Curl Process
			//
			var process = new System.Diagnostics.Process();
			// The shell is not used, so FileName must be the full path to the executable. The
			// Arguments string is passed as it is, so every value must already be quoted.
			process.StartInfo.UseShellExecute = false;
			process.StartInfo.CreateNoWindow = true;
			process.StartInfo.FileName = m_CmdRoot;
			process.StartInfo.Arguments = m_CmdParameters;
			process.Start();
			System.DateTime StartTime;
			System.DateTime EndTime;

			StartTime = System.DateTime.Now;

			//
			//Wait for Cmd to finish
			//
			do
			{
				// The loop ends when curl exits or when 10 seconds have passed, whichever comes
				// first.
				System.Threading.Thread.Sleep(100);
			} while (process.HasExited == false && (System.DateTime.Now - StartTime).TotalSeconds <= 10);

			if (process.HasExited == false)
			{
				try
				{
					process.Kill();
				}
				catch (InvalidOperationException)
				{
				}
			}
			else if (process.ExitCode != 0)
			{
				ReturnStatus = false;
			}
			process.Dispose();

			//
			//	Time to complete command
			//
			EndTime = System.DateTime.Now;
			// A run still going after 10 seconds, or one that ends with a nonzero curl exit code,
			// counts as failure. With -f, an HTTP error status gives a nonzero exit code.
			if ((EndTime - StartTime).TotalSeconds > 10)
			{
				ReturnStatus = false;
			}
			return ReturnStatus;
		}

		//
		// GetResults - From web GET command, data is stored in self.m_ResultsData
		//	Resurns : self.m_ResultsData = String data
		//
		//
		private bool GetResults()
		{
			bool ReturnStatus = true;
			StreamReader cURLStream;
			try
			{
				FileStream Results_File = new FileStream(cURLResultsFilename, FileMode.Open, FileAccess.Read, FileShare.Read);
				cURLStream = new StreamReader(Results_File);
				// Only the first line of the response is kept. An empty file makes ReadLine return
				// null, and the catch below turns that into false.
				m_ResultsData = cURLStream.ReadLine().Trim();
				LogMessage("GetResults", "ResultsData:" + m_ResultsData);
				// The FileStream is closed through the reader, which releases the results file
				// before the next curl run overwrites it.
				cURLStream.Close();
				cURLStream.Dispose();
			}
			catch (Exception Eerr)
			{
				LogMessage("GetResults", "Exception: " + Eerr.Message);
				ReturnStatus = false;
			}
			return ReturnStatus;
		}

		//
		// QuoteArgument - Wrap a value as a single quoted command line argument
		//
		private static string QuoteArgument(string value)
		{
			// Builds one argument the way the Windows C runtime splits a command line. Backslashes
			// count as escapes only when they come before a double quote or the closing quote.
			// Example: a\"b becomes "a\\\"b", and C:\dir\ becomes "C:\dir\\". A null value gives
			// "".
			StringBuilder quoted = new StringBuilder("\"");
			int backslashes = 0;
			foreach (char c in value ?? string.Empty)
			{
				// Backslashes are held back until the next character shows whether they need
				// doubling.
				if (c == '\\')
				{
					backslashes++;
					continue;
				}
				if (c == '"')
				{
					// Before a quote, each pending backslash is doubled and one more is added to
					// escape the quote itself, so 1 backslash plus a quote becomes \\\".
					quoted.Append('\\', backslashes * 2 + 1);
				}
				else
				{
					// Before any other character, pending backslashes stay literal and keep their
					// count.
					quoted.Append('\\', backslashes);
				}
				quoted.Append(c);
				backslashes = 0;
			}
			// Trailing backslashes are doubled so the closing quote is not escaped.
			quoted.Append('\\', backslashes * 2);
			quoted.Append('"');
			return quoted.ToString();
		}

		//
		// LoggableCmdParameters - Command line with the passcode hidden
		//
		private string LoggableCmdParameters()
		{
			// This only masks the passcode if the search text is quoted exactly as it was when the
			// command was built. Any change to how the -u argument is formed must be made here
			// too, or the passcode will appear in the trace log.
			return m_CmdParameters.Replace(QuoteArgument(m_User + ":" + m_Passcode), QuoteArgument(m_User + ":********"));
		}

		//
		//
		//	bool	ValidateSwitchAccess()
		//
		private bool ValidateSwitchAccess()
		{
			bool status = false;

			// m_CmdParameters is shared by every request. This command must run before the loop
			// below, because each GetSwitchOnOff call rebuilds it.
			m_CmdParameters = String.Empty;
			m_CmdParameters += "-f -u ";
			m_CmdParameters += QuoteArgument(m_User + ":" + m_Passcode);
			m_CmdParameters += " -H ";
			m_CmdParameters += "\"Accept: application/json\"  ";
			m_CmdParameters += QuoteArgument("http://" + Switch.SwitchIPAddress + "/restapi/relay/outlets/all;/name/");
			m_CmdParameters += " ";
			m_CmdParameters += " -o ";
			m_CmdParameters += QuoteArgument(cURLResultsFilename);

			LogMessage("ValidateSwitchAccess", LoggableCmdParameters());

			// The response listing the outlet names is not parsed. Access counts as valid whenever
			// curl succeeds within 10 seconds.
			if (ExecuteCmd())
			{
				LogMessage("ValidateSwitchAccess", "ExecuteCmd() successful");
				status = true;
				// Reads every outlet once during connect. That is eight more curl runs, each
				// polled in 100 ms steps.
				for(int i = 0; i < numSwitch; i++)
				{
					GetSwitchOnOff( i );
					LogMessage("ValidateSwitchAccess", string.Format("Outlet State: {0}:{1} ", i, m_OutletStatus[i]));
				}

			}
			else
			{
				LogMessage("ValidateSwitchAccess", "ExecuteCmd() failed");
			}
			return status;
		}

		//
		//	GetSwitchOnOff()
		//
		private void GetSwitchOnOff( int OutletNbr )
		{
			m_CmdParameters = String.Empty;
			m_CmdParameters += "-f -u ";
			m_CmdParameters += QuoteArgument(m_User + ":" + m_Passcode);
			m_CmdParameters += " -H ";
			m_CmdParameters += "\"Accept: application/json\"  ";
			//Convert the Outlet Number into a String
			m_CmdParameters += QuoteArgument("http://" + Switch.SwitchIPAddress + "/restapi/relay/outlets/" + OutletNbr.ToString() + "/state/");
			m_CmdParameters += " ";
			m_CmdParameters += " -o ";
			m_CmdParameters += QuoteArgument(cURLResultsFilename);

			LogMessage("GetSwitchOnOff", LoggableCmdParameters());

			// Reset first so that any failure to run curl or to read the file leaves the outlet
			// reported as off.
			m_OutletStatus[OutletNbr] = false;
			if (ExecuteCmd())
			{
				LogMessage("GetSwitchOnOff", "Cmd Successful");
				if (GetResults())
				{
					// Only a first line that contains the text "true" is taken as on. Any other
					// body leaves the outlet reported as off.
					if (!m_ResultsData.Contains("true"))
					{
						m_OutletStatus[OutletNbr] = false;
					}
					else
					{
						m_OutletStatus[OutletNbr] = true;
					}
				}
				else
				{
					LogMessage("GetSwitchOnOff", "Failed to read results file");
				}
			}
			else
			{
				LogMessage("GetSwitchOnOff", "Cmd Failed");
			}
		}

		public string Description
		{
			get
			{
				tl.LogMessage("Description Get", ASCOMDriverDesc);
				return ASCOMDriverDesc;
			}
		}

		public string DriverInfo
		{
			get
			{
				Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
				string driverInfo = "Information about the driver itself. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
				tl.LogMessage("DriverInfo Get", driverInfo);
				return driverInfo;
			}
		}

		public string DriverVersion
		{
			get
			{
				Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
				string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
				tl.LogMessage("DriverVersion Get", driverVersion);
				return driverVersion;
			}
		}

		public short InterfaceVersion
		{
			// set by the driver wizard
			get
			{
				LogMessage("InterfaceVersion Get", "2");
				// Version 2 matches the ISwitchV2 interface this class implements.
				return Convert.ToInt16("2");
			}
		}

		public string Name
		{
			get
			{
				string name = "Digital Loggers Web Switch 1";
				tl.LogMessage("Name Get", name);
				return name;
			}
		}

		#endregion

		#region ISwitchV2 Implementation

		public short MaxSwitch
		{
			get
			{
				tl.LogMessage("MaxSwitch Get", numSwitch.ToString());
				return numSwitch;
			}
		}

		public string GetSwitchName(short id)
		{
			// Valid ids run from 0 to numSwitch - 1. The same check guards every per-switch
			// member.
			if ((id < 0) || (id >= numSwitch))
			{
				tl.LogMessage("GetSwitchName", string.Format ("Invalid id:{0} - not implemented", id));
				throw new ASCOM.MethodNotImplementedException("GetSwitchName invalid id");
			}
			return m_OutletName[id];
		}

		//
		// UpdtASCOMProfile()
		//
		private void UpdtASCOMProfile(short id)
		{
			using (Profile driverProfile = new Profile())
			{
				driverProfile.DeviceType = "Switch";
				// Each id maps to its own profile key. Ids outside 0 to 7 write nothing.
				switch (id)
				{
					case 0:
						driverProfile.WriteValue(Switch.ASCOMDriverID, Switch.ProfileOutlet1, m_OutletName[0]);
						break;
					case 1:
						driverProfile.WriteValue(Switch.ASCOMDriverID, Switch.ProfileOutlet2, m_OutletName[1]);
						break;
					case 2:
						driverProfile.WriteValue(Switch.ASCOMDriverID, Switch.ProfileOutlet3, m_OutletName[2]);
						break;
					case 3:
						driverProfile.WriteValue(Switch.ASCOMDriverID, Switch.ProfileOutlet4, m_OutletName[3]);
						break;
					case 4:
						driverProfile.WriteValue(Switch.ASCOMDriverID, Switch.ProfileOutlet5, m_OutletName[4]);
						break;
					case 5:
						driverProfile.WriteValue(Switch.ASCOMDriverID, Switch.ProfileOutlet6, m_OutletName[5]);
						break;
					case 6:
						driverProfile.WriteValue(Switch.ASCOMDriverID, Switch.ProfileOutlet7, m_OutletName[6]);
						break;
					case 7:
						driverProfile.WriteValue(Switch.ASCOMDriverID, Switch.ProfileOutlet8, m_OutletName[7]);
						break;
					default:
						break;
				}
			}

		}

		public void SetSwitchName(short id, string name)
		{
			if ((id < 0) || (id >= numSwitch))
			{
				tl.LogMessage("SetSwitchName", string.Format ("Invalid id:{0} - not implemented", id));
				throw new ASCOM.MethodNotImplementedException("SetSwitchName invalid id");
			}
			// must now update in the class variable as well
			m_OutletName[id] = name;
			// Only this outlet's name key is saved. The other settings stay as they were last
			// written.
			UpdtASCOMProfile(id);
		}

		public string GetSwitchDescription(short id)
		{
			if ((id < 0) || (id >= numSwitch))
			{
				tl.LogMessage("GetSwitchDescription", string.Format ("Invalid id:{0} - not implemented", id));
				throw new ASCOM.MethodNotImplementedException("GetSwitchDescription id");
			}
			return m_OutletName[id];
		}

		public bool CanWrite(short id)
		{
			if ((id < 0) || (id >= numSwitch))
			{
				tl.LogMessage("CanWrite", string.Format ("Invalid id:{0} - not implemented", id));
				throw new ASCOM.MethodNotImplementedException("GetSwitchValue");
			}
			return true;
		}

		public bool GetSwitch(short id)
		{
			if ((id < 0) || (id >= numSwitch))
			{
				tl.LogMessage("GetSwitch", string.Format ("Invalid id:{0} - not implemented", id));
				throw new ASCOM.MethodNotImplementedException("GetSwitch value");
			}

			// The state is always fetched from the device, not taken from the cache, so every call
			// starts a curl run.
			GetSwitchOnOff(id);
			LogMessage("GetSwitch", string.Format("Outlet: {0} IsON: {1}", id, m_OutletStatus[id]));

			return ( m_OutletStatus[id] );
		}

		//
		// SetSwitch()
		//
		public void SetSwitch(short id, bool SetON)
		{
			if ((id < 0) || (id >= numSwitch))
			{
				tl.LogMessage("SetSwitch", string.Format ("Invalid id:{0} - not implemented", id));
				throw new ASCOM.MethodNotImplementedException("SetSwitch value");
			}
			string OnOff = "false";
			if(SetON)
			{
				OnOff = "true";
			}
			LogMessage("SetSwitch", "Setting switch to On or Off: " + OnOff);

			m_CmdParameters = String.Empty;
			m_CmdParameters += "-f -u ";
			m_CmdParameters += QuoteArgument(m_User + ":" + m_Passcode);
			// This request has no -o, so the device's reply is not written to the results file.
			// The file keeps the last GET response.
			m_CmdParameters += " -X PUT -H";
			m_CmdParameters += " \"X-CSRF: x\" ";

			//Build String for --Data 
			m_CmdParameters += "--data";
			m_CmdParameters += " \"value=";
			//Add On/Off value
			m_CmdParameters += OnOff;
			m_CmdParameters += "\"";

			m_CmdParameters += " ";
			//Convert the Outlet Number into a String
			m_CmdParameters += QuoteArgument("http://" + Switch.SwitchIPAddress + "/restapi/relay/outlets/" + id.ToString() + "/state/");
			m_CmdParameters += " ";

			LogMessage("SetSwitch", LoggableCmdParameters());

			if (ExecuteCmd())
			{
				LogMessage("SetSwitch", "Cmd Successful");
				// The cached state changes only when curl succeeded in time. A slow run leaves the
				// previous value in place.
				m_OutletStatus[id] = SetON;
				// Each successful switch blocks the caller for one extra second.
				System.Threading.Thread.Sleep(1000);
			}
			else
			{
				LogMessage("SetSwitch", "Cmd Failed");
			}
		}

		public double MaxSwitchValue(short id)
		{
			if((id < 0) || (id >= numSwitch))
			{
				tl.LogMessage("MaxSwitchValue", string.Format ("Switch {0} - not implemented", id));
				throw new ASCOM.PropertyNotImplementedException("MaxSwitchValue - invalid id");
			}
			// Together with the minimum of 0 and a step of 1, this makes each outlet a two-state
			// switch.
			return 1.0;
		}

		public double MinSwitchValue(short id)
		{
			if((id < 0) || (id >= numSwitch))
			{
				tl.LogMessage("MinSwitchValue", string.Format ("Switch {0} - not implemented", id));
				throw new ASCOM.PropertyNotImplementedException("MinSwitchValue - invalid id");
			}
			return 0.0;
		}

		public double SwitchStep(short id)
		{
			if((id < 0) || (id >= numSwitch))
			{
				tl.LogMessage("SwitchStep", string.Format ("Switch {0} - not implemented", id));
				throw new ASCOM.PropertyNotImplementedException("StepSwitch - invalid id");
			}
			return 1.0;
		}

		public double GetSwitchValue(short id)
		{
			tl.LogMessage("GetSwitchValue", string.Format ("GetSwitchValue({0}) - not implemented", id));
			throw new ASCOM.MethodNotImplementedException("GetSwitchValue");
		}

		public void SetSwitchValue(short id, double value)
		{
			tl.LogMessage("SetSwitchValue", string.Format ("SetSwitchValue({0}) = {1} - not implemented", id, value));
			throw new ASCOM.MethodNotImplementedException("SetSwitchValue");
		}
		#endregion

		#region Private properties and methods
		// here are some useful properties and methods that can be used as required
		// to help with driver development

		#region ASCOM Registration

		// Register or unregister driver for ASCOM. This is harmless if already
		// registered or unregistered. 
		//
		/// <summary>
		/// Register or unregister the driver with the ASCOM Platform.
		/// This is harmless if the driver is already registered/unregistered.
		/// </summary>
		/// <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
		private static void RegUnregASCOM(bool bRegister)
		{
			using (var P = new ASCOM.Utilities.Profile())
			{
				P.DeviceType = "Switch";
				if (bRegister)
				{
					P.Register(ASCOMDriverID, ASCOMDriverDesc);
				}
				else
				{
					P.Unregister(Switch.ASCOMDriverID );
				}
			}
		}

		/// <summary>
		/// This function registers the driver with the ASCOM Chooser and
		/// is called automatically whenever this class is registered for COM Interop.
		/// </summary>
		/// <param name="t">Type of the class being registered, not used.</param>
		/// <remarks>
		/// This method typically runs in two distinct situations:
		/// <list type="numbered">
		/// <item>
		/// In Visual Studio, when the project is successfully built.
		/// For this to work correctly, the option <c>Register for COM Interop</c>
		/// must be enabled in the project settings.
		/// </item>
		/// <item>During setup, when the installer registers the assembly for COM Interop.</item>
		/// </list>
		/// This technique should mean that it is never necessary to manually register a driver with ASCOM.
		/// </remarks>
		[ComRegisterFunction]
		public static void RegisterASCOM(Type t)
		{
			Switch.RegUnregASCOM(true);
		}

		/// <summary>
		/// This function unregisters the driver from the ASCOM Chooser and
		/// is called automatically whenever this class is unregistered from COM Interop.
		/// </summary>
		/// <param name="t">Type of the class being registered, not used.</param>
		/// <remarks>
		/// This method typically runs in two distinct situations:
		/// <list type="numbered">
		/// <item>
		/// In Visual Studio, when the project is cleaned or prior to rebuilding.
		/// For this to work correctly, the option <c>Register for COM Interop</c>
		/// must be enabled in the project settings.
		/// </item>
		/// <item>During uninstall, when the installer unregisters the assembly from COM Interop.</item>
		/// </list>
		/// This technique should mean that it is never necessary to manually unregister a driver from ASCOM.
		/// </remarks>
		[ComUnregisterFunction]
		public static void UnregisterASCOM(Type t)
		{
			Switch.RegUnregASCOM(false);
		}


		#endregion

		/// <summary>
		/// Use this function to throw an exception if we aren't connected to the hardware
		/// </summary>
		/// <param name="message"></param>
		private void CheckConnected(string message)
		{
			if (!this.connectedState)
			{
				throw new ASCOM.NotConnectedException(message);
			}
		}

		internal void ReadProfile()
		{
			using (Profile driverProfile = new Profile())
			{
				driverProfile.DeviceType = "Switch";
				// Every value falls back to the default beside its key when that key is missing.
				// Until setup is done, the address is the placeholder default.
				SwitchIPAddress = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileIPAddress, string.Empty, ProfileIPAddressDefault);
				m_User = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileUser, string.Empty, ProfileUserDefault);
				m_Passcode = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfilePasscode, string.Empty, ProfilePasscodeDefault);
				m_OutletName[0] = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileOutlet1, string.Empty, ProfileOutlet1Default);
				m_OutletName[1] = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileOutlet2, string.Empty, ProfileOutlet2Default);
				m_OutletName[2] = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileOutlet3, string.Empty, ProfileOutlet3Default);
				m_OutletName[3] = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileOutlet4, string.Empty, ProfileOutlet4Default);
				m_OutletName[4] = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileOutlet5, string.Empty, ProfileOutlet5Default);
				m_OutletName[5] = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileOutlet6, string.Empty, ProfileOutlet6Default);
				m_OutletName[6] = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileOutlet7, string.Empty, ProfileOutlet7Default);
				m_OutletName[7] = driverProfile.GetValue(Switch.ASCOMDriverID, Switch.ProfileOutlet8, string.Empty, ProfileOutlet8Default);
				// Convert.ToBoolean accepts "True" or "False" in any letter case. WriteProfile
				// stores tl.Enabled.ToString(), so the value round-trips. Any other stored text
				// throws a FormatException here, inside the constructor.
				tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(Switch.ASCOMDriverID, traceStateProfileName, string.Empty, traceStateDefault));
			}
		}

		/// <summary>
		/// Write the device configuration to the  ASCOM  Profile store
		/// </summary>
		internal void WriteProfile()
		{
			using (Profile driverProfile = new Profile())
			{
				driverProfile.DeviceType = "Switch";
				driverProfile.WriteValue(Switch.ASCOMDriverID, ProfileIPAddress, SwitchIPAddress);
				driverProfile.WriteValue(Switch.ASCOMDriverID, Switch.ProfileUser, m_User);
				driverProfile.WriteValue(Switch.ASCOMDriverID, ProfilePasscode, m_Passcode);
				driverProfile.WriteValue(Switch.ASCOMDriverID, ProfileOutlet1, m_OutletName[0]);
				driverProfile.WriteValue(Switch.ASCOMDriverID, ProfileOutlet2, m_OutletName[1]);
				driverProfile.WriteValue(Switch.ASCOMDriverID, ProfileOutlet3, m_OutletName[2]);
				driverProfile.WriteValue(Switch.ASCOMDriverID, ProfileOutlet4, m_OutletName[3]);
				driverProfile.WriteValue(Switch.ASCOMDriverID, ProfileOutlet5, m_OutletName[4]);
				driverProfile.WriteValue(Switch.ASCOMDriverID, ProfileOutlet6, m_OutletName[5]);
				driverProfile.WriteValue(Switch.ASCOMDriverID, ProfileOutlet7, m_OutletName[6]);
				driverProfile.WriteValue(Switch.ASCOMDriverID, ProfileOutlet8, m_OutletName[7]);
				driverProfile.WriteValue(Switch.ASCOMDriverID, traceStateProfileName, tl.Enabled.ToString());
			}
		}

		/// <summary>
		/// Log helper function that takes formatted strings and arguments
		/// </summary>
		/// <param name="identifier"></param>
		/// <param name="message"></param>
		/// <param name="args"></param>
		internal void LogMessage(string identifier, string message, params object[] args)
		{
			// The message is used as a format string even when no arguments are passed, so literal
			// braces in it would throw a FormatException.
			var msg = string.Format(message, args);
			tl.LogMessage(identifier, msg);
		}
		#endregion

		//
		// Private variables and methods
		//
		private short numSwitch = 8;

		//
		// Curl Command Line
		//
		private string m_CmdRoot = Environment.OSVersion.Platform == PlatformID.Unix ? "curl" : @"C:\Windows\System32\curl.exe";
		private string m_CmdParameters = String.Empty;
		private string m_User = String.Empty;
		private string m_Passcode = String.Empty;

		/// <summary>
		/// These names apply until ReadProfile replaces them with the stored names or with the same
		/// defaults.
		/// </summary>
		private string[] m_OutletName = new string[8] { "Outlet#1", "Outlet#2", "Outlet#3", "Outlet#4", "Outlet#5", "Outlet#6", "Outlet#7", "Outlet#8" };
		/// <summary>
		/// This is the last known state of each outlet. It is filled by GetSwitchOnOff and
		/// SetSwitch, and it is false until the device is first read.
		/// </summary>
		private bool[] m_OutletStatus = new bool[8];


		private string m_ResultsData = String.Empty;

		private bool connectedState;
		private Util utilities;
		private AstroUtils astroUtilities;
		internal TraceLogger tl;

		internal static string ProfileIPAddress					= "IP Address";
		internal static string ProfileIPAddressDefault			= "192.168.x.x";
		internal static string ProfileUser						= "User";
		internal static string ProfileUserDefault				= "admin";
		internal static string ProfilePasscode					= "Passcode";
		internal static string ProfilePasscodeDefault			= "1234";
		internal static string ProfileOutlet1					= "Outlet#1";
		internal static string ProfileOutlet1Default			= "Outlet#1";
		internal static string ProfileOutlet2					= "Outlet#2";
		internal static string ProfileOutlet2Default			= "Outlet#2";
		internal static string ProfileOutlet3					= "Outlet#3";
		internal static string ProfileOutlet3Default			= "Outlet#3";
		internal static string ProfileOutlet4					= "Outlet#4";
		internal static string ProfileOutlet4Default			= "Outlet#4";
		internal static string ProfileOutlet5					= "Outlet#5";
		internal static string ProfileOutlet5Default			= "Outlet#5";
		internal static string ProfileOutlet6					= "Outlet#6";
		internal static string ProfileOutlet6Default			= "Outlet#6";
		internal static string ProfileOutlet7					= "Outlet#7";
		internal static string ProfileOutlet7Default			= "Outlet#7";
		internal static string ProfileOutlet8					= "Outlet#8";
		internal static string ProfileOutlet8Default			= "Outlet#8";

		internal static string traceStateProfileName			= "Trace Level";
		internal static string traceStateDefault				= "false";

	}
}
