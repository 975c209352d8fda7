/*
 * COM-visible ASCOM rotator and telescope classes that forward nearly every call to driver objects
 * held in SharedResources, plus the rate objects a telescope client enumerates. Rotator2 works
 * against SharedResources.Core2, while Rotator and Telescope both work against Core1, so those two
 * share one core. Each instance takes a client id at construction and uses it with SharedResources
 * to connect, disconnect and report its own connected state, and its finalizer disconnects that
 * id. Rotator moves go through the core's MoveRotator and restart a TransactionTimeoutLock, so
 * IsMoving reads true for up to 3000 ms after a command, even before the core reports motion.
 */
namespace ASCOM.AltAzDS
{
	using System;
	using System.Collections;
	using System.Runtime.InteropServices;
	using System.Threading;
	using System.Diagnostics;
	using ASCOM.DeviceInterface;

	/// <summary>
	/// COM entry point for the second rotator: its Guid and ProgId give it its own registration,
	/// and every forwarded call goes to SharedResources.Core2 rather than Core1.
	/// </summary>
	[Guid("C425868A-022F-4985-90F1-21801640022E")]
	[ServedClassName("Optec Alt-Az Server 2")]
	[ProgId("ASCOM.AltAzDS2.Rotator")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComVisible(true)]
	public class Rotator2 : ReferenceCountedObjectBase, ASCOM.DeviceInterface.IRotatorV2
	{
		/// <summary>
		/// Evaluated once per instance, as a field initializer that runs before the constructor
		/// body, so it records whether Core2 held a rotator when this object was created. Dispose
		/// sets it to false and nothing here sets it back, so a disposed instance rejects guarded
		/// calls from then on.
		/// </summary>
		private bool realDriverExists = SharedResources.Core2.Rotator != null;
		/// <summary>
		/// Fixed in the constructor and passed as the key for every SharedResources connect,
		/// disconnect and connected-state call made by this instance.
		/// </summary>
		private readonly string uniqueDriverID;

		/// <summary>
		/// Guard called at the top of most members; it throws DriverException instead of letting a
		/// call go on when Core2 had no rotator at construction or this instance was disposed.
		/// </summary>
		private void CheckRealDriverExists()
		{
			if (!realDriverExists) throw new DriverException("The real rotator driver does not exist: the Profile of ASCOM.AltAzDS2.Rotator names no \"Rotator ProgId\"");
		}

		/// <summary>
		/// Tracks whether the rotator is moving without the need for an explicit "move"
		/// from the system. ASCOM spec requires that the
		/// rotator should be asserted as "moving" as soon as it is commanded to move, so
		/// this lock works around that limitation.
		/// </summary>

		private readonly TransactionTimeoutLock IsMovingLock = new TransactionTimeoutLock(3000);

		/// <summary>
		/// Initializes a new instance of the <see cref="Rotator2"/> class.
		/// Must be public for COM registration.
		/// </summary>
		public Rotator2()
		{
			// Marshal.GenerateProgIdForType returns this class's ProgId attribute,
			// ASCOM.AltAzDS2.Rotator, and SharedResources turns it into the client id used by
			// Connected and the finalizer.
			uniqueDriverID = SharedResources.GetUniqueDriverIdRotator(Marshal.GenerateProgIdForType(this.GetType()));
			Optec.EventLogger.LogInfo("Creating rotator object");

			new Utilities.Profile().DeviceType = "Rotator";
		}

		/// <summary>
		/// Finalizes an instance of the class. 
		/// Disconnects this client from the rotator.
		/// </summary>
		~Rotator2()
		{
			// Runs on the garbage collector's finalizer thread, so DisconnectClientRotator is
			// still called for this client id on Core2 when a client drops the object without
			// setting Connected to false.
			SharedResources.DisconnectClientRotator(SharedResources.Core2, uniqueDriverID);
		}

		/// <summary>
		/// Invokes the underlying driver's SetupDialog method
		/// </summary>
		public void SetupDialog()
		{
			SharedResources.Core2.Rotator.SetupDialog();
		}

