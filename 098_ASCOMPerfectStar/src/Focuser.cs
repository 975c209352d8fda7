/*
 * Implements an ASCOM IFocuserV2 COM driver for a USB HID focus controller. Each client call
 * checks the connection, logs, and becomes one or more CommandCode exchanges through
 * Hardware.UsbCommand. In each reply, index 0 holds the echoed command and the data starts at
 * index 1. Settings live in static fields shared by every instance: the constructor loads them
 * from the ASCOM Profile, and SetupDialog writes them back and pushes them to the controller.
 * Setting Connected to true must come before any hardware call; it finds the device, reads the
 * firmware version and state, then writes the settings down. Setting it to false asks the
 * controller to save its position first.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

namespace ASCOM.PerfectStar
{
	//
	// Your driver's DeviceID is ASCOM.PerfectStar.Focuser
	//
	// The Guid attribute sets the CLSID for ASCOM.PerfectStar.Focuser
	// The ClassInterface/None addribute prevents an empty interface called
	// _PerfectStarFocuser from being created and used as the [default] interface
	//
    [Guid("9fbf7488-877f-4c7c-9b33-164a3b6d3586")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser : IFocuserV2
	{
		/// <summary>
		/// Key under which ReadProfile, WriteProfile and COM registration store and look up this
		/// driver's entries in the ASCOM Profile.
		/// </summary>
		internal static string driverID = "ASCOM.PerfectStar.Focuser";
		private static string driverDescription = "PerfectStar Focuser driver";
		/// <summary>
		/// Read from the Profile "TraceLevel" entry before the logger exists; the constructor then
		/// applies it to tl.Enabled.
		/// </summary>
		internal static bool traceState;
		/// <summary>
		/// Static and shared: Hardware and PSUSB log through Focuser.tl, so the constructor must
		/// create it before any USB command runs; Dispose releases it and sets it to null.
		/// </summary>
		internal static TraceLogger tl;

		/// <summary>
		/// Earliest time the Temperature getter will query the controller again; MinValue makes the
		/// first get go to hardware.
		/// </summary>
		private static DateTime nextTemperatureCheckTime = DateTime.MinValue;

		/// <summary>
		/// Last value read by the Position getter, and the value WriteUsbProperties sends with the
		/// setPosition state when setPosition is true.
		/// </summary>
		internal static int position = 0;

		/// <summary>
		/// Upper bound checked by Move, reported as both MaxStep and MaxIncrement, and sent to the
		/// controller on every WriteUsbProperties.
		/// </summary>
		internal static int maxStep;
		internal static int stepperPeriod;
		internal static int backlash;
		internal static double stepSize;
		internal static double temperatureCoefficient;
		internal static double temperatureHysteresis;
		internal static bool tempCompEnabled;
		internal static bool tempCompAvailable;
		private static double temperature;
		internal static bool motorPolarity;
		internal static string picVersion;
		internal static bool setPosition;
        internal static bool motorOffOnIdle;

		/// <summary>
		/// Values travel as the state byte of SetMotorState and come back in GetMotorState replies;
		/// IsMoving counts only movingIn, movingOut and gotoMove as motion.
		/// </summary>
		enum MotorState : byte
		{
			notMoving,
			movingIn,
			movingOut,
			gotoMove,
			setPosition,
			setMaxStep,
			halt = 0xff,
		}

		/// <summary>
		/// Sent as byte 1 of every output report; the controller echoes it, and Hardware.UsbCommand
		/// rejects any reply that does not.
		/// </summary>
		internal enum CommandCode : byte
		{
			SetMotorState			=0x10,
			GetMotorState			=0x11,

			SetPositionLow			=0x20,
			GetPositionLow			=0x21,
			SetPositionHi			=0x28,
			GetPositionHi			=0x29,
			SetStepPeriod			=0x30,
			GetStepPeriod			=0x31,
			SetBacklash				=0x32,
			GetBacklash				=0x33,
			SetTempHysteresis		=0x34,
			GetTempHysteresis		=0x35,
			SetTempCoeff			=0x36,
			GetTempCoeff			=0x37,
			SetTempCoeffEnable		=0x38,
			GetTempCoeffEnable		=0x39,
			SetMotorOffOnIdle		=0x3A,
			GetMotorOffOnIdle		=0x3B,
			GetTemperature			=0x41,
			GetFimwareVersion		=0x51,
			SetMotorPolarity		=0x60,
			GetMotorPolarity		=0x61,
			SaveCurrentPosition		=0x70,
			SetMotorLock			=0x72,
			GetMotorLock			=0x73,
		}

		/// <summary>
		/// ReadProfile runs first because the traceState it loads decides whether the new logger is
		/// enabled.
		/// </summary>
		public Focuser()
		{
            ReadProfile();
			tl = new TraceLogger("","PerfectStar");
			tl.Enabled = traceState;
			tl.LogMessage("Focuser","Starting initialisation");
			tl.LogMessage("Focuser","Completed initialisation");
		}

		/// <summary>
		/// Changes are persisted and pushed only on OK; WriteUsbProperties does nothing while
		/// disconnected, so the controller then gets the values at the next connect.
		/// </summary>
		public void SetupDialog()
		{
			using(SetupDialogForm dialog = new SetupDialogForm())
			{
				DialogResult result = dialog.ShowDialog();
				if(result == DialogResult.OK)
				{
					WriteProfile(); // persist device configuration values to the ASCOM Profile store
					WriteUsbProperties();
				}

			}
		}

		public System.Collections.ArrayList SupportedActions
		{
			get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new System.Collections.ArrayList();
			}
		}

		public string Action(string actionName, string actionParameters)
		{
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

		/// <summary>
		/// Setting Connected to false runs the disconnect path, which saves the position over USB
		/// and logs; so it must run before the logger is disabled and released.
		/// </summary>
		public void Dispose()
		{
			if (tl != null) tl.LogMessage("dispose","");
			Connected = false;
			tl.Enabled = false;
			tl.Dispose();
			tl = null;
		}

		public bool Connected
		{
			get
			{
				// Hardware.Connected may re-scan for the device when the cached detection flag has
				// been cleared.
				tl.LogMessage("Get Connected", Hardware.Connected.ToString());
				return Hardware.Connected;
			}
			set
			{
                tl.LogMessage("Set Connected", value.ToString());
				if(value)
				{

                    // Setting true triggers the HID search; reading it back confirms the device
                    // was found before any command is sent.
                    Hardware.Connected = true;	// Ensure we report the state accurately
					if (Hardware.Connected)
					{
						byte[] rdata = Hardware.UsbCommand(CommandCode.GetFimwareVersion);

						// Version text comes from reply bytes 2 and 1; for example rdata[2]=3 and
						// rdata[1]=1 give "3.1".
						picVersion = string.Format("{0}.{1}",rdata[2],rdata[1]);

						// Reads temperature and compensation state, then pushes the Profile
						// settings, including max step, so the controller matches the stored
						// configuration.
						ReadUsbProperties();
						WriteUsbProperties();
					}
				}
				else
				{
					// Saving must come first, because SaveUsbProperties does nothing once
					// Hardware.Connected is false.
					SaveUsbProperties();
					Hardware.Connected = false;
				}
			}
		}

		public string Description
		{
			get
			{
				tl.LogMessage("Description Get", driverDescription);
				return driverDescription;
			}
		}

		public string DriverInfo
		{
			get
			{
				string driverInfo = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
				var NFIProvider = System.Globalization.CultureInfo.InvariantCulture;
				string description = "{0}\r\nDriver version {1}\r\nController version {2}";
				// picVersion stays null until the first connect, and String.Format renders a null
				// argument as empty, so the controller version is then blank.
				string msg = String.Format(NFIProvider, description,driverDescription,driverInfo,picVersion);
				tl.LogMessage("DriverInfo Get", msg);
				return msg;
			}
		}

		public string DriverVersion
		{
			get
			{
                Version v = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string version = v.ToString(2);
				tl.LogMessage("DriverVersion Get", version);
				return version;
			}
		}

		public short InterfaceVersion
		{
			get
			{
				tl.LogMessage("InterfaceVersion Get", "2");
				return Convert.ToInt16("2");
			}
		}

		public string Name
		{
			get
			{
				string name = "PerfectStar Focuser";
				tl.LogMessage("Name Get", name);
				return name;
			}
		}

		#region IFocuser Members

		public bool Absolute
		{
			get
			{
				return true;
			}
		}

		public void Halt()
		{
			CheckConnected("Halt");
			tl.LogMessage(driverID, "Halt");
			// The halt byte is sent only while the controller reports motion, so Halt costs one
			// extra GetMotorState exchange.
			if (IsMoving)
				Hardware.UsbCommand(CommandCode.SetMotorState,(byte)MotorState.halt);
		}

		public bool IsMoving
		{
			get
			{
				CheckConnected("IsMoving");
				byte[] data = Hardware.UsbCommand(CommandCode.GetMotorState);
				// data[0] is the echoed command; data[1] is the state byte.
				MotorState state = (MotorState)data[1];
				bool result = (state == MotorState.movingIn ||
					state == MotorState.movingOut ||
					state == MotorState.gotoMove);

				tl.LogMessage("IsMoving",result.ToString());

				return result;
			}
		}

		public bool Link
		{
			get
			{
				return Connected;
			}
			set
			{
				Connected = value;
			}
		}

		public int MaxIncrement
		{
			get {return maxStep;}
		}

		public int MaxStep
		{
			get {return maxStep;}
		}

		public double StepSize
		{
			get {return stepSize;}
		}

		/// <summary>
		/// The target must lie in 0..maxStep inclusive. A lock byte of 0xa5 blocks the move. The
		/// call returns once the gotoMove state is sent; clients poll IsMoving to learn when it
		/// ends.
		/// </summary>
		public void Move( int target)
		{
			CheckConnected("Move");
			CheckRange("Move",maxStep,target,0);
			tl.LogMessage("Move","Target " + target.ToString());
			byte[] rdata = Hardware.UsbCommand(CommandCode.GetMotorLock);
			if (rdata[1] == 0xa5)
			{
				tl.LogIssue("Move","Focuser is locked");
				throw new InvalidOperationException("Move is not allowed when the focuser is locked");
			}
			SetMotorState(target,MotorState.gotoMove);
		}

		public int Position
		{
			get 
			{
				CheckConnected("get Position");
				byte[] hiBytes = Hardware.UsbCommand(CommandCode.GetPositionHi);
				byte[] loBytes = Hardware.UsbCommand(CommandCode.GetPositionLow);
				// Rebuilds a signed 20-bit value. The low nibble of hiBytes[1] is shifted to bits
				// 28-31, then arithmetically back to bits 16-19, carrying its top bit as the sign.
				// For example, nibble 1 with low bytes 0x86 and 0xA0 gives 0x10000 | 0x8600 | 0xA0
				// = 100000; nibble 0xF gives a negative result.
				position = ((hiBytes[1]<<28)>>12) | (loBytes[2]<<8) | (loBytes[1]);
				tl.LogMessage("Get Position",position.ToString());
				return position;
			}
		}

		public bool TempComp
		{
			get
			{
				CheckConnected("Get TempComp");
				byte[] rdata = Hardware.UsbCommand(CommandCode.GetTempCoeffEnable);
				// Any nonzero byte reads as enabled; the setter writes 255 or 0.
				tempCompEnabled = Convert.ToBoolean(rdata[1]);
				tl.LogMessage("TempComp","Get " + tempCompEnabled);
				return tempCompEnabled;
			}
			set
			{
				// The availability flag comes from the Profile, so this check fires before the
				// connection check, even while disconnected.
				if(!TempCompAvailable)
				{
					throw new ASCOM.PropertyNotImplementedException("Temperature Compensation", true);
				}
				CheckConnected("Set TempComp");
				tl.LogMessage("TempComp","Set " + value);
                Hardware.UsbCommand(CommandCode.SetTempCoeffEnable, (byte)(value ? 255 : 0));
			}
		}

		public bool TempCompAvailable
		{
			get
			{
				return tempCompAvailable;
			}
		}

		public double Temperature
		{
			get
			{
				CheckConnected("get Temperature");
				// The hardware is queried at most once every 10 seconds; calls in between return
				// the cached value.
				if (DateTime.Now >= nextTemperatureCheckTime)
				{
					nextTemperatureCheckTime = DateTime.Now + TimeSpan.FromSeconds(10);
					ReadTemperature();
				}
				// ReadTemperature stores -500 when the controller reports no sensor, so this test
				// turns that case into PropertyNotImplementedException.
				if (temperature > -273.0) // if we got a reasonable answer
				{
					tl.LogMessage("Get Temperature", temperature + "");
					return temperature;
				}
				else
				{
					throw new ASCOM.PropertyNotImplementedException("Temperature", false);
				}
			}
		}

		#endregion

		#region Private methods

		// Our ASCOM registration methods
		private static void RegUnregASCOM(bool bRegister)
		{
			// Registers or removes the driverID entry under the Focuser device type; called by the
			// COM register and unregister hooks below.
			using (Profile P = new ASCOM.Utilities.Profile())
			{
				P.DeviceType = "Focuser";

				if (bRegister)
					P.Register(driverID, driverDescription);
				else
					P.Unregister(driverID);
			}
		}

		[ComRegisterFunction]
		public static void RegisterASCOM(Type t)
		{
			RegUnregASCOM(true);
		}

		[ComUnregisterFunction]
		public static void UnregisterASCOM(Type t)
		{
			RegUnregASCOM(false);
		}

		private static void CheckRange(string p, int max, int value, int min)
		{
			// Both bounds are inclusive; note the argument order is name, max, value, min.
			if(value<min || value > max)
				throw new InvalidValueException(p,value.ToString(),string.Format("{0} to {1}", min, max));
		}

		private void CheckConnected(string message)
		{
			if (!Hardware.Connected)
			{
				throw new ASCOM.NotConnectedException(message);
			}
		}

		/// <summary>
		/// Missing entries take the defaults given; InvariantCulture keeps "0.2" parsing the same
		/// in every locale, and a malformed stored value makes Convert throw.
		/// </summary>
		internal void ReadProfile()
		{
			using (Profile driverProfile = new Profile() { DeviceType = "Focuser" })
			{
				traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, "TraceLevel", string.Empty, "False"), System.Globalization.CultureInfo.InvariantCulture);
				stepSize = Convert.ToDouble(driverProfile.GetValue(driverID, "StepSize", string.Empty, "1.0"), System.Globalization.CultureInfo.InvariantCulture);
				maxStep = Convert.ToInt32(driverProfile.GetValue(driverID, "MaxPosition", string.Empty, "100000"), System.Globalization.CultureInfo.InvariantCulture);
				backlash = Convert.ToInt32(driverProfile.GetValue(driverID, "Backlash", string.Empty, "1"), System.Globalization.CultureInfo.InvariantCulture);
				stepperPeriod = Convert.ToInt32(driverProfile.GetValue(driverID, "StepPeriod", string.Empty, "40"), System.Globalization.CultureInfo.InvariantCulture);
				tempCompAvailable = Convert.ToBoolean(driverProfile.GetValue(driverID, "TempCompAvailable", string.Empty, "False"), System.Globalization.CultureInfo.InvariantCulture);
				temperatureCoefficient = Convert.ToDouble(driverProfile.GetValue(driverID, "TemperatureCoefficient", string.Empty, "10"), System.Globalization.CultureInfo.InvariantCulture);
				temperatureHysteresis = Convert.ToDouble(driverProfile.GetValue(driverID, "TemperatureHysteresis", string.Empty, "0.2"), System.Globalization.CultureInfo.InvariantCulture); ;
                motorPolarity = Convert.ToBoolean(driverProfile.GetValue(driverID, "MotorPolarity", string.Empty, "False"), System.Globalization.CultureInfo.InvariantCulture);
                motorOffOnIdle = Convert.ToBoolean(driverProfile.GetValue(driverID, "MotorOffOnIdle", string.Empty, "False"), System.Globalization.CultureInfo.InvariantCulture);
			}
		}

		internal void WriteProfile()
		{
			using (Profile driverProfile = new Profile() { DeviceType = "Focuser" })
			{
				driverProfile.WriteValue(driverID, "TraceLevel", traceState.ToString(System.Globalization.CultureInfo.InvariantCulture));
				driverProfile.WriteValue(driverID, "StepSize", stepSize.ToString(System.Globalization.CultureInfo.InvariantCulture));
				driverProfile.WriteValue(driverID, "MaxPosition", maxStep.ToString(System.Globalization.CultureInfo.InvariantCulture));
				driverProfile.WriteValue(driverID, "Backlash", backlash.ToString(System.Globalization.CultureInfo.InvariantCulture));
				driverProfile.WriteValue(driverID, "StepPeriod", stepperPeriod.ToString(System.Globalization.CultureInfo.InvariantCulture));
				driverProfile.WriteValue(driverID, "TempCompAvailable", tempCompAvailable.ToString(System.Globalization.CultureInfo.InvariantCulture));
				driverProfile.WriteValue(driverID, "TemperatureCoefficient", temperatureCoefficient.ToString(System.Globalization.CultureInfo.InvariantCulture));
				driverProfile.WriteValue(driverID, "TemperatureHysteresis", temperatureHysteresis.ToString(System.Globalization.CultureInfo.InvariantCulture));
				driverProfile.WriteValue(driverID, "MotorPolarity", motorPolarity.ToString(System.Globalization.CultureInfo.InvariantCulture));
				driverProfile.WriteValue(driverID, "MotorOffOnIdle", motorOffOnIdle.ToString(System.Globalization.CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Splits value into three bytes; only bits 0-19 are sent, so values up to 1048575 fit. For
		/// example, 100000 = 0x186A0 sends 0x01 with SetPositionHi, then 0xA0 and 0x86 with
		/// SetPositionLow. The state byte is sent last, after both position registers hold the new
		/// value.
		/// </summary>
		private void SetMotorState(int value, MotorState state)
		{
			CheckConnected("SetMotorState");
			tl.LogMessage("SetMotorState", string.Format("value {0}, state {1}",value,state));
			byte hi1 = (byte)((value)>>16 & 0x0f);
			byte hi = (byte)((value)>>8 & 0xff);
			byte lo = (byte)((value) & 0xff);
			Hardware.UsbCommand(CommandCode.SetPositionHi, hi1);
			Hardware.UsbCommand(CommandCode.SetPositionLow, lo, hi);
			Hardware.UsbCommand(CommandCode.SetMotorState,(byte)state);
		}

		private void WriteUsbProperties()
		{
			if (!Hardware.Connected) return;	// cant write if not connected

			// The cast keeps only the low 8 bits, so periods above 255 wrap.
			Hardware.UsbCommand(CommandCode.SetStepPeriod, (byte)stepperPeriod);
			// Sends magnitude and direction separately; a backlash of -5 becomes bytes 5 and 1,
			// and +5 becomes 5 and 0.
			Hardware.UsbCommand(CommandCode.SetBacklash, (byte)Math.Abs(backlash), (byte)(backlash>=0?0:1));
			// 8.8 fixed point: the default 10 becomes 2560 = 0x0A00, sent low byte 0x00 then high
			// byte 0x0A.
			short cTC = (short)(temperatureCoefficient * 256.0);
			Hardware.UsbCommand(CommandCode.SetTempCoeff, (byte)(cTC & 0xff), (byte)(cTC >> 8));
			// Sent in tenths; the default 0.2 becomes 2.
			Hardware.UsbCommand(CommandCode.SetTempHysteresis, (byte)(temperatureHysteresis * 10.0));
			Hardware.UsbCommand(CommandCode.SetMotorPolarity, (byte)(motorPolarity?0xff:0));
            Hardware.UsbCommand(CommandCode.SetMotorOffOnIdle, (byte)(motorOffOnIdle?0xff:0));
            SetMotorState(maxStep, MotorState.setMaxStep);
			if (setPosition)
			{
				SetMotorState(position, MotorState.setPosition);
			}
		}

		private void ReadUsbProperties()
		{
			if (!Hardware.Connected) return;	// cant read if not connected

			// This read does not move nextTemperatureCheckTime, so the first Temperature get after
			// connecting still queries the hardware.
			ReadTemperature();

			byte[] rdata = null;

			rdata = Hardware.UsbCommand(CommandCode.GetTempCoeffEnable);
			tempCompEnabled = Convert.ToBoolean(rdata[1]);
		}

		private void SaveUsbProperties()
		{
			if (Hardware.Connected)
			{
				byte[] rdata = Hardware.UsbCommand(CommandCode.GetMotorLock);
				// Asks the controller to store its position only when the lock byte is not 0xa5.
				if (rdata[1] !=0xa5)
				{
					Hardware.UsbCommand(CommandCode.SaveCurrentPosition, 0xa5);
				}
			}
		}

		private void ReadTemperature()
		{
			byte[] rdata = Hardware.UsbCommand(CommandCode.GetTemperature);
			// A high byte of 0x80 means no reading. Otherwise the two bytes form a signed 8.8
			// value: 0x14,0x80 gives 5248/256 = 20.5, and 0xFE,0x00 gives -2.0.
			if (rdata[2] != 0x80)	// not temp not available code
			{
				short stemp = (short)((rdata[2] << 8) + rdata[1]);
				temperature = stemp / 256.0;
			}
			else
			{
				temperature = -500.0;
			}
			tl.LogMessage("ReadTemperature", string.Format("tempCompAvailable {0}, temperature {1}",tempCompAvailable, temperature));
		}
		#endregion

	}
}
