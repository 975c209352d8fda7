/*
 * Sends commands to the telescope controller as JSON objects and turns the replies into return
 * values for the driver. Every method builds a request with an "instruction" field and sends its
 * text through SharedResources.SendMessage. It drops the last character of the reply, parses the
 * rest, and accepts the reply only if it echoes the expected instruction. A null reply, a
 * mismatched instruction or any exception makes the method return false. The methods share no
 * state among themselves; Potocol_WorkMode is the only one that writes outside state,
 * TelescopeHardware.workMode. The file also declares a member-less marker attribute.
 */
using ASCOM.DeviceInterface;
using ASCOM.LocalServer;
using ASCOM.DalsaBex.Telescope;
using Newtonsoft.Json.Linq;
using System;

namespace ASCOM {
    /// <summary>
    /// Marker attribute with no data: it can go only on classes, at most once per class, and
    /// derived classes do not inherit it.
    /// </summary>
    [System.AttributeUsage(System.AttributeTargets.Class, Inherited = false, AllowMultiple = false)]
    public sealed class HardwareClassAttribute : System.Attribute
    {
        public HardwareClassAttribute() { }
    }
}

namespace ASCOM.DalsaBex.Telescope
{
    /// <summary>
    /// Every protocol method is static, so an instance carries no state and callers need not create
    /// one.
    /// </summary>
    class PtlJson
    {
        public PtlJson()
        { }

        ~PtlJson()
        { }

