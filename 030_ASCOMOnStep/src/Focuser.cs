/*
 * Maps each focuser member to one OnStep command sent through Send, which throws until the
 * instance is connected, and parses the text reply. Connected opens the shared link that the
 * settings name, checks that the controller has a focuser and optionally selects one. If either
 * check fails, it releases the link. The constructor loads the settings through ReadProfile, and
 * SetupDialog saves them with WriteProfile only when the dialog ends with OK.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

namespace ASCOM.OnStep
{
  /// <summary>
  /// ASCOM Focuser driver for OnStep: the focuser of an OnStep controller, over a serial port or its network link
  /// (comPort "IP Address" takes ipAddress). Its settings are statics, edited by the setup dialog and kept in the
  /// Profile. startupMode 0 uses the focuser that the controller has active; 1 to 6 selects that focuser on
  /// connect.
  /// </summary>
  [Guid("3f6b2c1e-7d4a-4b8e-9c05-2a1d6e0f7b31")]
  [ProgId("ASCOM.OnStep.Focuser")]
  [ClassInterface(ClassInterfaceType.None)]
  public class Focuser : IFocuserV3
  {
    internal const string driverID = "ASCOM.OnStep.Focuser";
    const string driverDescription = "OnStep Focuser";

    internal static string comPort = "";
    internal static string ipAddress = "";
    internal static int baudRate = 9600;
    internal static int readTimeout = 3;
    internal static int startupMode = 0;
    internal static bool dtrControl = true;
    internal static bool errorCorrection = false;

    /// <summary>
    /// Static and replaced by every constructor, so all instances log to the one made last.
    /// </summary>
    internal static TraceLogger tl;
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    /// <summary>
    /// Name of the link this instance holds a count on in SharedResources; it is null while
    /// disconnected, and Connected tests it.
    /// </summary>
    string port;

    public Focuser()
    {
      tl = new TraceLogger("", "OnStep");
      ReadProfile();
    }

    // The port or address that the settings name.
    static string Port => comPort == "IP Address" ? ipAddress : comPort;

    string Send(string command, SharedResources.responding mode)
    {
      if (port == null) throw new NotConnectedException("OnStep focuser is not connected");
      // Passed as raw because every caller already frames its command; with errorCorrection on,
      // SharedResources rewraps it in the checksum form.
      string reply = SharedResources.SendMessage(port, command, true, mode, errorCorrection);
      tl.LogMessage(command, reply);
      return reply;
    }

    public void SetupDialog()
    {
      using (SetupDialogForm F = new SetupDialogForm(tl))
      {
        if (F.ShowDialog() == DialogResult.OK)
          WriteProfile();
      }
    }

    public bool Connected
    {
      get { return port != null; }
      set
      {
        tl.LogMessage("Connected Set", value.ToString());
        // Setting the current state again does nothing, so one instance never counts the link
        // twice.
        if (value == Connected) return;
        if (!value)
        {
          SharedResources.Disconnect(port);
          port = null;
          return;
        }
        // The settings are read at connect time, so changes made while connected apply on the next
        // connect.
        string p = Port;
        if (string.IsNullOrEmpty(p) || !SharedResources.Connect(p, (SerialSpeed)baudRate, readTimeout, dtrControl))
          throw new NotConnectedException("Could not open OnStep on \"" + p + "\"");
        // Set before the checks, since Send throws while port is null.
        port = p;
        try
        {
          // A reply of 0 to :FA# means the controller has no focuser, and the connect is refused.
          if (Send(":FA#", SharedResources.responding.FixedBool) == "0") throw new DriverException("This driver requires a FOCUSER (Config.h)");
          // Example: startupMode 2 sends :FA2#, and any reply but 1 fails the connect. A
          // startupMode of 0, or any value outside 1 to 6, keeps the focuser already active.
          if (startupMode >= 1 && startupMode <= 6 && Send(":FA" + startupMode + "#", SharedResources.responding.FixedBool) != "1")
            throw new DriverException("OnStep has no focuser " + startupMode);
        }
        catch (Exception)
        {
          // Gives back this instance's count on the link, so a failed connect leaves no user
          // counted, then rethrows the original error.
          SharedResources.Disconnect(port);
          port = null;
          throw;
        }
      }
    }

    public bool Link { get { return Connected; } set { Connected = value; } }

    public string Description => driverDescription;

    public string DriverInfo => "OnStep focuser driver, version " + DriverVersion;

    public string DriverVersion
    {
      get
      {
        Version version = Assembly.GetExecutingAssembly().GetName().Version;
        return string.Format(Inv, "{0}.{1}", version.Major, version.Minor);
      }
    }

    public short InterfaceVersion => 3;

    public string Name => "OnStep Focuser";

    public ArrayList SupportedActions => new ArrayList();

    public string Action(string actionName, string actionParameters)
    {
      throw new ActionNotImplementedException(actionName);
    }

    /// <summary>
    /// Unless raw, the command is wrapped as :command#; None mode returns an empty string without
    /// reading.
    /// </summary>
    public void CommandBlind(string command, bool raw = false) => Send(raw ? command : ":" + command + "#", SharedResources.responding.None);

    public bool CommandBool(string command, bool raw = false) => Send(raw ? command : ":" + command + "#", SharedResources.responding.FixedBool) == "1";

    public string CommandString(string command, bool raw = false) => Send(raw ? command : ":" + command + "#", SharedResources.responding.FixedLong);

    public void Dispose()
    {
      Connected = false;
    }

    public bool Absolute => true;

    public void Halt()
    {
      Send(":FQ#", SharedResources.responding.None);
    }

    /// <summary>
    /// :FT# replies with one character; M means moving, and any other character counts as stopped.
    /// </summary>
    public bool IsMoving => Send(":FT#", SharedResources.responding.FixedBool) == "M";

    public int MaxIncrement => MaxStep;

    /// <summary>
    /// Replies are parsed with the invariant culture; a reply that isn't a number makes Convert
    /// throw FormatException.
    /// </summary>
    public int MaxStep => Convert.ToInt32(Send(":Fm#", SharedResources.responding.FixedLong), Inv);

    public void Move(int Position)
    {
      // A reply other than 1 is a refusal; the error then queries MaxStep to state the valid
      // range.
      if (Send(":FS" + Position.ToString(Inv) + "#", SharedResources.responding.FixedBool) != "1")
        throw new InvalidValueException("Move", Position.ToString(Inv), "0 to " + MaxStep);
    }

    public int Position => Convert.ToInt32(Send(":Fg#", SharedResources.responding.FixedLong), Inv);

    public double StepSize => Convert.ToDouble(Send(":Fu#", SharedResources.responding.FixedLong), Inv);

    /// <summary>Offered, as in the setup dialog, by firmware above 4.16 on a focuser without a DC motor.</summary>
    public bool TempCompAvailable => SharedResources.Version(port) > 416 && Send(":Fp#", SharedResources.responding.FixedBool) != "1";

    public bool TempComp
    {
      get { return Send(":Fc#", SharedResources.responding.FixedBool) == "1"; }
      set
      {
        // Only the setter checks availability. Example: firmware 4.16 gives Version 416, which is
        // not above 416, so setting throws PropertyNotImplementedException.
        if (!TempCompAvailable) throw new PropertyNotImplementedException("TempComp", true);
        if (Send(value ? ":Fc1#" : ":Fc0#", SharedResources.responding.FixedBool) != "1")
          throw new DriverException("OnStep refused temperature compensation " + (value ? "on" : "off"));
      }
    }

    public double Temperature => Convert.ToDouble(Send(":Ft#", SharedResources.responding.FixedLong), Inv);

    /// <summary>
    /// Missing values fall back to the given defaults, the same as the field initializers; a stored
    /// value that isn't a valid number or boolean makes Convert throw.
    /// </summary>
    internal static void ReadProfile()
    {
      using (Profile driverProfile = new Profile { DeviceType = "Focuser" })
      {
        // Needs tl, which the constructor creates just before calling this.
        tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, "Trace Level", string.Empty, "false"));
        comPort = driverProfile.GetValue(driverID, "COM Port", string.Empty, "");
        ipAddress = driverProfile.GetValue(driverID, "IP Address", string.Empty, "");
        baudRate = Convert.ToInt32(driverProfile.GetValue(driverID, "Baud Rate", string.Empty, "9600"));
        readTimeout = Convert.ToInt32(driverProfile.GetValue(driverID, "Read Timeout", string.Empty, "3"));
        startupMode = Convert.ToInt32(driverProfile.GetValue(driverID, "Startup Mode", string.Empty, "0"));
        dtrControl = Convert.ToBoolean(driverProfile.GetValue(driverID, "DTR Control", string.Empty, "true"));
        errorCorrection = Convert.ToBoolean(driverProfile.GetValue(driverID, "Error Correction", string.Empty, "false"));
      }
    }

    internal static void WriteProfile()
    {
      using (Profile driverProfile = new Profile { DeviceType = "Focuser" })
      {
        driverProfile.WriteValue(driverID, "Trace Level", tl.Enabled.ToString());
        driverProfile.WriteValue(driverID, "COM Port", comPort ?? "");
        driverProfile.WriteValue(driverID, "IP Address", ipAddress);
        driverProfile.WriteValue(driverID, "Read Timeout", readTimeout.ToString(Inv));
        driverProfile.WriteValue(driverID, "Startup Mode", startupMode.ToString(Inv));
        driverProfile.WriteValue(driverID, "DTR Control", dtrControl.ToString());
        driverProfile.WriteValue(driverID, "Error Correction", errorCorrection.ToString());
      }
    }
  }
}
