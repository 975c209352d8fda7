using System;
using System.Collections;
using System.Runtime.InteropServices; // Required to support COM objects
using System.Reflection;
using System.Globalization;
using System.Text;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

namespace ASCOM.Dorvitra
{
	/// <summary>
	/// ASCOM IRotator Driver for DorvitraDRO.
	/// </summary>
	[Guid("D61EA3F8-C14F-4184-AC0D-34C161A842E1")]
	[ClassInterface(ClassInterfaceType.None)]
	[ServedClassName("Second Dorvitra DRO Rotator driver")]
	[ProgId("ASCOM.ZenvoNix.Rotator")]
	public class Rotator : ReferenceCountedObjectBase, IRotatorV2 {
		/// <summary>
		/// ASCOM DeviceID (COM ProgID) for this driver.
		/// The DeviceID is used by ASCOM applications to load the driver at runtime.
		/// </summary>
		internal static string driverID;

		/// <summary>
		/// Driver description that displays in the ASCOM Chooser.
		/// </summary>
		private static string driverDescription;

		/// <summary>
		/// Private variable to hold trace state
		/// </summary>
		///
		internal static bool traceState;
		private string selectedKey;

		/// <summary>
		/// Motor that drives the rotator
		/// </summary>
		private DorvitraMotor motor;

		private float rotatorPosition = 0.0f;

		//
		// PUBLIC COM INTERFACE IRotatorV2 IMPLEMENTATION
		//

		#region Constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="Rotator"/> class.
		/// Must be public for COM registration.
		/// </summary>
		public Rotator() {
			// driverID and driverDescription are static, so every instance overwrites them with
			// the same values. ReadProfile needs driverID, so this line has to run before it.
			driverID = Marshal.GenerateProgIdForType(this.GetType());
			ServedClassNameAttribute attr =
			   Attribute.GetCustomAttribute(
				  this.GetType(), typeof(ServedClassNameAttribute)) as ServedClassNameAttribute;
			driverDescription = attr.DisplayName;

			// The profile is read before tracing is configured so the stored trace flag can take
			// effect for the initialisation message.
			ReadProfile();

			// Tracing is only ever switched on here. A stored false leaves the shared logger's
			// current state unchanged, because the logger is shared by all instances.
			if (traceState) {
				SharedResources.tl.Enabled = traceState;
			}
			SharedResources.tl.LogMessage("Rotator", "Initialisation, version: " +
				Assembly.GetExecutingAssembly().GetName().Version.ToString());
		}

		#endregion

		//
		// PUBLIC COM INTERFACE IRotator IMPLEMENTATION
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
			// Warn the user when already connected.
			if (IsConnected) {
				MessageBox.Show("Already connected, just press OK");
			}
			// The dialog receives the current key so it can preselect it. Settings are written to
			// the profile only when the user confirms with OK.
			using(SetupDialogForm F = new SetupDialogForm(driverID, this.selectedKey)) {
				F.TraceState = traceState;
				var result = F.ShowDialog();
				if (result == DialogResult.OK) {
					traceState = F.TraceState; // Update the state variable with the results of the form
					this.selectedKey = F.SelectedKey;
					WriteProfile();
					if (motor != null && !motor.Connected) {
						motor.Dispose();
						motor = null;
					}
				}
			}
		}

		/// <summary>
		/// Returns the list of custom action names supported by this driver.
		/// </summary>
		public ArrayList SupportedActions {
			get {
				SharedResources.tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
				return new ArrayList();
			}
		}

		/// <summary>
		/// Invokes the specified device-specific custom action.
		/// </summary>
		/// <param name="actionName">A well known name agreed by interface convention.</param>
		/// <param name="actionParameters">Describes the requested action.</param>
		/// <returns></returns>
		public string Action(string actionName, string actionParameters)
		{
			throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
		}

		/// <summary>
		/// Transmits an arbitrary string to the device and does not wait for a response.
		/// Optionally, protocol framing characters may be added to the string before transmission.
		/// </summary>
		/// <param name="command">The literal command string to be transmitted.</param>
		/// <param name="raw">
		/// if set to <c>true</c> the string is transmitted 'as-is'.
		/// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
		/// </param>
		public void CommandBlind(string command, bool raw)
		{
			throw new MethodNotImplementedException("CommandBlind");
		}