        /// <summary>
        /// Reads the controller's status in one round trip. True means a "status" reply arrived and
        /// every field present in it parsed; the out values are set field by field as they parse.
        /// </summary>
        public static bool Potocol_GetStatus(out int driverStatus, out double ra, out double dec, out double az, out double alt, out int voltage, out int home_pos)
        {
            // The outputs are zeroed before the try so that every return path, including the
            // catch, leaves them defined.
            driverStatus = 0; ra = 0; dec = 0; az = 0; alt = 0; voltage = 0; home_pos = 0;
            try
            {
                JObject joReq = new JObject();
                joReq.Add("instruction", "status");
                // A null reply skips parsing and the method returns false with all outputs still
                // zero.
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    // The final character of the reply is removed before parsing, so the JSON must
                    // end one character before the reply does. An empty reply makes Remove throw,
                    // and the catch turns that into false.
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    // If the reply has no "instruction" key, the indexer yields null and ToString
                    // throws, which the catch turns into false. Checking the echoed name rejects a
                    // reply meant for another command.
                    if (joResp != null && joResp["instruction"].ToString() == "status")
                    {
                        // Each field is optional, and an absent one keeps its zero. A present but
                        // unparseable field throws part way through. For example, if m_ra parses
                        // but m_dec is "x", ra keeps its parsed value while the method returns
                        // false.
                        if (joResp["driver_status"] != null)
                            driverStatus = int.Parse(joResp["driver_status"].ToString());
                        if (joResp["m_ra"] != null)
                            ra = double.Parse(joResp["m_ra"].ToString());
                        if (joResp["m_dec"] != null)
                            dec = double.Parse(joResp["m_dec"].ToString());
                        if (joResp["m_az"] != null)
                            az = double.Parse(joResp["m_az"].ToString());
                        if (joResp["m_alt"] != null)
                            alt = double.Parse(joResp["m_alt"].ToString());
                        if (joResp["voltage"] != null)
                            voltage = int.Parse(joResp["voltage"].ToString());
                        if (joResp["home_pos"] != null)
                            home_pos = int.Parse(joResp["home_pos"].ToString());
                        return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Sends "get_infor" with the UTC value as a decimal string and reads back the device name
        /// and firmware version.
        /// </summary>
        public static bool Potocol_GetInfor(long utcTime, double lat, out string drevieName, out string version)
        {
            drevieName = null; version = null;
            try
            {
                JObject joReq = new JObject();
                joReq.Add("instruction", "get_infor");
                joReq.Add("utc", utcTime.ToString());
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "get_infor")
                    {
                        // Both keys must be present. If only FIRMWARE_VER is missing, drevieName
                        // is already set when ToString throws, and the method still returns false.
                        drevieName = joResp["DEVICE_NAME"].ToString();
                        version = joResp["FIRMWARE_VER"].ToString();
                        return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Sets or reads the mount mode and stores the mode the controller reports as a number in
        /// TelescopeHardware.workMode.
        /// </summary>
        public static bool Potocol_WorkMode(string mode)
        {
            try
            {
                JObject joReq = new JObject { { "instruction", "work_mode" } };
                // A null mode sends only the instruction, which acts as a query. The mode in the
                // reply is still copied into workMode.
                if (mode != null)
                    joReq.Add(new JProperty("mode", mode ?? ""));
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "work_mode")
                    {
                        // The reply is mapped "AZ" to 0, "EQ" to 1 and "SKY" to 2; for example,
                        // "EQ" sets workMode to 1. Any other text returns false and leaves
                        // workMode unchanged. A missing "mode" key throws and also returns false.
                        switch (joResp["mode"].ToString())
                        {
                            case "AZ":
                                TelescopeHardware.workMode = 0;
                                break;
                            case "EQ":
                                TelescopeHardware.workMode = 1;
                                break;
                            case "SKY":
                                TelescopeHardware.workMode = 2;
                                break;
                            default:
                                return false;
                        }
                        return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Maps the driver's tracking rate onto the controller's speed codes: sidereal "1", solar
        /// "2", lunar "3", King "0".
        /// </summary>
        public static bool Potocol_TrackSpeed(DriveRates spd)
        {
            try
            {
                JObject joReq = new JObject { { "instruction", "track" } };

                switch (spd)
                {
                    case DriveRates.driveSidereal: joReq.Add(new JProperty("speed", "1")); break;
                    case DriveRates.driveSolar: joReq.Add(new JProperty("speed", "2")); break;
                    case DriveRates.driveLunar: joReq.Add(new JProperty("speed", "3")); break;
                    case DriveRates.driveKing: joReq.Add(new JProperty("speed", "0")); break;
                    // Any other DriveRates value adds no speed, so the request carries only the
                    // instruction.
                    default: break;
                }

                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "track")
                    {
                        // Only an exact "ok" status counts as success. A missing status key throws
                        // and yields false.
                        if (joResp["status"].ToString() != "ok")
                            return false;
                        return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Turns tracking on or off, or reads its state. onoff receives the state the controller
        /// reports either way.
        /// </summary>
        public static bool Potocol_TrackOn(bool rw, bool on, float lat, out bool onoff)
        {
            onoff = false;
            try
            {
                JObject joReq = new JObject { { "instruction", "track_on" } };
                // With rw false the request writes "1" or "0" plus the latitude. With rw true only
                // the bare instruction is sent, and on and lat are ignored.
                if (rw == false)
                {
                    if (on)
                        joReq.Add(new JProperty("onoff", "1"));
                    else
                        joReq.Add(new JProperty("onoff", "0"));
                    // Invariant culture keeps the decimal point fixed, so -33.5 is sent as "-33.5"
                    // whatever the machine's locale.
                    joReq.Add(new JProperty("latitude", lat.ToString(System.Globalization.CultureInfo.InvariantCulture)));
                }
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "track_on")
                    {
                        // bool.Parse accepts only "True" or "False", in any letter case. A reply
                        // value such as "1" throws, so the method returns false and onoff stays
                        // false.
                        onoff = bool.Parse(joResp["onoff"].ToString());
                        return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Writes or reads the guide factor and returns the controller's value in r_factor.
        /// </summary>
        public static bool Potocol_GuideFactor(int factor, out int r_factor)
        {
            r_factor = 0;
            try
            {
                JObject joReq = new JObject { { "instruction", "factor" } };
                // Values below 10 are written; for example, 5 sends fvalue "5", and negative
                // numbers also pass this test. 10 or more sends no fvalue, so the call only reads
                // the current factor.
                if (factor < 10) joReq.Add(new JProperty("fvalue", $"{factor}"));

                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "factor")
                    {
                        // Int16.Parse throws for text outside -32768..32767 or for non-integer
                        // text. The catch then returns false with r_factor still 0.
                        r_factor = Int16.Parse(joResp["fvalue"].ToString());
                        return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Sends a hand-controller key event, with all three numbers sent as strings. For example,
        /// dir 2, speed 5 and onoff 1 become "2", "5" and "1".
        /// </summary>
        public static bool Potocol_ManualKey(int dir, int speed, int onoff)
        {
            try
            {
                JObject joReq = new JObject();
                joReq.Add("instruction", "hand");
                joReq.Add("key", $"{dir}");
                joReq.Add("speed", $"{speed}");
                joReq.Add("act", $"{onoff}");
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "hand") {
                        if (joResp["status"].ToString() == "ok")
                            return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Unlike the "hand" command, the axis, speed and on/off values go out as JSON numbers,
        /// with speed as a floating-point number.
        /// </summary>
        public static bool Potocol_ManualMove(int axis, double speed, int onoff)
        {
            try
            {
                JObject joReq = new JObject();
                joReq.Add("instruction", "manual_move");
                joReq.Add("dir", axis);
                joReq.Add("speed", speed);
                joReq.Add("onoff", onoff);
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "manual_move")
                    {
                        if (joResp["status"].ToString() == "ok")
                            return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Starts a goto. Coordinates are sent as strings formatted with the invariant culture, so a
        /// period is always the decimal separator. Pressure and temperature are fixed
        /// at 1013.25 and 20.
        /// </summary>
        public static bool Potocol_GotoStar(Int16 star, string name, float ra, float dec, float lon, float lat, float ele)
        {
            try
            {
                JObject joReq = new JObject { { "instruction", "search" } };
                joReq.Add("idx", star);
                joReq.Add("name", name ?? "");
                joReq.Add("ra", ra.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? "");
                joReq.Add("dec", dec.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? "");
                joReq.Add("longitude", lon.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? "");
                joReq.Add("latitude", lat.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? "");
                joReq.Add("altitude", ele.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? "");
                joReq.Add("atm_pressure", "1013.25");
                joReq.Add("temp", "20");
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    // Any status other than "2" counts as an accepted goto. The key must still be
                    // present, or ToString throws and the method returns false.
                    if (joResp != null && joResp["instruction"].ToString() == "search") {
                        if(joResp["status"].ToString() != "2")
                            return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Sends a home or park request. A null mode omits the mode property, and success requires
        /// status "ok".
        /// </summary>
        public static bool Potocol_HomePark(string mode)
        {
            try
            {
                JObject joReq = new JObject { { "instruction", "home_park" } };
                if (mode != null)
                    joReq.Add(new JProperty("mode", mode ?? ""));

                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "home_park")
                    {
                        if(joResp["status"].ToString()== "ok") 
                            return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Sends a guide pulse. A null direction is sent as an empty string, and the duration goes
        /// out as a JSON integer.
        /// </summary>
        public static bool Potocol_GuidePulse(string dir, int Duration)
        {
            try
            {
                JObject joReq = new JObject();
                joReq.Add("instruction", "pulse");
                joReq.Add("dir", dir ?? "");
                joReq.Add("pulse", Duration);
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "pulse")
                    {
                        if (joResp["status"].ToString() == "ok")
                            return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Triggers the camera shutter with the duration sent as a JSON integer in "timer"; success
        /// requires status "ok".
        /// </summary>
        public static bool Potocol_CameraShutter(int Duration)
        {
            try
            {
                JObject joReq = new JObject();
                joReq.Add("instruction", "camera_shutter");
                joReq.Add("timer", Duration);
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "camera_shutter")
                    {
                        if (joResp["status"].ToString() == "ok")
                            return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Asks the controller for its maximum speed and returns it in spd. spd stays 0 on any
        /// failure.
        /// </summary>
        public static bool Potocol_SpeedMax(out double spd)
        {
            spd = 0;
            try
            {
                JObject joReq = new JObject { { "instruction", "max" } };
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "max")
                    {
                        // The value comes from an explicit conversion of the JToken itself, not
                        // from parsing its text. A value that cannot convert throws and the method
                        // returns false.
                        spd = (double)joResp["max_value"];
                        return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Sends longitude, latitude and elevation together as JSON floating-point numbers, not
        /// strings. The reply is matched against "site", the same name the three single-value
        /// setters below check.
        /// </summary>
        public static bool Potocol_Site(float lon, float lat, float elev)
        {
            try
            {
                JObject joReq = new JObject { { "instruction", "all_site" } };
                joReq.Add("longitude", lon);
                joReq.Add("latitude", lat);
                joReq.Add("elevation", elev);
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "site")
                    {
                        if (joResp["status"].ToString() == "ok")
                            return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Sends only the longitude as a JSON number; success needs a "site" reply with status
        /// "ok".
        /// </summary>
        public static bool Potocol_SiteLongitude(float lon)
        {
            try
            {
                JObject joReq = new JObject { { "instruction", "site_long" } };
                joReq.Add("longitude", lon);
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "site")
                    {
                        if (joResp["status"].ToString() == "ok")
                            return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Sends only the latitude as a JSON number and succeeds under the same "site"/"ok" rule as
        /// the other site setters.
        /// </summary>
        public static bool Potocol_SiteLatitude(float lat)
        {
            try
            {
                JObject joReq = new JObject { { "instruction", "site_lat" } };
                joReq.Add("latitude", lat);
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "site")
                    {
                        if (joResp["status"].ToString() == "ok")
                            return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }

        /// <summary>
        /// Sends only the elevation as a JSON number; any exception, including a missing status
        /// key, returns false.
        /// </summary>
        public static bool Potocol_SiteElevation(float elev)
        {
            try
            {
                JObject joReq = new JObject { { "instruction", "site_elev" } };
                joReq.Add("elevation", elev);
                string sResp = SharedResources.SendMessage(joReq.ToString());
                if (sResp != null)
                {
                    sResp = sResp.Remove(sResp.Length - 1, 1);
                    JObject joResp = JObject.Parse(sResp);
                    if (joResp != null && joResp["instruction"].ToString() == "site")
                    {
                        if (joResp["status"].ToString() == "ok")
                            return true;
                    }
                }
                return false;
            }
            catch (System.Exception) { return false; }
        }
    }
}
