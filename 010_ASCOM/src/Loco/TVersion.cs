/*
 * Reads a board's version reply and works out the board model, the role it plays and its firmware
 * number. Parse matches the "board:major.minor.patch description" form. Board 0 is resolved from
 * the description text by ParseLocoBoardMode, while boards 7 and 8 map to fixed models. The
 * properties then answer from the stored model, role and number, and IsValid needs both a known
 * model and a positive number. A reply that does not match leaves the previous result in place.
 */
using System;
using System.Text.RegularExpressions;

namespace Loco
{
	public class TVersion
	{
		#region Regular expressions

		/// <summary>
		/// Group 1 is the board id, groups 2 to 4 are the three version parts, and group 5 is the
		/// rest of the line after optional spaces.
		/// </summary>
		private static readonly Regex TVersionRegEx = new Regex(@"^(\d+):(\d+)\.(\d+)\.(\d+)\s*(.*)$", RegexOptions.Compiled);
		private static readonly Regex RelayRegEx = new Regex(@"^CaterpillarR\s+LOCo3mp\s+1\.0\s+REB\s+1\.0$", RegexOptions.Compiled);
		private static readonly Regex Beaver3mpRegEx = new Regex(@"^Beaver3mp\s+LOCo3mp\s+1\.0\s+None\s*Mode=(.*)$", RegexOptions.Compiled);
		private static readonly Regex CaterpillarSSRRegEx = new Regex(@"^CaterpillarSSR\s", RegexOptions.Compiled);
		private static readonly Regex StarlingRegEx = new Regex(@"^Starling\s", RegexOptions.Compiled);
		
		#endregion
		#region Local types

		private enum BoardModel
		{
			UNKNOWN = 0,
			BEAVER_2_2M,
			CATERPILLAR_3MP_RELAYS,
			BEAVER_3MP,
			CATERPILLAR_SSR,
			STARLING
		}

		private enum Role
		{
			UNKNOWN = 0,
			SHUTTER,
			ROTATOR
		}
		#endregion
		#region Instance variables

		private Role role;
		private BoardModel boardModel;
		private const int VERSION_IGNOREWEATHER = 113;
		/// <summary>
		/// -1 means no version has been parsed yet; a new instance is invalid because the model
		/// also starts as UNKNOWN.
		/// </summary>
		private int fwVersion = -1;
		
		#endregion
	
		public TVersion()
		{
			
		}

		public bool Parse(string tversion)
		{
			Match match = TVersionRegEx.Match(tversion);
			if (match.Success) {
				string BoardID = match.Groups[1].Value;

				// Only board 0 carries its model in the description; boards 7 and 8 share a model
				// and differ only in role.
				switch (BoardID) {
					case "0":
						string description = match.Groups[5].Value;
						ParseLocoBoardMode(description);
						break;
					case "7":
						boardModel = BoardModel.BEAVER_2_2M;
						role = Role.ROTATOR;
						break;
					case "8":
						boardModel = BoardModel.BEAVER_2_2M;
						role = Role.SHUTTER;
						break;
					default:
						boardModel = BoardModel.UNKNOWN;
						role = Role.UNKNOWN;
						break;
				}

				// The digits are joined as text, not added: "1.1.3" gives "113" and so 113, while
				// "1.10.0" gives 1100. Convert.ToInt16 throws if the joined number exceeds the
				// 16-bit range.
				if (boardModel != BoardModel.UNKNOWN) {
					fwVersion = Convert.ToInt16(
						match.Groups[2].Value +
						match.Groups[3].Value +
						match.Groups[4].Value);
				} else {
					// An unknown model always clears the version, so IsValid is false.
					fwVersion = -1;
				}
			}
			// Returns IsValid of the stored state, which after a failed match is the earlier
			// result.
			return IsValid;
		}

		/// <summary>
		/// A reply such as "0:0.0.0" with a known description gives version 0 and is still invalid.
		/// </summary>
		public bool IsValid => (fwVersion > 0 && boardModel != BoardModel.UNKNOWN);

		public bool RoleIsShutter => (role == Role.SHUTTER);

		public bool RoleIsRotator => (role == Role.ROTATOR);

		public bool IsCaterpillarR => (boardModel == BoardModel.CATERPILLAR_3MP_RELAYS);

		public bool IsBeaver2_2M => (boardModel == BoardModel.BEAVER_2_2M);

		public bool IsBeaver3MP => (boardModel == BoardModel.BEAVER_3MP);

		public bool IsCaterpillarSSR => (boardModel == BoardModel.CATERPILLAR_SSR);

		public bool IsStarling => (boardModel == BoardModel.STARLING);

		public bool CanEnableShutter => (boardModel == BoardModel.BEAVER_2_2M || boardModel == BoardModel.BEAVER_3MP);

		public int FwVersion => fwVersion;

		/// <summary>
		/// Beaver 3MP boards pass at any version; other boards need at least 113, so 112 is off and
		/// 120 is on.
		/// </summary>
		public bool IgnoreWeatherEnabled => ((FwVersion >= VERSION_IGNOREWEATHER) || IsBeaver3MP);

		public string FwVersionWithModel
		{
			get
			{
				// Caterpillar SSR, Starling and unknown models get the bare number, e.g. "113",
				// while Beaver 3MP gives "3MP-113".
				string rv = FwVersion.ToString();
				switch (boardModel) {
					case BoardModel.BEAVER_2_2M:
						rv = "2.2M-" + rv;
						break;
					case BoardModel.CATERPILLAR_3MP_RELAYS:
						rv = "R-" + rv;
						break;
					case BoardModel.BEAVER_3MP:
						rv = "3MP-" + rv;
						break;
				}
				return rv;
			}
		}

		private void ParseLocoBoardMode(string description)
		{
			// Order matters: the three fixed patterns are tried first and each returns, and only
			// after them is the state reset before the Beaver3mp match.
			if (RelayRegEx.IsMatch(description)) {
				boardModel = BoardModel.CATERPILLAR_3MP_RELAYS;
				// Actually, a Caterpillar controls either roof or dome but the driver treats it as a rotator
				role = Role.ROTATOR;
				return;
			}
			if (CaterpillarSSRRegEx.IsMatch(description)) {
				boardModel = BoardModel.CATERPILLAR_SSR;
				role = Role.ROTATOR;
				return;
			}
			if (StarlingRegEx.IsMatch(description)) {
				boardModel = BoardModel.STARLING;
				// Starling has a known model but no role, so both role checks are false while
				// IsValid can still be true.
				role = Role.UNKNOWN;
				return;
			}
			// Unknown so far...
			boardModel = BoardModel.UNKNOWN;
			role = Role.UNKNOWN;

			// The mode text is compared without regard to case; a mode other than Rot or Shut
			// keeps the BEAVER_3MP model with no role.
			Match match = Beaver3mpRegEx.Match(description);
			if (match.Success) {
				boardModel = BoardModel.BEAVER_3MP;
				string mode = match.Groups[1].Value;
				if (String.Equals(mode, "Rot", StringComparison.OrdinalIgnoreCase)) {
					role = Role.ROTATOR;
				}
				if (String.Equals(mode, "Shut", StringComparison.OrdinalIgnoreCase)) {
					role = Role.SHUTTER;
				}
			}
		}
	}
}
