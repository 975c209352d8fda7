/*
 * Keeps the observing site (latitude, longitude, elevation) in one shared ASCOM Transform, loads
 * it from the Telescope profile in the static constructor, and saves it back about a second after
 * the last change. Site values can also be read from the mount through a throttled serial command,
 * or sent to it with WriteHc. The same Transform converts coordinates: a caller sets one
 * coordinate pair, then reads the converted properties, which use the site stored at that moment.
 */
using System;
using ASCOM.Astrometry;
using ASCOM.Astrometry.NOVAS;
using ASCOM.Astrometry.AstroUtils;
using System.Threading;
using ASCOM.Utilities;

namespace ASCOM.ElbeRa
{
	static class Location
	{
		/// <summary>
		/// Holds both the site and the last coordinates set; every property here reads or writes
		/// it, so conversions use whatever site was stored last.
		/// </summary>
		static ASCOM.Astrometry.Transform.Transform transform = new Astrometry.Transform.Transform();
		static ThrottledMethod readHC;
		/// <summary>
		/// Created with no due time, so it does not fire until weakUpdate schedules it.
		/// </summary>
		static Timer timer = new Timer(updateTask);

		static Location()
		{
			// One command returns both values: latitude is decoded from byte 0 and longitude from
			// byte 4 of the reply. Assigning through the properties means a value that differs
			// also schedules a profile save.
			readHC = new ThrottledMethod("Location", TimeSpan.FromSeconds(20),
				delegate
				{
					byte[] resp = Serial.ScopeCommand(SynScanCommand.GetLocation);
					double response = ConvertSynScan.DecodeDegrees(resp, 0);
					Latitude = response;
					response = ConvertSynScan.DecodeDegrees(resp, 4);
					Longitude = response;
					Log.Message("ReadHC", "Lat {0}, Long {1}", Latitude, Longitude);
				});

			using (Profile profile = new Profile())
			{
				profile.DeviceType = "Telescope";
				ReadProfile(profile);
			}
		}

		internal static double Latitude
		{
			get
			{
				return transform.SiteLatitude;
			}
			set
			{
				// Exact comparison, so only a changed value updates the transform and restarts the
				// save delay.
				if (value != transform.SiteLatitude)
				{
					transform.SiteLatitude = value;
					weakUpdate();
				}
			}
		}

		internal static double Longitude
		{
			get
			{
				return transform.SiteLongitude;
			}
			set
			{
				if (value != transform.SiteLongitude)
				{
					transform.SiteLongitude = value;
					weakUpdate();
				}
			}
		}
		internal static double Elevation
		{
			get
			{
				return transform.SiteElevation;
			}
			set
			{
				if (value != transform.SiteElevation)
				{
					transform.SiteElevation = value;
					weakUpdate();
				}
			}
		}
		/// <summary>
		/// Writes the transform directly rather than through the properties, so loading the profile
		/// does not schedule a save. The defaults apply when a key is absent.
		/// </summary>
		private static void ReadProfile(Profile profile)
		{
			transform.SiteLatitude = profile.GetValue(ElbeRaMount.driverID, "SiteLatitude", 51.0);
			transform.SiteLongitude = profile.GetValue(ElbeRaMount.driverID, "SiteLongitude", -1.0);
			transform.SiteElevation = profile.GetValue(ElbeRaMount.driverID, "SiteElevation", 0.0);
		}

		private static void SaveProfile()
		{
			using (Profile profile = new Profile())
			{
				profile.DeviceType = "Telescope";
				profile.WriteValue(ElbeRaMount.driverID, "SiteLatitude", transform.SiteLatitude);
				profile.WriteValue(ElbeRaMount.driverID, "SiteLongitude", transform.SiteLongitude);
				profile.WriteValue(ElbeRaMount.driverID, "SiteElevation", transform.SiteElevation);
			}
		}

		/// <summary>
		/// Sends latitude and longitude only when ElbeRaMount.HcMinimumOrMore holds; elevation is
		/// not sent.
		/// </summary>
		internal static void WriteHc()
		{
			if (ElbeRaMount.HcMinimumOrMore)
			{
				Log.Message("WriteHc", "Lat {0}, Long {1}", Latitude, Longitude);

				byte[] resp = Serial.ScopeCommand(SynScanCommand.SetLocation,
					ConvertSynScan.EncodeDegrees(transform.SiteLatitude),
					ConvertSynScan.EncodeDegrees(transform.SiteLongitude));
			}
		}

		internal static void Update()
		{
			readHC.Update(false);
		}

		internal static void SetTopocentric(double rightAscension, double declination)
		{
			transform.SetTopocentric(rightAscension, declination);
		}

		internal static void SetJ2000(double rightAscension, double declination)
		{
			transform.SetJ2000(rightAscension, declination);
		}

		internal static double ElevationTopocentric
		{
			get
			{
				return transform.ElevationTopocentric;
			}
		}

		internal static double AzimuthTopocentric
		{
			get
			{
				return transform.AzimuthTopocentric;
			}
		}

		internal static void SetAzimuthElevation(double azimuth, double elevation)
		{
			transform.SetAzimuthElevation(azimuth, elevation);
		}
		internal static double RATopocentric
		{
			get
			{
				return transform.RATopocentric;
			}
		}

		internal static double DECTopocentric
		{
			get
			{
				return transform.DECTopocentric;
			}
		}

		internal static double RAJ2000
		{
			get
			{
				return transform.RAJ2000;
			}
		}

		internal static double DecJ2000
		{
			get
			{
				return transform.DecJ2000;
			}
		}

		static void updateTask(object state)
		{
			SaveProfile();
			Log.Message("UpdateLocation", "done");
		}

		/// <summary>
		/// Restarts a one-shot 1000 ms countdown, and each call pushes it back. Setting latitude
		/// and then longitude 0.5 s apart gives a single save about 1 s after the second change.
		/// </summary>
		static void weakUpdate()
		{
			timer.Change(1000, Timeout.Infinite);
		}
	}
}
