using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using DC = System.ComponentModel.DescriptionAttribute;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Dorrovan;

namespace ASCOM.Dorrovan
{
    /// <summary>
    /// ASCOM Telescope interface for Dorrovan_beta
    /// </summary>
    [ServedClassName("Dorrovan Telescope Driver"),
    ProgId("ASCOM.Dorrovan.Telescope"),
    Guid("dae41b11-7bcf-4cc8-b011-fd0aecec8b09"),
    ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ReferenceCountedObjectBase, ITelescopeV3
    {
        /// <summary>
        /// Poll interval in milliseconds for the blocking slew loops.
        /// </summary>
        const int LONG_WAIT = 1800;

        private ArrayList actions = new ArrayList()
            {
                "Telescope:AuxCommand",
                "Telescope:PecState",
                "Telescope:PecPlayback",
                "Telescope:PecRecord",
                "Telescope:PecSeekIndex",
                "Telescope:PecGetData",
                "Telescope:PecSetData",
                "Telescope:AxisPosition"
            };

        private static string driverDescription = "ASCOM Dorrovan Telescope Driver.";

        //
        // Constructor - Must be public for COM registration!
        //
        /// <summary>
        /// Constructor
        /// </summary>
        public Telescope()
        {
            // Any failure during setup is logged and shown instead of thrown. COM activation
            // therefore still returns an object, even if Init did not complete.
            try
            {
                // Set the driver ID that is used to identify the driver in the Setup dialog.               
                DorrovanMount.driverID = Marshal.GenerateProgIdForType(this.GetType());
                // Initialize variables and read profile.
                DorrovanMount.Init();
                Log.LogMessageFormat("Constructor", "Telescope constructor completed");
            }
            catch (Exception ex)
            {
                try
                {
                    // Tracing is forced on so the error is recorded even when the user has logging
                    // disabled. The inner catch stops a logging failure from hiding the
                    // MessageBox.
                    Log.trace.Enabled = true;
                    Log.LogMessageFormat("Constructor", "Error: " + ex);
                }
                catch { }
                MessageBox.Show("Exception in Constructor: " + ex);
            }
        }

        //
        // PUBLIC COM INTERFACE ITelescopeV3 IMPLEMENTATION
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
            // User selects settings and adjusts alignment models.
            DorrovanMount.SetupDialog();
        }

        /// <summary>
        /// Implements the ASCOM Actions.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                Log.LogMessageFormat("SupportedActions", "");

                return actions;
            }
        }

        /// <summary>
        /// Invokes the specified action.
        /// </summary>
        /// <param name="actionName"></param>
        /// <param name="actionParameters"></param>
        /// <returns></returns>
        public string Action(string actionName, string actionParameters)
        {
            Log.LogMessageFormat("Action", "name {0}, parameters {1}", actionName, actionParameters);

            // Matching ignores case. Each action accepts both the "Telescope:"-prefixed name
            // listed in SupportedActions and the bare name. actionName must not be null, because
            // ToLowerInvariant is called on it.
            switch (actionName.ToLowerInvariant())
            {
                case "telescope:auxcommand":    // send an aux command: DeviceID, MessageID, Datalength, Data (all decimal ASCII numbers)
                case "auxcommand":
                    // Parameters are comma-separated decimal tokens: device, message, expected
                    // response length, then zero or more data bytes. A missing field throws
                    // IndexOutOfRangeException, and a bad token throws from Enum.Parse or
                    // int.Parse. Either way it reaches the caller, because nothing here catches
                    // it.
                    string[] Parms = actionParameters.Split(',');
                    // Enum.Parse also accepts a plain number, so "16" and a member name both
                    // resolve. A number with no matching member is still accepted and cast to
                    // DeviceId as it stands.
                    DeviceId dev = (DeviceId)Enum.Parse(typeof(DeviceId), Parms[0]);
                    MessageId msg = (MessageId)Enum.Parse(typeof(MessageId), Parms[1]);
                    int size = int.Parse(Parms[2]);
                    byte[] results;
                    if (Parms.Length > 3)
                    {
                        // Every token after the third becomes one data byte. For example
                        // "16,1,3,5,7" sends data {5,7} with an expected size of 3. A token
                        // outside 0..255 throws OverflowException from byte.Parse.
                        byte[] data = new byte[Parms.Length - 3];
                        for (int i = 0; i < data.Length; i++)
                            data[i] = byte.Parse(Parms[i + 3]);
                        results = DorrovanMount.AuxCommand(dev, msg, size, data);
                    }
                    else
                        results = DorrovanMount.AuxCommand(dev, msg, size, new byte[0]);
                    StringBuilder sb = new StringBuilder();
                    foreach (byte b in results)
                        sb.AppendFormat("{0},", b);
                    // Drops the trailing comma left by the loop. Result bytes {1,2,3} come back as
                    // "1,2,3", and an empty result gives "".
                    return sb.ToString().TrimEnd(new char[] { ',', ' ' });

                case "telescope:pecstate":
                case "pecstate":
                    return Enum.GetName(typeof(DorrovanMount.PECState), DorrovanMount.PecState);

                case "telescope:pecplayback":
                case "pecplayback":
                    bool pb;
                    // A parameter that does not parse as a Boolean leaves playback unchanged. The
                    // call then just reports the current PEC state, so this action also works as a
                    // read.
                    if (Boolean.TryParse(actionParameters, out pb))
                        DorrovanMount.PecPlayback(pb);
                    return Enum.GetName(typeof(DorrovanMount.PECState), DorrovanMount.PecState);

                case "telescope:pecrecord":
                case "pecrecord":
                    bool pr;
                    // As with playback, an unparsable parameter changes nothing and only returns
                    // the state.
                    if (Boolean.TryParse(actionParameters, out pr))
                        DorrovanMount.PecRecord = pr;
                    return Enum.GetName(typeof(DorrovanMount.PECState), DorrovanMount.PecState);

                case "telescope:pecseekindex":
                case "pecseekindex":
                    DorrovanMount.PecSeekIndex();
                    return Enum.GetName(typeof(DorrovanMount.PECState), DorrovanMount.PecState);

                case "telescope:pecgetdata":
                case "pecgetdata":
                    int[] pecData = DorrovanMount.PecData;
                    sb = new StringBuilder();
                    // The loop variable i shadows nothing here because it sits in its own switch
                    // section. The output has the same comma form as AuxCommand, for example
                    // {-3,0,4} becomes "-3,0,4".
                    foreach (int i in pecData)
                        sb.AppendFormat("{0},", i);
                    return sb.ToString().TrimEnd(new char[] { ',', ' ' });

                case "telescope:pecsetdata":
                case "pecsetdata":
                    // Reuses the Parms and sb variables declared in the AuxCommand case, since all
                    // switch sections share one scope. Every token must parse as an int, or
                    // int.Parse throws before PecData is touched. An empty parameter string yields
                    // one empty token and throws.
                    Parms = actionParameters.Split(',');
                    ArrayList d = new ArrayList();
                    foreach (string s in Parms)
                        d.Add(int.Parse(s));
                    // The whole table is replaced in one assignment, only after every value has
                    // parsed.
                    DorrovanMount.PecData = (int[])d.ToArray(typeof(int));
                    return "OK";

                case "telescope:axisposition" :
                case "axisposition":
                    // The axis name match ignores case, for example "axisprimary". A numeric
                    // string is also accepted by Enum.Parse.
                    TelescopeAxes t = (TelescopeAxes)Enum.Parse(typeof(TelescopeAxes), actionParameters, true);
                    double position = DorrovanMount.AxisPosition(t);
                    // Fixed five decimal places, formatted with the current culture, so the
                    // decimal separator can vary between machines.
                    return position.ToString("F5");
                default:
                    throw new ASCOM.ActionNotImplementedException(actionName);
            }
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and does not wait for a response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="Command">The literal command string to be transmitted.</param>
        /// <param name="Raw">
        /// If <c>true</c>, the command is transmitted 'as-is'.
        /// If <c>false</c>, then protocol framing characters may be added prior to transmission.
        /// </param>
        public void CommandBlind(string command, bool raw)
        {
            DorrovanMount.CommandBlind(command);
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a boolean response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="Command">The literal command string to be transmitted.</param>
        /// <param name="Raw">
        /// If <c>true</c>, the command is transmitted 'as-is'.
        /// If <c>false</c>, then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <returns>Returns the interpreted boolean response received from the device. True == '1', False == '0'</returns>
        public bool CommandBool(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a string response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="Command">The literal command string to be transmitted.</param>
        /// <param name="Raw">
        /// If <c>true</c>, the command is transmitted 'as-is'.
        /// If <c>false</c>, then protocol framing characters may be added prior to transmission.
        /// </param>
        /// <returns>Returns the string response received from the device.</returns>
        public string CommandString(string command, bool raw)
        {
            return DorrovanMount.CommandString(command);
        }

        /// <summary>
        /// Dispose the late-bound interface, if needed. Will release it via COM
        /// if it is a COM object, else if native .NET will just dereference it
        /// for GC.
        /// </summary>
        public void Dispose()
        {
            DorrovanMount.Dispose();
        }

        /// <summary>
        /// Connects (or disconnects) to the scope
        /// 
        /// Set True to connect to the device, set False to disconnect from the device. You can also read the property to check whether it is connected. This reports the status of your connection only.
        ///
        /// Errors:
        /// If you attempt to connect and there is a problem, you should return a COM error code from the Connected property set accessor. In Visual Basic, these are raised as exceptions.
        ///
        /// If you attempt to disconnect and there is a problem, you should not return an error back to the caller (but you may choose to log a message). The caller will not know that there has been a problem until they try to connect again.
        ///
        /// If the hardware is not available, you should report this only when the caller tries to connect.
        ///
        /// Multiple Connections:
        ///
        /// To connect to multiple clients needs the driver to serve each client independently. The driver keeps track of the clientID that is passed to each successful connect and will release the connection only when all have disconnected.
        /// </summary>
        public bool Connected
        {
            get
            {
                return DorrovanMount.Connected;
            }
            set
            {
                bool connect;
                // Connection state is tracked per Telescope instance through connectionId, in a
                // dictionary shared by all instances. The mount is only told to change when this
                // instance's own recorded state actually flips. Setting the same value twice is
                // therefore a no-op.
                if (DorrovanMount.connections.TryGetValue(connectionId, out connect))
                {
                    if (connect != value)
                    {
                        DorrovanMount.connections[this.connectionId] = value;
                        DorrovanMount.Connected = value;
                    }
                }
                else
                {
                    // This is the first Connected write from this instance. It is recorded and
                    // passed straight to the mount, even when the value is false.
                    DorrovanMount.connections.TryAdd(this.connectionId, value);
                    Log.LogMessageFormat("Connected", "connection {0} added", this.connectionId);
                    DorrovanMount.Connected = value;
                }

            }
        }

        /// <summary>
        /// Returns a description for the scope
        /// </summary>
        public string Description
        {
            get
            {
                return driverDescription;
            }
        }

        /// <summary>
        /// Returns a description of the driver includes driver and vendor names.
        /// </summary>
        public string DriverInfo
        {
            get
            {
                System.Text.StringBuilder driverInfo = new System.Text.StringBuilder();
                System.Reflection.Assembly thisAssemble = System.Reflection.Assembly.GetExecutingAssembly();
                driverInfo.AppendFormat("{0}, {1}", thisAssemble.GetName().Name, thisAssemble.GetName().Version.ToString());
                object[] attrs = thisAssemble.GetCustomAttributes(typeof(System.Reflection.AssemblyCompanyAttribute), false);
                if (attrs.Length > 0)
                {
                    driverInfo.AppendLine();
                    driverInfo.AppendFormat("{0}", (attrs[0] as System.Reflection.AssemblyCompanyAttribute).Company);
                }
                attrs = thisAssemble.GetCustomAttributes(typeof(System.Reflection.AssemblyCopyrightAttribute), false);
                if (attrs.Length > 0)
                {
                    driverInfo.AppendLine();
                    driverInfo.AppendFormat("{0}", (attrs[0] as System.Reflection.AssemblyCopyrightAttribute).Copyright);
                }
                attrs = thisAssemble.GetCustomAttributes(typeof(System.Reflection.AssemblyDescriptionAttribute), false);
                if (attrs.Length > 0)
                {
                    driverInfo.AppendLine();
                    driverInfo.AppendFormat("{0}", (attrs[0] as System.Reflection.AssemblyDescriptionAttribute).Description);
                }
                if (DorrovanMount.Connected)
                {
                    driverInfo.AppendLine();
                    driverInfo.AppendFormat("Scope Type {0}", DorrovanMount.scopeModelString);
                }
                return driverInfo.ToString();
            }
        }

        /// <summary>
        /// Returns a string containing only the major and minor version of the driver.
        /// </summary>
        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
            }
        }

        /// <summary>
        /// Returns the version number of the ASCOM device interface contract to which this device complies.
        /// </summary>
        public short InterfaceVersion
        {
            // set by the driver wizard
            get { return 3; }
        }

        /// <summary>
        /// The short name of the driver, for display purposes
        /// </summary>
        public string Name
        {
            get
            {
                string model;
                model = "Dorrovan " + DorrovanMount.scopeModelString;
                return model;
            }
        }
        #endregion

        #region ITelescope Implementation

        /// <summary>
        /// Stops a slew in progress.
        /// 
        /// Raises an error if not supported.
        /// </summary>
        public void AbortSlew()
        {
            DorrovanMount.CheckConnected("AbortSlew");
            DorrovanMount.AbortSlew();
        }

        /// <summary>
        /// Returns the current mount alignment mode.
        /// </summary>
        public AlignmentModes AlignmentMode
        {
            get
            {
                DorrovanMount.CheckConnected("AlignmentMode");
                return DorrovanMount.AlignmentMode;
            }
        }

        /// <summary>
        /// Returns the mount's Altitude above the horizon.
        /// </summary>
        public double Altitude
        {
            get
            {
                DorrovanMount.CheckConnected("Altitude");
                // Alt and Az are refreshed from the mount on every read, so each read costs a
                // round trip.
                DorrovanMount.GetAltAz();
                return DorrovanMount.Altitude;
            }
        }

        /// <summary>
        /// Diameter of the area of the telescope aperture that is unobstructed, in square meters
        /// </summary>
        public double ApertureArea
        {
            get
            {
                // Diameters are held as decimal millimetres. Halving in decimal keeps the radius
                // exact before converting. For example, a 200 mm aperture with a 70 mm obstruction
                // gives π·(100²−35²)/1e6 ≈ 0.02757 m².
                decimal r = DorrovanMount.apertureDiameter / 2;
                decimal ro = DorrovanMount.obstructionDiameter / 2;
                return System.Math.PI * (double)((r * r) - (ro * ro)) / 1000000;
            }
        }

        /// <summary>
        /// Diameter of the telescope aperture, in meters.
        /// </summary>
        public double ApertureDiameter
        {
            get
            {
                // Stored in millimetres, so 200 becomes 0.2 m.
                return (double)DorrovanMount.apertureDiameter / 1000;
            }
        }


        /// <summary>
        /// Returns the mount's home-position state.
        /// 
        /// True if at home position, otherwise False
        /// </summary>
        public bool AtHome
        {
            get
            {
                return DorrovanMount.AtHome;
            }
        }


        /// <summary>
        /// Returns the mount's park state.
        /// 
        /// True if at park position, otherwise False
        /// </summary>
        public bool AtPark
        {
            get
            {
                Log.LogMessageFormat("AtPark", "get {0}", DorrovanMount.atPark);
                return DorrovanMount.atPark;
            }
        }

        /// <summary>
        /// Returns the rates at which the telescope may be moved about the specified axis
        /// 
        /// AxisRates is a collection of objects giving the available maximum rates for primary, secondary, or tertiary axis motion. Used in conjunction with Telescope.MoveAxis() this method defines the allowable axis rates.
        ///
        /// Errors:
        /// If a particular implementation does not support all 3 rotation axes, it should return an empty collection for that axis.
        ///
        /// A rate of zero is invalid according to the ASCOM standard; the driver will enforce this if axis rates are incorrectly specified.
        /// Rates may not be repeated within a single axis.Setting two identical rates for a single axis will deem the second to be a duplicate and it will be ignored.
        /// This method does not collect the rate units, only the value.All rates are assumed to be in units of degrees per second.Therefore, if a driver returns rates at a granularity finer than 1 arcsecond per second, it may represent the rate as a double-precision floating point number.
        /// </summary>
        /// <param name="AxisRates"></param>
        /// <returns></returns>
        public IAxisRates AxisRates(TelescopeAxes Axis)
        {
            // Axis must be 0..2. The range is checked before the index below, so an out-of-range
            // value gets an ASCOM range error rather than an IndexOutOfRangeException.
            DorrovanMount.CheckRange("AxisRates", 0, (int)Axis, 2);
            // In minimal mode, or for the isSynta case, every axis reports the tertiary entry
            // axisRates[2]. This matches CanMoveAxis returning false for those mounts.
            if(DorrovanMount.minimalMode || DorrovanMount.isSynta) return DorrovanMount.axisRates[2];
            return DorrovanMount.axisRates[(int)Axis];
        }

        /// <summary>
        /// Mount's aximuth
        /// 
        /// Returns the mount's Azimuth. 
        /// Should have range 0-360 with 0 indicating North
        /// </summary>
        public double Azimuth
        {
            get
            {
                DorrovanMount.CheckConnected("Azimuth");
                DorrovanMount.GetAltAz();
                return DorrovanMount.Azimuth;
            }
        }

        /// <summary>
        /// True if this driver supports the Telescope.FindHome() method.
        /// </summary>
        public bool CanFindHome
        {
            get
            {
                return DorrovanMount.CanFindHome;
            }
        }



        /// <summary>
        /// True if the mount can be moved about the specified axis. 
        /// False to indicate that the mount cannot be moved around this axis.
        /// </summary>
        /// <param name="Axis"></param>
        public bool CanMoveAxis(TelescopeAxes Axis)
        {
            DorrovanMount.CheckConnected("CanMoveAxis");
            if (DorrovanMount.minimalMode || DorrovanMount.isSynta) return false;
            switch (Axis)
            {
                case TelescopeAxes.axisPrimary:
                case TelescopeAxes.axisSecondary:
                    return DorrovanMount.CanSetTracking;       // These are the only supported axes
                default: return false;
            }
        }

        /// <summary>
        /// True if the mount supports direct parking.
        /// </summary>
        public bool CanPark
        {
            get
            {
                DorrovanMount.CheckConnected("CanPark");
                // Parking also needs an Alt/Az slew, so both capabilities are required.
                return DorrovanMount.CanSetTracking && DorrovanMount.CanSlewAltAz;     // If we can set tracking we can Park
            }
        }


        /// <summary>
        /// True if the mount can issue pulse guide commands.
        /// </summary>
        public bool CanPulseGuide
        {
            get
            {
                DorrovanMount.CheckConnected("CanPulseGuide");
                return DorrovanMount.canPulseGuide;
            }
        }


        /// <summary>
        /// True if the DeclinationRate property can be changed to provide offset 
        /// tracking in the declination axis. 
        /// </summary>
        public bool CanSetDeclinationRate
        {
            get
            {
                return false;
            }
        }


        /// <summary>
        /// True if the guide rates used by the PulseGuide() method can be adjusted.
        /// </summary>
        public bool CanSetGuideRates
        {
            get
            {
                return DorrovanMount.canSetGuideRate;
            }
        }


        /// <summary>
        /// True if this driver supports the Park() method.
        /// </summary>
        public bool CanSetPark
        {
            get
            {
                DorrovanMount.CheckConnected("CanSetPark");
                return DorrovanMount.CanSetTracking;           // We should only be able to set the park position if we can set tracking
            }
        }


        public bool CanSetPierSide
        {
            get
            {
                DorrovanMount.CheckConnected("CanSetPierSide");
                return DorrovanMount.CanSetPierSide;
            }
        }


        /// <summary>
        /// True if the RightAscensionRate property can be changed to provide offset 
        /// tracking in the right ascension axis. 
        /// </summary>
        public bool CanSetRightAscensionRate
        {
            get
            {
                return false;
            }
        }


        /// <summary>
        /// True if the TargetRightAscension and TargetDeclination properties can be 
        /// changed to provide offset tracking in the respective axis. 
        /// </summary>
        public bool CanSetTracking
        {
            get
            {
                DorrovanMount.CheckConnected("CanSetTracking");
                return DorrovanMount.CanSetTracking;
            }
        }


        /// <summary>
        /// True if this driver supports the Telescope.SlewToCoordinates() method. 
        /// False if this method is not supported.
        /// </summary>
        public bool CanSlew
        {
            get
            {
                return true;
            }
        }


        /// <summary>
        /// True if this driver supports the Telescope.SlewToAltAz() and Telescope.SlewToAltAzAsync() methods. 
        /// False if this method is not supported.
        /// </summary>
        public bool CanSlewAltAz
        {
            get
            {
                DorrovanMount.CheckConnected("CanSlewAltAz");
                return DorrovanMount.CanSlewAltAz;
            }
        }


        ///<summary>
        /// True if this driver supports the Telescope.SlewToAltAzAsync() method. 
        /// False indicates this method is not supported and the client should perform a 
        /// blocking call to the Telescope.SlewToAltAz() method.
        /// </summary>
        public bool CanSlewAltAzAsync
        {
            get
            {
                DorrovanMount.CheckConnected("CanSlewAltAzAsync");
                return DorrovanMount.CanSlewAltAz;
            }
        }


        /// <summary>
        /// True if this driver supports the Telescope.SlewToCoordinatesAsync() methods. 
        /// False indicates this method is not supported and the client should perform a 
        /// blocking call to the Telescope.SlewToTarget() method.
        /// </summary>
        public bool CanSlewAsync
        {
            get
            {
                DorrovanMount.CheckConnected("CanSlewAsync");
                return DorrovanMount.CanSlewAsync;
            }
        }


        /// <summary>
        /// True if this driver supports the Telescope.SyncToCoordinates() method.
        /// </summary>
        public bool CanSync
        {
            get
            {
                return true;
            }
        }


        /// <summary>
        /// True if this driver supports the Telescope.SyncToAltAz() method.
        /// </summary>
        public bool CanSyncAltAz
        {
            get
            {
                return false;
            }
        }


        /// <summary>
        /// True if this driver supports the Telescope.Unpark() method.
        /// </summary>
        public bool CanUnpark
        {
            get
            {
                DorrovanMount.CheckConnected("CanUnpark");
                // Unlike CanPark, this depends on CanGetTrackMode rather than CanSetTracking.
                return DorrovanMount.CanGetTrackMode && DorrovanMount.CanSlewAltAz;
            }
        }


        /// <summary>
        /// Returns the mount's declination
        /// 
        /// Should have range -90 to 90 with zero at declination 0
        /// </summary>
        public double Declination
        {
            get
            {
                DorrovanMount.CheckConnected("Declination");
                // The position is refreshed on each read, so moves made from the hand controller
                // are seen.
                DorrovanMount.RaDec.Update();
                return DorrovanMount.Declination;
            }
        }


        /// <summary>
        /// The declination tracking rate (arcseconds per second)
        /// </summary>
        public double DeclinationRate
        {
            get
            {
                DorrovanMount.CheckConnected("DeclinationRate");
                return DorrovanMount.declinationRate;
            }

            set
            {
                throw new ASCOM.PropertyNotImplementedException("DeclinationRate", true);
            }
        }


        /// <summary>
        /// Predict side of pier for German equatorial mounts
        /// </summary>
        /// <param name="RightAscension"></param>
        /// <param name="Declination"></param>
        /// <returns></returns>
        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            DorrovanMount.CheckConnected("DestinationSideOfPier");
            return DorrovanMount.DestinationSideOfPier(RightAscension, Declination);
        }


        /// <summary>
        /// Corrects for atmospheric refraction
        /// </summary>
        public bool DoesRefraction
        {
            get
            {
                return false;
            }

            set
            {
                throw new ASCOM.PropertyNotImplementedException("DoesRefraction", true);
            }
        }

        public EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                DorrovanMount.CheckConnected("EquatorialSystem");
                return DorrovanMount.EquatorialSystem;
            }
        }

        /// <summary>
        /// Locates the telescope's "home" position (synchronous)
        /// </summary>
        public void FindHome()
        {
            DorrovanMount.FindHome();
        }

        /// <summary>
        /// Focal length of the telescope.
        /// </summary>
        public double FocalLength
        {
            get
            {
                // Stored in millimetres and reported in metres, so 2000 becomes 2.0.
                return (double)DorrovanMount.focalLength / 1000;
            }
        }


        /// <summary>
        /// The guide rate (arcseconds per second) along the declination axis.
        /// </summary>
        public double GuideRateDeclination
        {
            get
            {
                DorrovanMount.CheckConnected("GuideRateDeclination");
                return DorrovanMount.guideRateDecT.Value;
            }
            set
            {
                DorrovanMount.CheckConnected("GuideRateDeclination");
                if (!CanSetGuideRates)
                {
                    throw new ASCOM.PropertyNotImplementedException("GuideRateDeclination", true);
                }
                // An unchanged rate returns early, so the mount is not sent a redundant command.
                if (value == DorrovanMount.guideRateDecT.Value)
                    return;
                // The DeviceId member name is used exactly as declared in the enum.
                DorrovanMount.SetGuideRate(DeviceId.alt, value);
            }
        }


        /// <summary>
        /// The guide rate (arcseconds per second) along the right ascension axis.
        /// </summary>
        public double GuideRateRightAscension
        {
            get
            {
                DorrovanMount.CheckConnected("GuideRateRightAscension");
                return DorrovanMount.guideRateRaT.Value;
            }
            set
            {
                DorrovanMount.CheckConnected("GuideRateRightAscension");
                if (!CanSetGuideRates)
                {
                    throw new ASCOM.PropertyNotImplementedException("GuideRateRightAscension", true);
                }
                if (value == DorrovanMount.guideRateRaT.Value)
                    return;
                DorrovanMount.SetGuideRate(DeviceId.azm, value);
            }
        }


        /// <summary>
        /// True if a PulseGuide() command is in progress, False otherwise
        /// </summary>
        public bool IsPulseGuiding
        {
            get
            {
                DorrovanMount.CheckConnected("IsPulseGuiding");
                // Only mounts reporting pulse-guide support get a guiding status. The others
                // throw, in line with PulseGuide.
                if (DorrovanMount.canPulseGuide)
                {
                    return DorrovanPulseGuide.IsGuiding;
                }
                throw new ASCOM.PropertyNotImplementedException("IsPulseGuiding", false);
            }
        }

        /// <summary>
        /// Move the telescope around the specified axis
        /// </summary>
        /// <param name="Axis"></param>
        /// <param name="Rate"></param>
        public void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            DorrovanMount.CheckConnected("MoveAxis");
            if (DorrovanMount.minimalMode || DorrovanMount.isSynta) 
                throw new ASCOM.MethodNotImplementedException("MoveAxis");
            // Axis is not range-checked here, so an enum value above 2 indexes past axisRates and
            // throws IndexOutOfRangeException.
            if (DorrovanMount.RateIsInRange(Rate, DorrovanMount.axisRates[(int)Axis]))
            {
                DorrovanMount.MoveAxis(Axis, Rate);
            }
            else
            {
                throw new ASCOM.InvalidValueException("MoveAxis", Rate.ToString(), DorrovanMount.axisRates[(int)Axis].ToString());
            }

        }


        /// <summary>
        /// Park the mount
        /// </summary>
        public void Park()
        {
            DorrovanMount.CheckConnected("Park");
            DorrovanMount.Park();
        }

        /// <summary>
        /// Move the scope in the given direction for the given interval or time at
        /// the rate given by the corresponding guide rate property
        /// </summary>
        /// <param name="Direction"></param>
        /// <param name="Duration"></param>
        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            DorrovanMount.CheckConnected("PulseGuide");
            if (DorrovanMount.canPulseGuide)
            {
                DorrovanPulseGuide.Guide(Direction, Duration);
            }
            else throw new ASCOM.MethodNotImplementedException("PulseGuide");
        }


        /// <summary>
        /// Mount's right ascension in hours.
        /// </summary>
        public double RightAscension
        {
            get
            {
                DorrovanMount.CheckConnected("RightAscension");
                DorrovanMount.RaDec.Update();          // read it from the telescope, allows for hand controller slewing
                return DorrovanMount.RightAscension;
            }
        }


        /// <summary>
        /// The right ascension tracking rate (arcseconds per second, default = 0.0)
        /// </summary>
        public double RightAscensionRate
        {
            get
            {
                DorrovanMount.CheckConnected("RightAscensionRate");
                return DorrovanMount.rightAscensionRate;
            }

            set
            {
                throw new ASCOM.PropertyNotImplementedException("RightAscensionRate", true);
            }
        }


        /// <summary>
        /// Sets the telescope's park position
        /// </summary>
        public void SetPark()
        {
            DorrovanMount.CheckConnected("SetPark");
            DorrovanMount.SetPark();
        }


        /// <summary>
        /// Sets or returns the mount pier side
        /// </summary>
        public PierSide SideOfPier
        {
            get
            {
                DorrovanMount.CheckConnected("SideOfPier");
                return DorrovanMount.SideOfPier();
            }
            set
            {
                DorrovanMount.CheckConnected("SideOfPier");
                DorrovanMount.SetSideOfPier(value);
            }
        }

        /// <summary>
        /// Returns the local apparent sidereal time from the telescope's internal clock (hours, sidereal).
        /// </summary>
        public double SiderealTime
        {
            get
            {
                DorrovanMount.CheckConnected("SiderealTime");
                return DorrovanMount.SiderealTime;
            }
        }


        /// <summary>
        /// The elevation above mean sea level (meters) of the site at which the tely is located. -300 to 10000
        /// </summary>
        public double SiteElevation
        {
            get
            {
                DorrovanMount.CheckConnected("Site Elevation");
                return DorrovanMount.siteElevation;
            }
            set
            {
                DorrovanMount.CheckConnected("Site Elevation");
                // The range is -300 to 10000 m. Only the driver value is stored; unlike latitude
                // and longitude, nothing is sent to the mount.
                DorrovanMount.CheckRange("Site Elevation", -300, value, 10000);
                DorrovanMount.siteElevation = value;
            }
        }


        /// <summary>
        /// The geodetic(map) latitude (degrees, positive North, WGS84) of the site at which the telescope is located. -90.0 to 90.0
        /// 
        /// If this is CPU supplied at the observatory you should get the value from the mount(unless the mount only returns N/S information)
        /// </summary>
        public double SiteLatitude
        {
            get
            {
                DorrovanMount.CheckConnected("SiteLatitude");
                DorrovanMount.UpdateLocation.Update();      // Read it from the mount
                return DorrovanMount.siteLatitude;
            }
            set
            {
                DorrovanMount.CheckConnected("SiteLatitude");
                // The location must be checked as writable before the range check and the store.
                // SetLocation then sends latitude and longitude together, using the other value as
                // it is held.
                DorrovanMount.CheckLocation("SiteLatitude", true);
                DorrovanMount.CheckRange("Site Latitude", -90, value, 90);
                DorrovanMount.siteLatitude = value;
                DorrovanMount.SetLocation();
            }
        }


        /// <summary>
        /// The longitude (degrees, positive East, WGS84) of the site at which the telescope is located.-180.0 to 180.0
        /// 
        /// If this is read from the mount it may be more accurate than reading it from GPS hardware or a map
        /// </summary>
        public double SiteLongitude
        {
            get
            {
                DorrovanMount.CheckConnected("SiteLongitude");
                DorrovanMount.UpdateLocation.Update();     // Read it from the mount
                return DorrovanMount.siteLongitude;
            }
            set
            {
                DorrovanMount.CheckConnected("SiteLongitude");
                DorrovanMount.CheckLocation("SiteLongitude", true);
                DorrovanMount.CheckRange("Site Longitude", -180, value, 180);
                DorrovanMount.siteLongitude = value;
                DorrovanMount.SetLocation();
            }
        }


        /// <summary>
        /// Specifies a post-slew settling time (sec.).
        /// </summary>
        public short SlewSettleTime
        {
            get
            {
                return DorrovanMount.SlewSettleTime;
            }
            set
            {
                DorrovanMount.SlewSettleTime = value;
            }
        }

        /// <summary>
        /// Moves the scope to the given Alt/Az coordinates.
        /// </summary>
        /// <param name="azimuth"></param>
        /// <param name="altitude"></param>
        public void SlewToAltAz(double azimuth, double altitude)
        {
            DorrovanMount.CheckConnected("SlewToAltAz");
            DorrovanMount.CheckRange("SlewToAltAz Azimuth", 0, azimuth, 360);
            DorrovanMount.CheckRange("SlewToAltAz Altitude", -90, altitude, 90);

            // The two flags are (alt-az, async). The synchronous and async forms differ only in
            // the second flag.
            DorrovanMount.CheckSlewAllowed(true, false);
            DorrovanMount.SlewAltAz(azimuth, altitude);

            // The loop sleeps before the first poll, so even a slew that ends at once blocks for
            // at least LONG_WAIT ms (1.8 s). Polls then repeat every 1.8 s until Slewing() returns
            // false.
            do
            {
                // wait for a bit
                Thread.Sleep(LONG_WAIT);
            } while (DorrovanMount.Slewing());
        }

        /// <summary>
        /// Move the scope to the given Alt/Az coordinates.
        /// </summary>
        /// <param name="azimuth"></param>
        /// <param name="altitude"></param>
        public void SlewToAltAzAsync(double azimuth, double altitude)
        {
            DorrovanMount.CheckConnected("SlewToAltAzAsync");
            DorrovanMount.CheckRange("SlewToAltAzAsync Azimuth", 0, azimuth, 360);
            DorrovanMount.CheckRange("SlewToAltAzAsync Altitude", -90, altitude, 90);

            DorrovanMount.CheckSlewAllowed(true, true);
            DorrovanMount.SlewAltAz(azimuth, altitude);
        }

        /// <summary>
        /// This method is used by ASCOM to slew to an equatorial RA/Dec coordinate. 
        /// </summary>
        /// <param name="rightAscension"></param>
        /// <param name="declination"></param>
        public void SlewToCoordinates(double rightAscension, double declination)
        {
            DorrovanMount.CheckConnected("SlewToCoordinates");
            DorrovanMount.CheckRange("SlewToCoordinates RightAscension", 0, rightAscension, 24);
            DorrovanMount.CheckRange("SlewToCoordinates Declination", -90, declination, 90);

            // The target is stored before CheckSlewAllowed. A refused slew still leaves TargetRA
            // and TargetDec updated.
            DorrovanMount.TargetRA = rightAscension;
            DorrovanMount.TargetDec = declination;
            DorrovanMount.CheckSlewAllowed(false, false);
            // SlewToTarget repeats the connection and slew-allowed checks, then blocks until the
            // mount stops.
            SlewToTarget();                 // Slew and wait till we are there
        }

        /// <summary>
        /// This method is used by ASCOM to slew to an equatorial RA/Dec coordinate.
        /// </summary>
        /// <param name="rightAscension"></param>
        /// <param name="declination"></param>
        public void SlewToCoordinatesAsync(double rightAscension, double declination)
        {
            DorrovanMount.CheckConnected("SlewToCoordinatesAsync");
            DorrovanMount.CheckRange("SlewToCoordinatesAsync RightAscension", 0, rightAscension, 24);
            DorrovanMount.CheckRange("SlewToCoordinatesAsync Declination", -90, declination, 90);

            DorrovanMount.TargetRA = rightAscension;
            DorrovanMount.TargetDec = declination;
            DorrovanMount.CheckSlewAllowed(false, true);
            DorrovanMount.SlewAsync();
        }

        /// <summary>
        /// This method is used by ASCOM to slew to an equatorial RA/Dec target which has been supplied earlier with TargetRightAscension and TargetDeclination
        /// </summary>
        public void SlewToTarget()
        {
            DorrovanMount.CheckConnected("SlewToTarget");
            DorrovanMount.CheckSlewAllowed(false, false);
            DorrovanMount.SlewAsync();

            do
            {
                // wait for a bit
                Thread.Sleep(LONG_WAIT);
            } while (DorrovanMount.Slewing());
        }

        /// <summary>
        /// This method is used by ASCOM to slew to an equatorial RA/Dec target which has been supplied earlier with TargetRightAscension and TargetDeclination
        /// </summary>
        public void SlewToTargetAsync()
        {
            DorrovanMount.CheckConnected("SlewToTargetAsync");
            DorrovanMount.CheckSlewAllowed(false, true);
            DorrovanMount.SlewAsync();
        }

        /// <summary>
        /// True if telescope is currently moving in response to one of the
        /// Slew methods or the MoveAxis(TelescopeAxes.axisPrimary, Rate) or MoveAxis(TelescopeAxes.axisSecondary, Rate) methods, False at all other times.
        /// </summary>
        public bool Slewing
        {
            get
            {
                DorrovanMount.CheckConnected("Slewing");
                return (DorrovanMount.Slewing());
            }
        }

        /// <summary>
        /// Matches the scope's local horizontal coordinates to the given local horizontal coordinates.
        /// </summary>
        /// <param name="rightAscension"></param>
        /// <param name="declination"></param>
        public void SyncToAltAz(double azimuth, double altitude)
        {
            throw new ASCOM.MethodNotImplementedException("SyncToAltAz");
        }

        /// <summary>
        /// Matches the scope's equatorial coordinates to the given equatorial coordinates.
        /// </summary>
        /// <param name="rightAscension"></param>
        /// <param name="declination"></param>
        public void SyncToCoordinates(double rightAscension, double declination)
        {
            DorrovanMount.CheckConnected("SyncToCoordinates");
            DorrovanMount.CheckRange("SyncToCoordinates RightAscension", 0, rightAscension, 24);
            DorrovanMount.CheckRange("SyncToCoordinates Declination", -90, declination, 90);

            // A sync also overwrites the target coordinates, so a later SlewToTarget goes to the
            // synced position.
            DorrovanMount.TargetRA = rightAscension;
            DorrovanMount.TargetDec = declination;
            DorrovanMount.Sync();
        }

        /// <summary>
        /// Matches the scope's equatorial coordinates to the TargetRightAscension and TargetDeclination equatorial coordinates.
        /// </summary>
        public void SyncToTarget()
        {
            DorrovanMount.CheckConnected("SyncToTarget");
            DorrovanMount.Sync();
        }

        /// <summary>
        /// The declination (degrees) of the target we have been asked to slew to without actually slewing. -90 to 90
        /// </summary>
        public double TargetDeclination
        {
            get
            {
                DorrovanMount.CheckConnected("TargetDeclination");
                // Reading a target that is still out of range, for example one never set, throws
                // instead of returning it.
                DorrovanMount.CheckRange("Target Declination", -90, DorrovanMount.TargetDec, 90);
                return (DorrovanMount.TargetDec);
            }

            set
            {
                DorrovanMount.CheckConnected("TargetDeclination");
                DorrovanMount.CheckRange("Target Declination", -90, value, 90);
                DorrovanMount.TargetDec = value;  // This will be set if for example we need it to calculate an RA axis switch
            }
        }


        /// <summary>
        /// The right ascension (hours) of the target we have been asked to slew to without actually slewing. 0 - 24
        /// </summary>
        public double TargetRightAscension
        {
            get
            {
                DorrovanMount.CheckConnected("TargetRightAscension");
                DorrovanMount.CheckRange("Target Right Ascension", 0, DorrovanMount.TargetRA, 24);
                return (DorrovanMount.TargetRA);
            }

            set
            {
                DorrovanMount.CheckConnected("TargetRightAscension");
                DorrovanMount.CheckRange("Target Right Ascension", 0, value, 24);
                DorrovanMount.TargetRA = value;
            }
        }


        /// <summary>
        /// True if the mount is tracking
        /// 
        /// Can be set True or False. Set True to enable tracking. Set False to disable tracking.
        /// Errors:
        /// If the driver can not control tracking (i.e. CanSetTracking = False and the driver is reporting true/ sidereal tracking), it should report a PropertyNotImplementedException on writes. Clients should use CanSetTracking to determine if tracking can be controlled.
        /// </summary>
        public bool Tracking
        {
            get
            {
                // No connection check on tracking reads or writes. The mount class decides how to
                // handle a disconnected state.
                return DorrovanMount.Tracking;
            }

            set
            {
                DorrovanMount.Tracking = value;
            }
        }


        /// <summary>
        /// The current tracking rate of the telescope's sidereal drive.
        /// 
        /// Returns the current DriveRate value.
        /// Errors:
        /// Invalid Value - Tried to select a drive rate other than one of those listed in DriveRates. 
        /// </summary>
        public DriveRates TrackingRate
        {
            get
            {
                DorrovanMount.CheckConnected("TrackingRate");
                return DorrovanMount.TrackingRate;
            }

            set
            {
                DorrovanMount.CheckConnected("TrackingRate");
                DorrovanMount.TrackingRate = value;
                Log.LogMessageFormat("TrackingRate", "driver set {0}", value);
            }
        }

        /// <summary>
        /// Returns a collection of supported DriveRates values that describe the permissible values of the TrackingRate property for this telescope type.
        /// </summary>
        public ITrackingRates TrackingRates
        {
            get
            {
                return DorrovanMount.TrackingRates;
            }
        }


        /// <summary>
        /// The UTC date/time of the telescope's internal clock
        /// Can be read and set by the client. 
        /// </summary>
        public DateTime UTCDate
        {
            get
            {
                DorrovanMount.CheckConnected("UTCDate");
                // Get/set UTCDate
                return DorrovanMount.UTCDate;
            }

            set
            {
                DorrovanMount.CheckConnected("UTCDate");
                // Set UTCDate
                DorrovanMount.UTCDate = value;
            }
        }


        /// <summary>
        /// Takes telescope out of the Parked state. 
        /// "Unparking" restores slewing and tracking. 
        /// (On G11 this is Turn scope on and start tracking)
        /// Raises an error if TeleScope.CanUnPark False.
        /// </summary>
        public void Unpark()
        {
            DorrovanMount.CheckConnected("Unpark");
            DorrovanMount.Unpark();
        }
        #endregion

#region Private properties and methods

        /// <summary>
        /// Each COM-created instance gets its own id. This is the key used for the per-client entry
        /// in the shared connections table.
        /// </summary>
        private Guid connectionId = Guid.NewGuid();

#endregion

    }
}
