using System;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace ASCOM.HUBOI
{
    /// <summary>
    /// The Hubo-i server's main window. It owns the serial link to the mount: it sends the driver's commands
    /// (RainbowWrite and the named actions) and, while a client is connected, reads the mount's state twice a second
    /// into SharedResources and shows it. Every command gets one reply ending in '#': a value, or "1" done and "0"
    /// refused.
    /// </summary>
    public partial class frmMain : Form
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        readonly Serial serial = new Serial();
        readonly object link = new object();        // one command and its reply at a time, a whole poll at once
        readonly Util util = new Util();
        Thread poll;
        volatile bool polling;
        bool tracking;

        public frmMain()
        {
            InitializeComponent();
        }

        /// <summary>First client connected: opens the port that the Profile names and starts reading the mount.</summary>
        public void updateStart()
        {
            lock (link)
            {
                try
                {
                    serial.PortName = Telescope.comPort;
                    serial.Connected = true;
                    UpdateStatus();
                }
                catch (Exception e)
                {
                    serial.Connected = false;
                    throw new NotConnectedException("No Hubo-i mount answers on " + Telescope.comPort + ": " + e.Message, e);
                }
            }
            polling = true;
            poll = new Thread(Poll) { IsBackground = true, Name = "Hubo-i status" };
            poll.Start();
        }

        /// <summary>Brings the window forward on its own thread: a client that hosts the driver calls from its own.</summary>
        public new void Activate()
        {
            if (InvokeRequired)
                BeginInvoke(new Action(base.Activate));
            else
                base.Activate();
        }

        /// <summary>Last client gone: stops reading and closes the port.</summary>
        public void UpdateStop()
        {
            polling = false;
            poll?.Join();
            lock (link)
                serial.Connected = false;
            ShowStatus();
        }

        void Poll()
        {
            while (polling)
            {
                try
                {
                    lock (link)
                        UpdateStatus();
                    ShowStatus();
                }
                catch (Exception e)
                {
                    SharedResources.tl.LogMessage("Poll", e.Message);
                }
                Thread.Sleep(500);
            }
        }

        /// <summary>
        /// Reads the mount's state: ":GU#" gives seven digits (slewing, parked, at home, tracking, guiding, side of
        /// the pier 0 east / 1 west, tracking rate 1 sidereal / 2 solar / 3 lunar), then position, RA axis angle and
        /// the speeds. The flags are set last: a slew that waits for the mount sees the position where it ended.
        /// </summary>
        void UpdateStatus()
        {
            string status = RainbowWrite(":GU#");
            SharedResources.ra = Number(":GR#");
            SharedResources.dec = Number(":GD#");
            SharedResources.alt = Number(":GA#");
            SharedResources.az = Number(":GZ#");
            SharedResources.dbRaAxisAngle = Number(":GX#");
            SharedResources.nSlewSpeed1 = (int)Number(":Cu1#");
            SharedResources.nSlewSpeed3 = (int)Number(":Cu3#");
            SharedResources.dbSlewSpeed1Deg = Convert.ToDouble(SharedResources.nSlewSpeed1) * 15 / 3600;
            SharedResources.dbSlewSpeed2Deg = Number(":Cu2#") * 15 / 3600;
            SharedResources.dbSlewSpeed3Deg = Convert.ToDouble(SharedResources.nSlewSpeed3) * 15 / 3600;
            SharedResources.nPierSide = status[5] - '0';
            SharedResources.nTrackingRate = status[6] - '0';
            tracking = status[3] == '1';
            SharedResources.bIsAtHome = status[2] == '1';
            SharedResources.bIsPark = status[1] == '1';
            SharedResources.bIsPulseGuiding = status[4] == '1';
            SharedResources.bIsSlewing = status[0] == '1';
        }

        void ShowStatus()
        {
            if (!IsHandleCreated)
                return;
            bool connected = serial.Connected;
            BeginInvoke(new Action(() =>
            {
                lblPort.Text = connected ? Telescope.comPort : "Not connected";
                lblRa.Text = connected ? util.HoursToHMS(SharedResources.ra) : "";
                lblDec.Text = connected ? util.DegreesToDMS(SharedResources.dec, "° ", "' ", "\"") : "";
                lblAltAz.Text = connected ? SharedResources.alt.ToString("0.00", Inv) + "° / " + SharedResources.az.ToString("0.00", Inv) + "°" : "";
                lblState.Text = !connected ? "" : SharedResources.bIsPark ? "Parked" : SharedResources.bIsSlewing ? "Slewing"
                    : tracking ? "Tracking" : "Stopped";
                lblPier.Text = connected ? (SharedResources.nPierSide == 0 ? "East" : "West") : "";
            }));
        }

        /// <summary>Sends one command and gives back the mount's reply without its '#'.</summary>
        public string RainbowWrite(string command)
        {
            lock (link)
            {
                serial.ClearBuffers();
                serial.Transmit(command);
                string reply = serial.ReceiveTerminated("#");
                return reply.Substring(0, reply.Length - 1);
            }
        }

        double Number(string query) => double.Parse(RainbowWrite(query), Inv);

        static string Signed(double value) => value.ToString("+0.000000;-0.000000", Inv);

        void Expect(string command, string refused)
        {
            if (RainbowWrite(command) != "1")
                throw new InvalidOperationException(refused);
        }

        public void AbortSlew()
        {
            lock (link)
            {
                RainbowWrite(":Q#");
                SharedResources.bIsSlewing = false;
            }
        }

        public void FindHome()
        {
            lock (link)
            {
                Expect(":hF#", "The mount does not go home while parked");
                SharedResources.bIsSlewing = true;
            }
        }

        /// <summary>The guide speed, ":Cu0#" times the sidereal rate, in degrees a second.</summary>
        public double GetGuideSpeed()
        {
            return Number(":Cu0#") * 15 / 3600;
        }

        public void SetGuideRate(double rate)
        {
            if (RainbowWrite(":Cu0=" + (rate * 3600 / 15).ToString("0.0", Inv) + "#") != "1")
                throw new InvalidValueException("GuideRate", rate.ToString(Inv), "0.1 to 0.9 times the sidereal rate (0.00042 to 0.00375 degrees a second)");
        }

        public bool GetIsTracking()
        {
            return tracking;
        }

        public void SetTracking(bool on)
        {
            lock (link)
            {
                Expect(on ? ":Te#" : ":Td#", "The mount does not track while parked");
                tracking = on;
            }
        }

        public int GetSideOfPier()
        {
            return SharedResources.nPierSide;
        }

        /// <summary>1: the next goto takes the other side of the pier than its target calls for; 0: the usual side.</summary>
        public void SetForceFlip(int flip)
        {
            Expect(":Sf" + flip + "#", "The mount refused the flip setting " + flip);
        }

        /// <summary>A goto takes the side of the pier that its target's hour angle calls for: a flip that SideOfPier
        /// forced is cleared.</summary>
        public void DeterminePierFlip()
        {
            SetForceFlip(0);
        }

        public void Park()
        {
            lock (link)
            {
                Expect(":hP#", "The mount refused to park");
                SharedResources.bIsSlewing = true;
            }
        }

        public void Unpark()
        {
            lock (link)
            {
                Expect(":hU#", "The mount refused to unpark");
                SharedResources.bIsPark = false;
            }
        }

        public void SetPark()
        {
            Expect(":hS#", "The mount refused the park position");
        }

        /// <summary>A pulse north, south, east or west (0 to 3) of the given milliseconds at the guide speed.</summary>
        public void PulseGuide(int direction, int duration)
        {
            if (direction < 0 || direction > 3)
                throw new InvalidValueException("PulseGuide", direction.ToString(), "0 to 3");
            lock (link)
            {
                Expect(":Mg" + "nsew"[direction] + duration.ToString("0000", Inv) + "#", "The mount does not guide while parked or moving");
                SharedResources.bIsPulseGuiding = true;
            }
        }

        public double SiteLatitudeGet()
        {
            return Number(":Gt#");
        }

        public double SiteLongitudeGet()
        {
            return Number(":Gg#");
        }

        public void SetSiteLatitude(double latitude)
        {
            Expect(":St" + Signed(latitude) + "#", "The mount refused the latitude");
        }

        public void SetSiteLongitude(double longitude)
        {
            Expect(":Sg" + Signed(longitude) + "#", "The mount refused the longitude");
        }

        public void SlewToAltAzAsync(double azimuth, double altitude)
        {
            lock (link)
            {
                Expect(":Sz" + Signed(azimuth) + "#", "The mount refused the azimuth");
                Expect(":Sa" + Signed(altitude) + "#", "The mount refused the altitude");
                Expect(":MA#", "The mount refused the slew");
                SharedResources.bIsSlewing = true;
            }
        }

        /// <summary>A goto to the target in SharedResources; the mount refuses one below the horizon.</summary>
        public void SlewToTargetAsync()
        {
            lock (link)
            {
                SendTarget();
                Expect(":MS#", "The mount refused the slew: the target is below the horizon");
                SharedResources.bIsSlewing = true;
            }
        }

        public void SyncToTarget()
        {
            lock (link)
            {
                SendTarget();
                Expect(":CM#", "The mount refused the sync");
            }
        }

        void SendTarget()
        {
            Expect(":Sr" + SharedResources.dbTargetRA.ToString("0.000000", Inv) + "#", "The mount refused the target's right ascension");
            Expect(":Sd" + Signed(SharedResources.dbTargetDEC) + "#", "The mount refused the target's declination");
        }
    }
}