		/// <summary>
		/// Passes a command to the underlying driver's Action method.
		/// </summary>
		/// <param name="actionName">New string to send to the action method of the driver.</param>
		/// <param name="actionParameters">New string containing additional parameters for the action method.</param>
		/// <returns></returns>
		public string Action(string actionName, string actionParameters)
		{
			CheckRealDriverExists();
			// Action and the Command methods below pass their arguments through unchanged, and any
			// exception from the underlying rotator reaches the COM client as thrown.
			return SharedResources.Core2.Rotator.Action(actionName, actionParameters);
		}
		public void CommandBlind(string command, bool raw)
		{
			CheckRealDriverExists();
			SharedResources.Core2.Rotator.CommandBlind(command, raw);
		}

		public bool CommandBool(string command, bool raw)
		{
			CheckRealDriverExists();
			return SharedResources.Core2.Rotator.CommandBool(command, raw);
		}

		public string CommandString(string command, bool raw)
		{
			CheckRealDriverExists();
			return SharedResources.Core2.Rotator.CommandString(command, raw);
		}

		/// <summary>
		/// Clearing the flag before calling the underlying Dispose means this object refuses
		/// further guarded calls even if that Dispose throws; the catch only rethrows the same
		/// exception.
		/// </summary>
		public void Dispose()
		{
			try
			{
				Optec.EventLogger.LogInfo("Disposing of rotator driver. Setting Rotator realDriverExists to false");
				realDriverExists = false;
				SharedResources.Core2.Rotator.Dispose();
			}
			catch { throw; }
		}

		public void Halt()
		{
			CheckRealDriverExists();
			SharedResources.Core2.Rotator.Halt();

			// Ends the IsMoving window right after the halt, so the next IsMoving read defers
			// straight to Core2 instead of reporting true for the rest of the 3000 ms.
			IsMovingLock.Complete = true;
		}

		/// <summary>
		/// Relative move: the offset is added to the current Position before the core is given an
		/// absolute target. For example, with Position at 90, Move(30) passes 120 to MoveRotator;
		/// the sum is passed as is.
		/// </summary>
		public void Move(float position)
		{
			CheckRealDriverExists();
			SharedResources.Core2.MoveRotator(position + this.Position);
			// The lock is reset only after MoveRotator returns, so a move that throws leaves
			// IsMoving to the core, while an accepted move makes IsMoving read true for the next
			// 3000 ms.
			IsMovingLock.Reset();
		}

		/// <summary>
		/// Same as Move, but the target goes straight through: MoveAbsolute(120) asks the core for
		/// 120 whatever the current Position is.
		/// </summary>
		public void MoveAbsolute(float position)
		{
			CheckRealDriverExists();
			SharedResources.Core2.MoveRotator(position);
			IsMovingLock.Reset();
		}

		public bool Connected
		{
			get
			{
				CheckRealDriverExists();
				// Answers for this client's id as SharedResources reports it on Core2, rather than
				// reading a value from the rotator itself.
				return SharedResources.IsRotatorClientConnected(SharedResources.Core2, uniqueDriverID);
			}
			set
			{
				Optec.EventLogger.LogInfo("Setting Rotator Driver Connected state to " + value.ToString());
				this.CheckRealDriverExists();
				this.CheckRealDriverExists();
				// True connects this client id and returns early; false falls through to the
				// disconnect call. The guard runs first, so a disposed instance can neither
				// connect nor disconnect through this property.
				if (value)
				{
					SharedResources.ConnectClientRotator(SharedResources.Core2, uniqueDriverID);
					return;
				}
				SharedResources.DisconnectClientRotator(SharedResources.Core2, uniqueDriverID);
			}
		}

		public string Description
		{
			get
			{
				CheckRealDriverExists();
				return SharedResources.Core2.Rotator.Description;
			}
		}

		public string DriverInfo
		{
			get
			{
				CheckRealDriverExists();
				return SharedResources.Core2.Rotator.DriverInfo;
			}
		}

		public string DriverVersion
		{
			get
			{
				CheckRealDriverExists();
				return SharedResources.Core2.Rotator.DriverVersion;
			}
		}

		public short InterfaceVersion
		{
			get
			{
				CheckRealDriverExists();
				// Fixed at 2, the version of the IRotatorV2 interface this class implements,
				// rather than the underlying driver's value; the guard still runs first, so a
				// disposed instance throws here too.
				return 2;
			}
		}

		public string Name
		{
			get
			{
				CheckRealDriverExists();
				return SharedResources.Core2.Rotator.Name;
			}
		}

		public ArrayList SupportedActions
		{
			get
			{
				CheckRealDriverExists();
				return SharedResources.Core2.Rotator.SupportedActions;
			}
		}

