/*
 * Holds the telescope's aperture, focal length and central obstruction, loaded from the Telescope
 * profile in the static constructor. A setter that changes a value restarts a one-second one-shot
 * timer, so a burst of changes is written back as one profile save. ApertureArea derives the clear
 * area from the two diameters.
 */
using System;
using ASCOM.Utilities;
using System.Threading;

namespace ASCOM.ElbeRa
{
	static class Optics
	{
		private static double diameter;
		private static double focalLength;
		private static double obstructionDiameter;
		/// <summary>
		/// Has no due time at creation; it fires only after weakUpdate sets one.
		/// </summary>
		private static Timer timer = new Timer(updateTask);

		static Optics()
		{
			using (Profile profile = new Profile())
			{
				profile.DeviceType = "Telescope";
				ReadProfile(profile);
			}
		}

		internal static double ApertureDiameter
		{
			get
			{
				return diameter;
			}
			set
			{
				if (value != diameter)
				{
					diameter = value;
					weakUpdate();
				}
			}
		}
		internal static double FocalLength
		{
			get
			{
				return focalLength;
			}
			set
			{
				if (value != focalLength)
				{
					focalLength = value;
					weakUpdate();
				}
			}
		}
		internal static double ObstructionDiameter
		{
			get
			{
				return obstructionDiameter;
			}
			set
			{
				if (value != obstructionDiameter)
				{
					obstructionDiameter = value;
					weakUpdate();
				}
			}
		}

		/// <summary>
		/// Aperture area of clear (unobstructed) aperture (m^2)
		/// </summary>
		internal static double ApertureArea
		{
			get
			{
				double r1 = ApertureDiameter / 2;
				double r2 = ObstructionDiameter / 2;
				// Dividing by 1,000,000 turns mm² into m² when the diameters are in mm. With the
				// defaults 150 and 75: π·(75² − 37.5²) = π·4218.75 ≈ 13253.6, giving ≈ 0.01325.
				double a = Math.PI * (r1 * r1 - r2 * r2) / 1000000;
				Log.Message("ApertureArea", "Get {0}", a);
				return a;
			}
		}

		private static void ReadProfile(Profile profile)
		{
			diameter = profile.GetValue(ElbeRaMount.driverID, "ApertureDiameter", 150.0);
			focalLength = profile.GetValue(ElbeRaMount.driverID, "FocalLength", 1350.0);
			obstructionDiameter = profile.GetValue(ElbeRaMount.driverID, "ObstructionDiameter", 75.0);

		}

		private static void SaveProfile()
		{
			// Exceptions are logged rather than rethrown, so they do not escape the timer
			// callback.
			try
			{
				using (Profile profile = new Profile())
				{
					profile.DeviceType = "Telescope";
					profile.WriteValue(ElbeRaMount.driverID, "ApertureDiameter", ApertureDiameter);
					profile.WriteValue(ElbeRaMount.driverID, "FocalLength", FocalLength);
					profile.WriteValue(ElbeRaMount.driverID, "ObstructionDiameter", ObstructionDiameter);
				}
			}
			catch (Exception e)
			{
				Log.Issue("Optics.SaveProfile", "Exception {0}", e);
			}
		}

		static void updateTask(object state)
		{
			SaveProfile();
			Log.Message("updateOptics", "done");
		}

		static void weakUpdate()
		{
			timer.Change(1000, Timeout.Infinite);
		}
	}
}