		/// <summary>
		/// Transmits an arbitrary string to the device and waits for a boolean response.
		/// Optionally, protocol framing characters may be added to the string before transmission.
		/// </summary>
		/// <param name="command">The literal command string to be transmitted.</param>
		/// <param name="raw">
		/// if set to <c>true</c> the string is transmitted 'as-is'.
		/// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
		/// </param>
		/// <returns>
		/// Returns the interpreted boolean response received from the device.
		/// </returns>
		public bool CommandBool(string command, bool raw)
		{
			throw new MethodNotImplementedException("CommandBool");
		}

		/// <summary>
		/// Transmits an arbitrary string to the device and waits for a string response.
		/// Optionally, protocol framing characters may be added to the string before transmission.
		/// </summary>
		/// <param name="command">The literal command string to be transmitted.</param>
		/// <param name="raw">
		/// if set to <c>true</c> the string is transmitted 'as-is'.
		/// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
		/// </param>
		/// <returns>
		/// Returns the string response received from the device.
		/// </returns>
		public string CommandString(string command, bool raw)
		{
			throw new MethodNotImplementedException("CommandString");
		}

		/// <summary>
		/// Disconnects from the device if still connected.
		/// </summary>
		public void Dispose()
		{
			// Dispose goes through the Connected setter so the motor is disposed and released in
			// the same way as an explicit disconnect.
			if (IsConnected)
				this.Connected = false;
			SharedResources.tl.LogMessage("Dispose", "Dispose");
		}

		/// <summary>
		/// Returns true if the communications channel to the device is connected, false otherwise.
		/// Set True to connect the Communications channel, False to close the channel.
		/// </summary>
		public bool Connected {
			get {
				bool b = IsConnected;
				SharedResources.tl.LogMessage("Connected Get", b.ToString());
				return b;
			}
			set {
				SharedResources.tl.LogMessage("Connected Set", value.ToString());

				// When already connected and the requested state matches the motor's, the call is
				// a no-op. Otherwise a true request while connected falls through and sets
				// motor.Connected again.
				if (IsConnected && (value == motor.Connected))
					return;

				if (value) {
					// Connecting requires a device key saved through the setup dialog. Without
					// one, ReadProfile leaves selectedKey empty or null.
					if (string.IsNullOrEmpty(selectedKey))
						throw new DriverException("no DorviTra device has been selected, use the setup dialog to select one");
					// The motor is built lazily with the saved key and kept across a failed
					// connect. A disconnect, or a key saved in the setup dialog while not
					// connected, disposes it and sets it to null, so the next connect uses a
					// fresh selectedKey.
					if (motor == null)
						motor = new DorvitraMotor(driverID, selectedKey);
					motor.Connected = true;
				}
				else {
					if (motor != null) {
						motor.Connected = false;
						motor.Dispose();
						motor = null;
					}
				}
			}
		}

		/// <summary>
		/// Returns a description of the device, such as manufacturer and modelnumber. Any ASCII characters may be used.
		/// </summary>
		public string Description {
			get {
				string s = String.Format("{0}: {1}", driverDescription, this.Name);
				SharedResources.tl.LogMessage("Description", s);
				return s;
			}
		}

		/// <summary>
		/// Descriptive and version information about this ASCOM driver.
		/// </summary>
		public string DriverInfo {
			get {
				StringBuilder info = new StringBuilder();

				info.AppendFormat("ASCOM {0}, version {1}", this.Name, Assembly.GetExecutingAssembly().GetName().Version.ToString());

				// The description is included only when connected. Description calls Name, which
				// reads motor.Name, so it needs a live motor.
				if (IsConnected) {
					info.AppendLine();
					info.AppendFormat("Description {0}", this.Description);
				}

				SharedResources.tl.LogMessage("DriverInfo Get", info.ToString());
				return info.ToString();
			}
		}