        public bool CanReverse
		{
			get
			{
				CheckRealDriverExists();
				return SharedResources.Core2.Rotator.CanReverse;
			}
		}

		/// <summary>
		/// While the lock's window is open after Move or MoveAbsolute, this reads true whatever the
		/// core says. Once Complete turns true, through Halt or the timeout, the core's IsMoving
		/// decides.
		/// </summary>
		public bool IsMoving
		{
			get
			{
				CheckRealDriverExists();

				// we have not yet completed the required timeout for rotator movement to begin
				if (this.IsMovingLock.Complete == false)
					return true;

				// Example: after MoveAbsolute at time 0, reads at 500 ms and at exactly 3000 ms
				// return true without asking the core, because the timeout comparison is strict. A
				// read at 3001 ms returns Core2.IsMoving.
				return SharedResources.Core2.IsMoving;
			}
		}

		public float Position
		{
			get
			{
				CheckRealDriverExists();
				// Reads the core's CorrectedPosition rather than the underlying rotator's
				// Position; Move adds its offset to this same value, so relative moves start from
				// what clients are shown.
				return SharedResources.Core2.CorrectedPosition;
			}
		}

		public bool Reverse
		{
			get
			{
				CheckRealDriverExists();
				// Reverse and the remaining properties read or write the rotator held on Core2
				// directly, not a core-level value.
				return SharedResources.Core2.Rotator.Reverse;
			}
			set
			{
				CheckRealDriverExists();
				SharedResources.Core2.Rotator.Reverse = value;
			}
		}

		public float StepSize
		{
			get
			{
				CheckRealDriverExists();
				return SharedResources.Core2.Rotator.StepSize;
			}
		}

		public float TargetPosition
		{
			get
			{
				CheckRealDriverExists();
				// The value comes from the underlying rotator, not from the position this class
				// last passed to MoveRotator.
				return SharedResources.Core2.Rotator.TargetPosition;
			}
		}
	}
	/// <summary>
	/// COM entry point for the first rotator. It matches Rotator2 member for member, except that it
	/// forwards to SharedResources.Core1, the same core the Telescope class uses.
	/// </summary>
	[Guid("cdef66c0-4cef-407c-9ff0-a867a7b6dc2d")]
	[ServedClassName("Optec Alt-Az Server")]
	[ProgId("ASCOM.AltAzDS.Rotator")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComVisible(true)]
	public class Rotator : ReferenceCountedObjectBase, ASCOM.DeviceInterface.IRotatorV2
	{
		/// <summary>
		/// Checked once per instance against Core1 at construction and cleared by Dispose, as in
		/// Rotator2.
		/// </summary>
		private bool realDriverExists = SharedResources.Core1.Rotator != null;
		private readonly string uniqueDriverID;

		private void CheckRealDriverExists()
		{
			if (!realDriverExists) throw new DriverException("The real rotator driver does not exist: the Profile of ASCOM.AltAzDS.Rotator names no \"Rotator ProgId\"");
		}

		/// <summary>
		/// Tracks whether the rotator is moving without the need for an explicit "move"
		/// from the system. ASCOM spec requires that the
		/// rotator should be asserted as "moving" as soon as it is commanded to move, so
		/// this lock works around that limitation.
		/// </summary>

		private readonly TransactionTimeoutLock IsMovingLock = new TransactionTimeoutLock(3000);

        /// <summary>
        /// Initializes a new instance of the <see cref="Rotator"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Rotator()
        {
            // Client id derived from this class's ProgId, ASCOM.AltAzDS.Rotator, through the same
            // SharedResources call that Rotator2 uses.
            uniqueDriverID = SharedResources.GetUniqueDriverIdRotator(Marshal.GenerateProgIdForType(this.GetType()));
            Optec.EventLogger.LogInfo("Creating rotator object");

            new Utilities.Profile().DeviceType = "Rotator";
        }


        /// <summary>
        /// Finalizes an instance of the class. 
        /// Disconnects this client from the rotator.
        /// </summary>
        ~Rotator()
        {
            // Calls DisconnectClientRotator for this client id on Core1 when the object is
            // collected without an explicit disconnect.
            SharedResources.DisconnectClientRotator(SharedResources.Core1, uniqueDriverID);
        }

        /// <summary>
        /// Invokes the underlying driver's SetupDialog method
        /// </summary>
        public void SetupDialog()
        {
            SharedResources.Core1.Rotator.SetupDialog();
        }

        /// <summary>
        /// Passes a command to the underlying driver's Action method.
        /// </summary>
        /// <param name="actionName">New string to send to the action method of the driver.</param>
        /// <param name="actionParameters">New string containing additional parameters for the action method.</param>
        /// <returns></returns>
        public string Action(string actionName, string actionParameters)
        {
            CheckRealDriverExists();
            return SharedResources.Core1.Rotator.Action(actionName, actionParameters);
        }
        public void CommandBlind(string command, bool raw)
        {
            CheckRealDriverExists();
            SharedResources.Core1.Rotator.CommandBlind(command, raw);
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckRealDriverExists();
            return SharedResources.Core1.Rotator.CommandBool(command, raw);
        }

        public string CommandString(string command, bool raw)
        {
            CheckRealDriverExists();
            return SharedResources.Core1.Rotator.CommandString(command, raw);
        }

        public void Dispose()
        {
            try
            {
				Optec.EventLogger.LogInfo("Disposing of rotator driver. Setting Rotator realDriverExists to false");
				// The flag is cleared first, so a throw from the Core1 rotator's Dispose still
				// leaves this instance refusing guarded calls.
				realDriverExists = false;
				SharedResources.Core1.Rotator.Dispose();
            }
            catch { throw; }
        }

        public void Halt()
        {
            CheckRealDriverExists();
            SharedResources.Core1.Rotator.Halt();

            // Closes the IsMoving window right after the halt, so the next read reflects Core1
            // rather than the remaining timeout.
            IsMovingLock.Complete = true;
        }

        public void Move(float position)
        {
            CheckRealDriverExists();
            // Relative target as the plain sum: with Position at 350, Move(20) passes 370 to
            // Core1.MoveRotator.
            SharedResources.Core1.MoveRotator(position + this.Position);
            IsMovingLock.Reset();
        }

        public void MoveAbsolute(float position)
        {
            CheckRealDriverExists();
            SharedResources.Core1.MoveRotator(position);
            IsMovingLock.Reset();
        }

        public bool Connected
        {
            get
            {
                CheckRealDriverExists();
                // Connection state is per client id on Core1; the Telescope class uses separate
                // SharedResources calls and its own id on that same core.
                return SharedResources.IsRotatorClientConnected(SharedResources.Core1, uniqueDriverID); ;
            }
            set 
            {
                Optec.EventLogger.LogInfo("Setting Rotator Driver Connected state to " + value.ToString());
                this.CheckRealDriverExists();
                this.CheckRealDriverExists();
                if (value)
                {
                    SharedResources.ConnectClientRotator(SharedResources.Core1, uniqueDriverID);
                    return;
                }
                SharedResources.DisconnectClientRotator(SharedResources.Core1, uniqueDriverID);
            }
        }