		/// <summary>
		/// A string containing only the major and minor version of the driver formatted as 'm.n'.
		/// </summary>
		public string DriverVersion {
			get {
				Version v = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
				string s = v.ToString(2);
				SharedResources.tl.LogMessage("DriverVersion Get", s);
				return s;
			}
		}

		/// <summary>
		/// The interface version number that this device supports.
		/// </summary>
		public short InterfaceVersion {
			get {
				SharedResources.tl.LogMessage("InterfaceVersion Get", "2");
				return Convert.ToInt16("2");
			}
		}

		/// <summary>
		/// The short name of the driver, for display purposes
		/// </summary>
		public string Name {
			get {
				string S = "DorviTra Rotator ";
				// The motor name is added only while connected, because motor is null otherwise.
				if (IsConnected)
					S += motor.Name;
				SharedResources.tl.LogMessage("Name Get", S);
				return S;
			}
		}

		#endregion

		#region IRotatorV2 Members


		/// <summary>
		/// Returns True if this device is capable of "reversing" its direction.
		/// </summary>
		/// <remarks>
		/// Some of the rotation implementations utilized in the past will require that the rotator be
		/// returned to its "home" position before "reversing" it's physical direction, and then the
		/// rotation of the field vector would need to be continued in the same direction it was
		/// originally going.  This has implications for wrapping rotations past 360-degrees since the
		/// optomechanical reversions will generally reset the rotation position back to 0 degrees.
		/// </remarks>
		public bool CanReverse {
			get {
				SharedResources.tl.LogMessage("CanReverse Get", true.ToString());
				return true;
			}
		}

		/// <summary>
		/// Immediately stops any rotator motion.
		/// </summary>
		/// <exception cref="MethodNotImplementedException">
		/// If the rotator is not capable of performing this function, it will throw a MethodNotImplementedException.
		/// </exception>
		public void Halt() {
			SharedResources.tl.LogMessage("Halt", "");
			CheckConnected("Halt");
			motor.Halt();
		}

		/// <summary>
		/// True if the rotator is currently in motion, either as a result of a Move or MoveAbsolute method call, or due to device movement.
		/// </summary>
		public bool IsMoving {
			get {
				CheckConnected("IsMoving");
				bool b = motor.IsMoving;
				SharedResources.tl.LogMessage("IsMoving Get", b.ToString());
				return b;
			}
		}

		/// <summary>
		/// Causes the rotator to move Position degrees relative to the current Position value.
		/// </summary>
		/// <param name="Position"></param>
		/// <exception cref="InvalidValueException">
		/// If a rotation outside the +-360 degree range is passed, an InvalidValue exception will be thrown.
		/// While most rotators have a physical mechanism that prevents a full 360-degree motion, some setups
		/// will permit a wraparound motion past the 360-degree point.  No rotators should permit a move beyond +-360 degrees (539.999).
		/// </exception>
		/// <remarks>
		/// Using the Move() method, rotators using rotational stages that permit complete motions (limited
		/// only by the aperture of the stage), should permit the rotation to continue past the +-360.0-degree
		/// limit, but set the Position property to always remain between 0 and 359.9999.  For example,
		/// starting from 0 degrees, if you apply a Move(720) method call, the rotator should turn two full
		/// circles in a positive direction, and the Position property will continue to report 0 at the end
		/// of the move.  Re-issuing the Move(720) command again will return the same position.
		/// </remarks>
		public void Move(float Position) {
			SharedResources.tl.LogMessage("Move", Position.ToString());
			CheckConnected("Move");
			// The relative move is folded with %, which keeps the sign of the left operand in C#.
			// A negative result such as -30 is therefore shifted up by 360 to stay in [0, 360).
			rotatorPosition = (Position + this.Position) % 360;
			if (rotatorPosition < 0) rotatorPosition += 360;
			MoveToTarget();
		}