        public string Description
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Rotator.Description;
            }
        }

        public string DriverInfo
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Rotator.DriverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Rotator.DriverVersion;
            }
        }

        public short InterfaceVersion
        {
            get
            {
                CheckRealDriverExists();
                return 2;
            }
        }

        public string Name
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Rotator.Name;
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Rotator.SupportedActions;
            }
        }

        public bool CanReverse
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Rotator.CanReverse;
            }
        }

        public bool IsMoving
        {
            get
            {
                CheckRealDriverExists();

                // we have not yet completed the required timeout for rotator movement to begin
                if (this.IsMovingLock.Complete == false)
                    return true;

                // Reached only once the lock reports Complete: after Halt, more than 3000 ms after
                // the last Move or MoveAbsolute, or when no move has been made since construction.
                return SharedResources.Core1.IsMoving;
            }
        }

        public float Position
        {
            get
            {
                CheckRealDriverExists();
                // Same CorrectedPosition source that Move uses for its offset, taken from Core1.
                return SharedResources.Core1.CorrectedPosition;
            }
        }

        public bool Reverse
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Rotator.Reverse;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Rotator.Reverse = value;
            }
        }

        public float StepSize
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Rotator.StepSize;
            }
        }

        public float TargetPosition
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Rotator.TargetPosition;
            }
        }
    }
    /// <summary>
    /// Time-boxed flag used by the rotator classes to hold IsMoving true right after a move
    /// command. After Reset it reports not complete until Complete is set true or more than Timeout
    /// milliseconds pass, whichever comes first.
    /// </summary>
    class TransactionTimeoutLock
	{
		/// <summary>
		/// Starts true, so an unused lock reads complete; only Reset clears it.
		/// </summary>
		private bool complete = true;
		/// <summary>
		/// Measures time since construction or the last Reset. It is never stopped, so once the
		/// timeout has passed, Complete stays true without further calls.
		/// </summary>
		private readonly Stopwatch stopwatch = new Stopwatch();

		/// <summary>
		/// The stopwatch starts in the constructor. A new lock reads complete until its first Reset,
		/// so a new rotator object reports moving only once it has been commanded to move.
		/// </summary>
		internal TransactionTimeoutLock(uint milliseconds = 2000)
		{
			// The rotator classes pass 3000, overriding the 2000 default.
			Timeout = milliseconds;
			stopwatch.Start();
		}

		/// <summary>
		/// Window length in milliseconds. The getter compares against the current value, so a
		/// change takes effect on the next Complete read.
		/// </summary>
		internal uint Timeout { get; set; }

		internal bool Complete
		{
			// Either condition suffices. With Timeout 3000, after Reset, Complete is false at 1000
			// ms, still false at exactly 3000 ms because the comparison is strict, and true at
			// 3001 ms; setting Complete true at 1000 ms makes it true at once.
			get { return stopwatch.ElapsedMilliseconds > Timeout || complete; }
			// Setting false after the timeout has passed has no visible effect, because the
			// elapsed check alone makes the getter return true; only Reset reopens the window.
			set { complete = value; }
		}

		internal void Reset()
		{
			// Reset followed by Start restarts the count from zero; Start alone would resume from
			// the old elapsed time and could close the window at once.
			this.stopwatch.Reset();
			this.stopwatch.Start();
			this.complete = false;
		}
	}

	/// <summary>
	/// COM entry point for the telescope. Each ITelescopeV3 member forwards to
	/// SharedResources.Core1.Telescope, except that Connected goes through per-client
	/// SharedResources calls, and AxisRates and TrackingRates are wrapped in objects created here.
	/// </summary>
	[Guid("fed7f453-3e68-4315-b73d-feaa72bd0d8f")]
	[ServedClassName("Optec Alt-Az Server")] // Seems to define the name of the driver as it appears in the ASCOM Chooser
	[ProgId("ASCOM.AltAzDS.Telescope")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComVisible(true)]
	public class Telescope : ReferenceCountedObjectBase, ASCOM.DeviceInterface.ITelescopeV3
	{
		/// <summary>
		/// Identifies whether the "real" telescope driver is available and in a valid connected state.
		/// </summary>
		private bool realDriverExists = SharedResources.Core1.Telescope != null;

        /// <summary>
        /// Client id derived from this class's ProgId, ASCOM.AltAzDS.Telescope, and used for every
        /// connect, disconnect and connected-state call this class makes.
        /// </summary>
        private readonly string uniqueDriverID;

		/// <summary>
		/// Initializes a new instance of the <see cref="Telescope"/> class.
		/// Must be public for COM registration.
		/// </summary>
		public Telescope()
		{
            uniqueDriverID = SharedResources.GetUniqueDriverIdTelescope(Marshal.GenerateProgIdForType(this.GetType()));
			Optec.EventLogger.LogInfo("Server Telescope object constructed");
		}

		/// <summary>
		/// Finalizes an instance of the class. 
		/// Disconnects this client from the telescope.
		/// </summary>
		~Telescope()
		{
			// Disconnects this client id from Core1 when the object is collected; the log line
			// comes after, so it is written only if the disconnect call returned.
			SharedResources.DisconnectClientTelescope(SharedResources.Core1, uniqueDriverID);
			Optec.EventLogger.LogInfo("Server Telescope object deconstructed");
		}

		/// <summary>
		/// Ensures no operation is done when the "real" telescope driver does not exist.
		/// </summary>
		private void CheckRealDriverExists()
		{
			// Throws DriverException when Core1 had no telescope at construction or this instance
			// was disposed.
			if (!realDriverExists) throw new DriverException("The real telescope driver does not exist: the Profile of ASCOM.AltAzDS.Rotator names no \"Telescope ProgId\"");
		}

        #region "Underlying" MainCore Driver functions

        /// <summary>
        /// Invokes the underlying driver's SetupDialog method
        /// </summary>
        public void SetupDialog()
        {
            SharedResources.Core1.Telescope.SetupDialog();
        }

        /// <summary>
        /// Passes a command to the underlying driver's Action method.
        /// </summary>
        /// <param name="actionName">New string to send to the action method of the driver.</param>
        /// <param name="actionParameters">New string containing additional parameters for the action method.</param>
        /// <returns></returns>
        public string Action(string actionName, string actionParameters)
        {
            CheckRealDriverExists();
            return SharedResources.Core1.Telescope.Action(actionName, actionParameters);
        }
		public void CommandBlind(string command, bool raw)
		{
			SharedResources.Core1.Telescope.CommandBlind(command, raw);
		}

		public bool CommandBool(string command, bool raw)
		{
			CheckRealDriverExists();
			return SharedResources.Core1.Telescope.CommandBool(command, raw);
		}

		public string CommandString(string command, bool raw)
		{
			CheckRealDriverExists();
			return SharedResources.Core1.Telescope.CommandString(command, raw);
		}

		public void Dispose()
		{
			Optec.EventLogger.LogInfo("Disposing real telescope driver and setting realDriverExists to false");
			// Unlike in the rotators, the underlying Dispose runs first, and the flag is cleared
			// only if that call returns normally.
			SharedResources.Core1.Telescope.Dispose();
			realDriverExists = false;
		}

        public void AbortSlew()
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.AbortSlew();
        }

        public IAxisRates AxisRates(global::ASCOM.DeviceInterface.TelescopeAxes axis)
        {
            CheckRealDriverExists();
            // Copies the underlying driver's rates for this axis into a new AxisRates built from
            // this server's Rate objects, so the client enumerates objects created here.
            return new AxisRates(SharedResources.Core1.Telescope.AxisRates(axis), axis);
        }

        public bool CanMoveAxis(global::ASCOM.DeviceInterface.TelescopeAxes axis)
        {
            CheckRealDriverExists();
            return SharedResources.Core1.Telescope.CanMoveAxis(axis);
        }

        public global::ASCOM.DeviceInterface.PierSide DestinationSideOfPier(double rightAscension, double declination)
        {
            CheckRealDriverExists();
            return SharedResources.Core1.Telescope.DestinationSideOfPier(rightAscension, declination);
        }

        public void FindHome()
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.FindHome();
        }

        public void MoveAxis(global::ASCOM.DeviceInterface.TelescopeAxes axis, double rate)
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.MoveAxis(axis, rate);
        }

        public void Park()
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.Park();
        }

        public void PulseGuide(global::ASCOM.DeviceInterface.GuideDirections direction, int duration)
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.PulseGuide(direction, duration);
        }

        public void SetPark()
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.SetPark();
        }

        public void SlewToAltAz(double azimuth, double altitude)
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.SlewToAltAz(azimuth, altitude);
        }

        public void SlewToAltAzAsync(double azimuth, double altitude)
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.SlewToAltAzAsync(azimuth, altitude);
        }

        public void SlewToCoordinates(double rightAscension, double declination)
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.SlewToCoordinates(rightAscension, declination);
        }

        public void SlewToCoordinatesAsync(double rightAscension, double declination)
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.SlewToCoordinatesAsync(rightAscension, declination);
        }

        public void SlewToTarget()
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.SlewToTarget();
        }

        public void SlewToTargetAsync()
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.SlewToTargetAsync();
        }

        public void SyncToAltAz(double azimuth, double altitude)
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.SyncToAltAz(azimuth, altitude);
        }

        public void SyncToCoordinates(double rightAscension, double declination)
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.SyncToCoordinates(rightAscension, declination);
        }

        public void SyncToTarget()
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.SyncToTarget();
        }

        public void Unpark()
        {
            CheckRealDriverExists();
            SharedResources.Core1.Telescope.Unpark();
        }

        public bool Connected
        {
            get
            {
                CheckRealDriverExists();
                // Per-client state on Core1 as reported by SharedResources, not a value read from
                // the telescope itself.
                return SharedResources.IsTelescopeClientConnected(SharedResources.Core1, uniqueDriverID);
            }
            set
            {
                Optec.EventLogger.LogInfo("Setting Telescope Driver Connected state to " + value.ToString());
                CheckRealDriverExists();
                // True connects this client id and returns; false falls through to the disconnect.
                if (value)
                {
                    SharedResources.ConnectClientTelescope(SharedResources.Core1, uniqueDriverID);
                    return;
                }
                SharedResources.DisconnectClientTelescope(SharedResources.Core1, uniqueDriverID);
            }
        }

        public string Description
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.Description;
            }
        }

        public string DriverInfo
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.DriverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.DriverVersion;
            }
        }

        public short InterfaceVersion
        {
            get
            {
                CheckRealDriverExists();
                // Unlike the rotators, which report a fixed 2, the telescope reports the
                // underlying driver's own version.
                return SharedResources.Core1.Telescope.InterfaceVersion;
            }
        }

        public string Name
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.Name;
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.SupportedActions;
            }
        }

        public global::ASCOM.DeviceInterface.AlignmentModes AlignmentMode
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.AlignmentMode;
            }
        }

        public double Altitude
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.Altitude;
            }
        }

        public double ApertureArea
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.ApertureArea;
            }
        }

        public double ApertureDiameter
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.ApertureDiameter;
            }
        }

        public bool AtHome
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.AtHome;
            }
        }

        public bool AtPark
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.AtPark;
            }
        }

        public double Azimuth
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.Azimuth;
            }
        }

        public bool CanFindHome
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanFindHome;
            }
        }

        public bool CanPark
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanPark;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanPulseGuide;
            }
        }

        public bool CanSetDeclinationRate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSetDeclinationRate;
            }
        }

        public bool CanSetGuideRates
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSetGuideRates;
            }
        }

        public bool CanSetPark
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSetPark;
            }
        }

        public bool CanSetPierSide
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSetPierSide;
            }
        }

        public bool CanSetRightAscensionRate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSetRightAscensionRate;
            }
        }

        public bool CanSetTracking
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSetTracking;
            }
        }

        public bool CanSlew
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSlew;
            }
        }

        public bool CanSlewAltAz
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSlewAltAz;
            }
        }

        public bool CanSlewAltAzAsync
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSlewAltAzAsync;
            }
        }

        public bool CanSlewAsync
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSlewAsync;
            }
        }

        public bool CanSync
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSync;
            }
        }

        public bool CanSyncAltAz
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanSyncAltAz;
            }
        }

        public bool CanUnpark
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.CanUnpark;
            }
        }

        public double Declination
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.Declination;
            }
        }

        public double DeclinationRate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.DeclinationRate;
            }
            set
            {
                CheckRealDriverExists();
                // This and the other setters pass the value through unchanged; no range check is
                // made here, so the underlying driver decides what it accepts.
                SharedResources.Core1.Telescope.DeclinationRate = value;
            }
        }

        public bool DoesRefraction
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.DoesRefraction;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.DoesRefraction = value;
            }
        }

        public global::ASCOM.DeviceInterface.EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.EquatorialSystem;
            }
        }

        public double FocalLength
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.FocalLength;
            }
        }

        public double GuideRateDeclination
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.GuideRateDeclination;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.GuideRateDeclination = value;
            }
        }

        public double GuideRateRightAscension
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.GuideRateRightAscension;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.GuideRateRightAscension = value;
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.IsPulseGuiding;
            }
        }

        public double RightAscension
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.RightAscension;
            }
        }

        public double RightAscensionRate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.RightAscensionRate;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.RightAscensionRate = value;
            }
        }

        public global::ASCOM.DeviceInterface.PierSide SideOfPier
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.SideOfPier;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.SideOfPier = value;
            }
        }

        public double SiderealTime
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.SiderealTime;
            }
        }

        public double SiteElevation
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.SiteElevation;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.SiteElevation = value;
            }
        }

        public double SiteLatitude
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.SiteLatitude;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.SiteLatitude = value;
            }
        }

        public double SiteLongitude
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.SiteLongitude;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.SiteLongitude = value;
            }
        }

        public bool Slewing
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.Slewing;
            }
        }

        public short SlewSettleTime
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.SlewSettleTime;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.SlewSettleTime = value;
            }
        }

        public double TargetDeclination
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.TargetDeclination;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.TargetDeclination = value;
            }
        }

        public double TargetRightAscension
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.TargetRightAscension;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.TargetRightAscension = value;
            }
        }

        public bool Tracking
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.Tracking;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.Tracking = value;
            }
        }

        public global::ASCOM.DeviceInterface.DriveRates TrackingRate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.TrackingRate;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.TrackingRate = value;
            }
        }

        public ITrackingRates TrackingRates
        {
            get
            {
                CheckRealDriverExists();
                // A new TrackingRates wrapper is built on each read, so repeated reads return
                // different wrapper instances over the underlying driver's rates.
                return new TrackingRates(SharedResources.Core1.Telescope.TrackingRates);
            }
        }

        public DateTime UTCDate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.Core1.Telescope.UTCDate;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.Core1.Telescope.UTCDate = value;
            }
        }

        #endregion
    }

    /// <summary>
    /// COM-visible holder for one rate range; AxisRates uses it to keep copies of the underlying
    /// driver's ranges.
    /// </summary>
    [Guid("b9c1de51-27f0-466e-a8f9-9d0ffc4fea8a")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComVisible(true)]
	public class Rate : global::ASCOM.DeviceInterface.IRate
	{
		private double maximum;
		private double minimum;

		/// <summary>
		/// Takes minimum first, then maximum; AxisRates passes the source's Minimum and Maximum in
		/// that order.
		/// </summary>
		internal Rate(double minimum, double maximum)
		{
			this.maximum = maximum;
			this.minimum = minimum;
		}


		/// <summary>
		/// Empty: the object holds only two doubles.
		/// </summary>
		public void Dispose()
		{
		}

		/// <summary>
		/// Both setters store the value as given, with no check against the other bound.
		/// </summary>
		public double Maximum { get { return maximum; } set { maximum = value; } }

		public double Minimum { get { return minimum; } set { minimum = value; } }
	}

	/// <summary>
	/// Indexed, enumerable collection of Rate copies for one telescope axis. Indexing is 1-based,
	/// while enumeration walks the array in stored order.
	/// </summary>
	[Guid("cb48f65d-6bb6-40e5-8e3c-751118a62d78")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComVisible(true)]
	public class AxisRates : global::ASCOM.DeviceInterface.IAxisRates, IEnumerable
	{
		private global::ASCOM.DeviceInterface.TelescopeAxes axis;
        /// <summary>
        /// Filled once by a constructor; its length is what Count reports.
        /// </summary>
        private readonly Rate[] rates;

        /// <summary>
        /// Copies each IRate from AR, in AR's enumeration order, into a new Rate with the same
        /// Minimum and Maximum. The array is sized from AR.Count, so the enumeration must yield
        /// exactly that many items: fewer leaves trailing null slots, and more throws
        /// IndexOutOfRangeException.
        /// </summary>
        internal AxisRates(IAxisRates AR, TelescopeAxes axis)
        {
            this.axis = axis;
            switch (axis)
            {
                case TelescopeAxes.axisPrimary:
                case TelescopeAxes.axisSecondary:
                case TelescopeAxes.axisTertiary:
                    int count = 0;
                    rates = new Rate[AR.Count];
                    foreach (IRate ar in AR)
                    {
                        rates[count] = new Rate(ar.Minimum, ar.Maximum);
                        // count marks the next free slot: for a source with two ranges it takes
                        // the values 0 and then 1, and ends at 2, which equals AR.Count.
                        count = count + 1;
                    }
                    break;
            }
        }

        /// <summary>
        /// Builds an empty rate list for any of the three axes, so Count is 0 and enumeration
        /// yields nothing.
        /// </summary>
        internal AxisRates(TelescopeAxes axis)
        {
            this.axis = axis;
            switch (axis)
            {
                case TelescopeAxes.axisPrimary:
                    rates = new Rate[0] { };
                    break;
                case TelescopeAxes.axisSecondary:
                    rates = new Rate[0] { };
                    break;
                case TelescopeAxes.axisTertiary:
                    rates = new Rate[0] { };
                    break;
            }
        }

        public int Count { get { return rates.Length; } }

        public void Dispose()
        {
        }

        public IEnumerator GetEnumerator()
        {
            // The array's own enumerator yields the Rate objects in copy order, starting with the
            // one the indexer returns for 1.
            return (IEnumerator)rates.GetEnumerator();
        }

        public IRate this[int index]
        {
            // 1-based: index 1 returns rates[0] and index Count returns the last entry; index 0 or
            // Count + 1 makes the array throw IndexOutOfRangeException.
            get { return (IRate)rates[index-1]; }  // 1-based
        }
    }
}