		/// <summary>
		/// Causes the rotator to move the absolute position of Position degrees.
		/// </summary>
		/// <param name="Position">A valid double precision rotation angle in degrees.</param>
		/// <exception cref="InvalidValueException">
		/// If a rotation outside the permissible 0 to 360 degree range is passed, an InvalidValueException is thrown.
		/// According to the Cartesian system, the rotation angles will always fall between 0.0 and 360.0.
		/// </exception>
		/// <remarks>
		/// Using the MoveAbsolute() method, rotators should always rotate the rotating field through the lesser arc
		/// to the new position.  For example, fr a rotator starting at 0 degrees, a MoveAbsolute(270) should result
		/// in the rotator physically turning 90 degrees counterclockwise rather than 270 degrees clockwise.
		/// </remarks>
		public void MoveAbsolute(float Position) {
			CheckConnected("MoveAbsolute");
			SharedResources.tl.LogMessage("MoveAbsolute", Position.ToString());
			// 360 is accepted as well as 0. In AngleToSteps it falls into the above-200 branch and
			// gives step 32767, the same step as 0.
			if ((Position < 0) || (Position > 360.0)) {
				throw new InvalidValueException("MoveAbsolute", Position.ToString(), "0 to 360");
			}
			// The target is stored before the move is commanded, so TargetPosition reflects the
			// request even if motor.Move throws.
			rotatorPosition = Position;
			MoveToTarget();
		}

		private void MoveToTarget()
		{
			int curentSteps = motor.Position;
			// The current motor position is passed in so the 160 to 200 degree band can choose the
			// shorter way from where the motor actually is.
			int targetSteps = AngleToSteps(rotatorPosition, curentSteps);
			SharedResources.tl.LogMessage("MoveToTarget", String.Format("target {0}, steps {1}", rotatorPosition, targetSteps));
			motor.Move(targetSteps);
		}

		/// <summary>
		/// Returns the rotator's current position angle, in degrees.
		/// </summary>
		/// <exception cref="PropertyNotImplementedException">
		/// If the rotator is not capable of returning its current physical angle, the Position property will throw a PropertyNotImplementedException.
		/// </exception>
		public float Position {
			get {
				CheckConnected("Position");
				double mechanicalAngle = StepsToAngle(motor.Position);
				SharedResources.tl.LogMessage("Position Get", mechanicalAngle.ToString());
				// StepsToAngle already folds into [0, 360), so these checks only matter if that
				// range changes.
				if ((mechanicalAngle < 0)) mechanicalAngle += 360;
				if ((mechanicalAngle >= 360)) mechanicalAngle -= 360;
				return (float)mechanicalAngle;
			}
		}

		/// <summary>
		/// True if the rotator is to move in the opposite direction as it develops.
		/// </summary>
		/// <exception cref="PropertyNotImplementedException">
		/// If the rotator is not capable of reversing its rotation, the Reverse property will throw a PropertyNotImplementedException.
		/// </exception>
		/// <exception cref="InvalidValueException">
		/// If the user sets Reverse to false, and the optomechanical configuration does not permit resetting without
		/// physically altering the rotator's orientation, an InvalidValueException is thrown.
		/// </exception>
		public bool Reverse {
			get {
				CheckConnected("Reverse");
				// Reverse is stored on the motor rather than in this driver, so it only exists
				// while connected and is applied on the next AngleToSteps or StepsToAngle call.
				SharedResources.tl.LogMessage("Reverse Get", motor.Reverse.ToString());
				return motor.Reverse;
			}
			set {
				CheckConnected("Reverse");
				SharedResources.tl.LogMessage("Reverse Set", value.ToString());
				motor.Reverse = value;
			}
		}

		/// <summary>
		/// The minimum possible rotation step size that can be passed to Move(), in degrees.
		/// </summary>
		/// <exception cref="PropertyNotImplementedException">
		/// If the rotator has no capability to provide a StepSize, the StepSize property will throw PropertyNotImplementedException.
		/// </exception>
		public float StepSize {
			get {
				CheckConnected("StepSize");
				// StepSize comes from the motor in degrees per step. AngleToSteps and StepsToAngle
				// divide and multiply by it, so a zero value would make the conversions
				// meaningless.
				double stepSize = motor.StepSize;  // degrees per step
				SharedResources.tl.LogMessage("StepSize Get", stepSize.ToString());
				return (float)stepSize;
			}
		}

		/// <summary>
		/// The destination position angle for Move() and MoveAbsolute().
		/// </summary>
		public float TargetPosition {
			// This returns the last requested angle with no connection check. Before any move it
			// is 0.
			get {
				SharedResources.tl.LogMessage("TargetPosition Get", rotatorPosition.ToString());
				return rotatorPosition;
			}
		}

		#endregion

		#region private properties and methods
		/// <summary>
		/// Maps a target angle in degrees to an absolute motor step count, where step 32767 is
		/// angle 0. Angles below 160 are reached going up from the zero point and angles above 200
		/// going down through negative offsets, so the motor never travels more than about 200
		/// degrees from zero. Example with a step size of 0.1 degrees: 90 gives 900 + 32767 =
		/// 33667, and 270 gives -900 + 32767 = 31867.
		/// </summary>
		private int AngleToSteps(double angle, int currentSteps)
		{
			// In reverse mode the angle is mirrored before conversion, so 90 becomes 270.
			// StepsToAngle applies the same mirror, which keeps the two conversions inverse to
			// each other.
			if (motor.Reverse) {
				angle = 360 - angle;
			}
			// optimize rotation
			if (angle < 160) {
				return (int)Math.Round(angle / motor.StepSize) + 32767;
			}
			else if (angle > 200) {
				return (int)Math.Round((angle - 360) / motor.StepSize) + 32767;
			}
			else {
				int ccw = (int)Math.Round(angle / motor.StepSize) + 32767;
				int cw = (int)Math.Round((angle - 360) / motor.StepSize) + 32767;
				// Between 160 and 200 degrees both representations are in range, so the one nearer
				// the current step count is chosen. A tie picks cw.
				return (ccw - currentSteps) < (currentSteps - cw) ? ccw : cw;
			}
		}

		/// <summary>
		/// This is the inverse of AngleToSteps. The result is folded into [0, 360) once on each
		/// side, so it only holds for offsets within one turn of the zero step.
		/// </summary>
		private double StepsToAngle(int steps)
		{
			// Example with a step size of 0.1: 31867 steps gives -200 * 0.1 = -20, which the fold
			// below turns into 340.
			double v = ((double)steps - 32767) * motor.StepSize;
			if (motor.Reverse) {
				v = 360 - v;
			}
			if (v < 0) {
				v += 360;
			}
			if (v >= 360) {
				v -= 360;
			}
			return v;
		}

		/// <summary>
		/// Returns true if there is a valid connection to the driver hardware
		/// </summary>
		private bool IsConnected {
			get {
				return ((motor != null) && motor.Connected);
			}
		}

		/// <summary>
		/// Use this function to throw an exception if we aren't connected to the hardware
		/// </summary>
		/// <param name="message"></param>
		private void CheckConnected(string message)
		{
			if (!IsConnected) {
				throw new ASCOM.NotConnectedException(message);
			}
		}

		/// <summary>
		/// Read the device configuration from the ASCOM Profile store
		/// </summary>
		internal void ReadProfile()
		{
			using(Profile driverProfile = new Profile() { DeviceType = "Rotator" }) {
				// A missing Trace Level entry defaults to "False". Parsing uses the invariant
				// culture to match the way WriteProfile formats the value.
				traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, "Trace Level", string.Empty, bool.FalseString), CultureInfo.InvariantCulture);
				// With no stored key this yields an empty value, which the Connected setter
				// rejects.
				selectedKey = driverProfile.GetValue(driverID, "SelectedKey");
			}
		}

		/// <summary>
		/// Write the device configuration to the  ASCOM  Profile store
		/// </summary>
		internal void WriteProfile()
		{
			using (Profile driverProfile = new Profile() { DeviceType = "Rotator" }) {
				driverProfile.WriteValue(driverID, "Trace Level", traceState.ToString(CultureInfo.InvariantCulture));
				// The key is written exactly as chosen in the dialog and may be empty, in which
				// case the next connect fails until another key is selected.
				driverProfile.WriteValue(driverID, "SelectedKey", selectedKey);
			}
		}

		#endregion
	}
}
