/*
 * Exposes a native camera library to managed code. Constants, enums and sequential structs mirror
 * the native data layouts, and each native entry point is imported twice: once from a 32-bit DLL
 * and once from a 64-bit DLL. A wrapper instance decides at construction which of each pair it
 * will call, based on the process pointer size. Its instance methods forward to that import and
 * return the native status code unchanged. Scan is the exception: it turns failure into an empty
 * array, and the ids it returns are the first argument of most other calls. The static helpers
 * turn enum values into short labels, with an "Unknown (n)" fallback.
 */
using System;
using System.Runtime.InteropServices;

namespace Zaldelio.SDK
{
	/// <summary>
	/// Holds no per-camera state; the only instance field is the bitness flag, so one instance can
	/// drive any number of cameras by id.
	/// </summary>
	public class AOCameraWrapper
	{
		// protocol characteristics

		public const int	AO_CAMERA_API_VERSION = 1;
		/// <summary>
		/// Length of the id buffer that Scan hands to the native scan. The count the native side
		/// reports must not exceed it, or the Array.Copy in Scan throws.
		/// </summary>
		public const int	AO_CAMERA_MAX_NUM = 128;
		public const int	AO_CAMERA_DEVICE_LEN = 256;
		/// <summary>
		/// These lengths are the SizeConst values of the inline byte arrays, so changing one shifts
		/// every later field of the native struct. The string overload of SetFriendlyName uses a
		/// 33-byte buffer, one more than this name length, so 32 characters are always followed by
		/// a zero byte.
		/// </summary>
		public const int	AO_CAMERA_NAME_LEN = 32;
		public const int	AO_CAMERA_VERSION_LEN = 32;
		public const int	AO_CAMERA_SN_LEN = 32;

		// type definitions

		public enum AOReturn
		{
			/// <summary>
			/// The explicit and implied values matter because the native functions return a plain
			/// int that is read as this enum: INVALID_ID is 1 and so on up to FAULT at 11.
			/// </summary>
			AO_SUCCESS	= 0,
			AO_ERROR_INVALID_ID,
			AO_ERROR_INVALID_PARAMETER,
			AO_ERROR_INVALID_STATE,
			AO_ERROR_BUFFER_TOO_SMALL,
			AO_ERROR_COMMUNICATION,
			AO_ERROR_TIMEOUT,
			AO_ERROR_BUSY,
			AO_ERROR_NULL_POINTER,
			AO_ERROR_OUT_OF_RESOURCE,
			AO_ERROR_NOT_IMPLEMENTED,
			AO_ERROR_FAULT,
			/// <summary>
			/// UNKNOWN jumps to 64, so codes 12 through 63 have no name and show only as numbers
			/// when printed.
			/// </summary>
			AO_ERROR_UNKNOWN	= 64,
		}

		/// <summary>
		/// Used in place of C# bool in structs and parameters so that each flag travels as a 4-byte
		/// integer, 0 or 1, matching the native layout.
		/// </summary>
		public enum AOBool
		{
			AO_FALSE	= 0,
			AO_TRUE
		}

		public enum AOCameraType
		{
			AO_CAMERA_TYPE_GUIDING	= 0,
			AO_CAMERA_TYPE_PLANETARY,
			AO_CAMERA_TYPE_DEEPSKY
		}

		public enum AOCameraBayerPattern
		{
			AO_CAMERA_BAYER_RGGB	= 0,
			AO_CAMERA_BAYER_GBRG,
			AO_CAMERA_BAYER_GRBG,
			AO_CAMERA_BAYER_BGGR,
			/// <summary>
			/// NONE sits at 0x80, outside the 0..3 range of the real patterns, which is why
			/// BayerPatternToString tests it separately from its table.
			/// </summary>
			AO_CAMERA_BAYER_NONE	= 0x80
		}

		public enum AOCameraPixelFormat
		{
			AO_CAMERA_PIXEL_RAW8	= 0,
			AO_CAMERA_PIXEL_RAW16,
			AO_CAMERA_PIXEL_RGB24
		}

		public enum AOCameraGuideDirection
		{
			AO_CAMERA_GUIDE_NORTH	= 0,
			AO_CAMERA_GUIDE_SOUTH,
			AO_CAMERA_GUIDE_EAST,
			AO_CAMERA_GUIDE_WEST
		}

		public enum AOCameraStatus
		{
			AO_CAMERA_STATUS_CLOSED		= 0,
			AO_CAMERA_STATUS_IDLE,
			AO_CAMERA_STATUS_EXPOSURING
		}

		public enum AOCameraCtrlType
		{
			AO_CAMERA_CTRL_TYPE_INTEGER	= 0,
			AO_CAMERA_CTRL_TYPE_BOOLEAN
		}

		public enum AOCameraCtrlID
		{
			AO_CAMERA_CTRL_ID_BASE	= 0,
			/// <summary>
			/// GAIN shares value 0 with BASE, so Enum.ToString on a value of 0 may print either
			/// name.
			/// </summary>
			AO_CAMERA_CTRL_ID_GAIN = 0,
			AO_CAMERA_CTRL_ID_EXPOSURE,
			AO_CAMERA_CTRL_ID_OFFSET,
			AO_CAMERA_CTRL_ID_USB_SPEED,
			AO_CAMERA_CTRL_ID_MONO_BIN,
			AO_CAMERA_CTRL_ID_WHITE_BALANCE_R,
			AO_CAMERA_CTRL_ID_WHITE_BALANCE_B,
			AO_CAMERA_CTRL_ID_AUTO_WHITE_BALANCE,
			AO_CAMERA_CTRL_ID_GAMMA,
			AO_CAMERA_CTRL_ID_FLIP_ROTATE,
			AO_CAMERA_CTRL_ID_EGAIN,
			AO_CAMERA_CTRL_ID_BITDEPTH,
			AO_CAMERA_CTRL_ID_FAN,
			AO_CAMERA_CTRL_ID_WARM,
			AO_CAMERA_CTRL_ID_COOLER,
			AO_CAMERA_CTRL_ID_POWER_PERCENT,
			AO_CAMERA_CTRL_ID_TARGET_TEMPERATURE,
			AO_CAMERA_CTRL_ID_TEMPERATURE,
			AO_CAMERA_CTRL_ID_AMBIENT_TEMPERATURE,
			AO_CAMERA_CTRL_ID_AMBIENT_HUMIDITY,
			AO_CAMERA_CTRL_ID_AUTO_GAIN,
			AO_CAMERA_CTRL_ID_AUTO_EXPOSURE,
			AO_CAMERA_CTRL_ID_MAX_GAIN,
			AO_CAMERA_CTRL_ID_MAX_EXPOSURE,
			AO_CAMERA_CTRL_ID_TARGET_BRIGHTNESS,
			/// <summary>
			/// END follows TARGET_BRIGHTNESS and so equals 25, one past the last real id. A loop
			/// from BASE while below END visits ids 0 through 24.
			/// </summary>
			AO_CAMERA_CTRL_ID_END
		}

		/// <summary>
		/// Two 32-bit unsigned fields, 8 bytes in all, laid out exactly as declared so the header
		/// that embeds it keeps the native layout.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct AOTimestamp
		{
			public uint	sec;		// sec since 00:00:00 of January 1, 1970 UTC
			public uint	usec;
		}

		/// <summary>
		/// Filled by GetInfo through an out parameter. Because the layout is sequential and every
		/// array is ByValArray, the fields are copied inline in declaration order, so reordering,
		/// retyping or resizing any field breaks the copy. The byte arrays hold raw bytes; turning
		/// them into text is left to the caller.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct AOCameraInfo
		{
			public int		id;						// camera ID for opening & controlling, valid only after scanning available cameras
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = AO_CAMERA_DEVICE_LEN)]
			public byte[]	device;					// camera device name
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = AO_CAMERA_NAME_LEN)]
			public byte[]	name;					// camera name
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = AO_CAMERA_NAME_LEN)]
			public byte[]	sensorName;				// sensor name
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = AO_CAMERA_NAME_LEN)]
			public byte[]	friendlyName;			// friendly name
			public int		maxWidth;				// max image width (in unit of pixel)
			public int		maxHeight;				// max image height (in unit of pixel)
			public int		unityGain;				// gain at which read noise and full well are estiamted
			public int		fullWell;				// full well used to estimate dynamic range (=read noise/full well)
			public int		numOfReadoutMode;		// number of valid readout mode
			public AOCameraType			cameraType;				// camera type
			public AOCameraBayerPattern	bayerPattern;			// bayer pattern (AO_CAMERA_BAYER_NONE for monochrome camera)
			/// <summary>
			/// Each of the 8 entries is an enum-sized integer, so this array occupies 32 bytes of
			/// the native struct, not 8.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
			public AOBool[]		binnings;		// indicates if each bin is supported
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
			public AOBool[]		pixelFormats;	// indicates if each pixel format is supported
			public AOBool		mono;			// is monochrome or not? (true for monochrome, false for non)
			public AOBool		usb3;			// is supporting USB 3.0? (true for supporting,false for non)
			public AOBool		st4;			// has ST-4 guiding port?
			public float		pixelSize;		// effective pixel size, in unit of um
			public float		sensorWidth;	// sensor width in mm, usually image area plus overscan area (may have black pixel)
			public float		sensorHeight;	// sensor height in mm, usually image area plus overscan area (may have black pixel)
			public float		sensorDiagonal;	// sensor diagonal in mm
			public float		backFocus;		// distance between mechanical mounting plane and sensor plane (infinite focus distance), in mm
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = AO_CAMERA_VERSION_LEN)]
			public byte[]	fpgaVersion;	// major.minor.patch
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = AO_CAMERA_VERSION_LEN)]
			public byte[]	firmwareVersion;// major.minor.build
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = AO_CAMERA_SN_LEN)]
			public byte[]	serialNumber;	// serial number of cameras, might be empty
			/// <summary>
			/// The padding must keep its size even though nothing here reads it, since it is part
			/// of the native struct length.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
			public byte[]	reserved;
		}

		/// <summary>
		/// Passed by ref to QueryReadoutMode, so whatever the caller puts in it is copied to the
		/// native side and the results come back in the same struct.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct AOCameraReadoutMode
		{
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = AO_CAMERA_NAME_LEN)]
			public byte[]	name;					// readout mode name
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
			public byte[]	description;			// readout mode desc
			public int		maxWidth;				// max image width (in unit of pixel)
			public int		maxHeight;				// max image height (in unit of pixel)
			public int		unityGain;				// gain at which read noise and full well are estiamted
			public int		fullWell;				// full well used to estimate dynamic range (=read noise/full well)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
			public byte[]	reserved;
		}

		/// <summary>
		/// Also passed by ref, to QueryCtrl. Fields set by the caller travel to the native side,
		/// and the native answer overwrites the struct on return.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct AOCameraCtrl
		{
			public AOCameraCtrlID		id;			// camera control id
			public AOCameraCtrlType		type;		// camera control type
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
			public byte[]				name;		// control name
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
			public byte[]				description;// control description
			public int					minimum;	// control minimum if type is integer
			public int					maximum;	// control maximum if type is integer
			public int					idefault;	// control default value
			public AOBool				valid;		// is valid
			public AOBool				breadonly;	// is read-only
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
			public byte[]				reserved;
		}

		/// <summary>
		/// Goes in by ref through SetFormat and comes back by out through GetFormat; both sides use
		/// the same field order.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct AOCameraFormat
		{
			public int					left;		// top-left position
			public int					top;
			public int					width;		// width in unit of pixel
			public int					height;		// height in unit of pixel
			public AOCameraPixelFormat	pixelFormat;// pixel format
			public int					binning;	// binning
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
			public byte[]				reserved;
		}

		/// <summary>
		/// Returned alongside every frame through GetFrame's out parameter; the embedded timestamp
		/// is copied inline, not by pointer.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct AOCameraFrameHeader
		{
			public uint		sequence;				// sequence number of image, usually monotonic increased
			public AOTimestamp	ts;					// image timestamp
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
			public byte[]	reserved;				// reserved
		}

		// function definitions

		private bool x64;

		/// <summary>
		/// Each pair shares one EntryPoint and differs only in the DLL name, and the 64 suffix
		/// exists only on the managed side. DllImport loads a library on the first call that needs
		/// it, so a DLL is loaded only when one of its imports is called. The wrapper's methods
		/// call only the import matching the process bitness.
		/// </summary>
		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraScan", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraScan(out Int32 number, [Out][In] int[] ids);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraScan", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraScan64(out Int32 number, [Out][In] int[] ids);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraGetInfo", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetInfo( Int32 id, out AOCameraInfo info);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraGetInfo", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetInfo64( Int32 id, out AOCameraInfo info);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraOpen", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraOpen(Int32 id);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraOpen", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraOpen64(Int32 id);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraClose", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraClose(Int32 id);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraClose", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraClose64(Int32 id);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraQueryCtrl", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraQueryCtrl(Int32 id, ref AOCameraCtrl ctrl);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraQueryCtrl", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraQueryCtrl64(Int32 id, ref AOCameraCtrl ctrl);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraGetCtrl", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetCtrl(Int32 id, AOCameraCtrlID ctrlid, out Int32 value);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraGetCtrl", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetCtrl64(Int32 id, AOCameraCtrlID ctrlid, out Int32 value);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraSetCtrl", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraSetCtrl(Int32 id, AOCameraCtrlID ctrlid, Int32 value);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraSetCtrl", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraSetCtrl64(Int32 id, AOCameraCtrlID ctrlid, Int32 value);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraQueryReadoutMode", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraQueryReadoutMode(Int32 id, ref AOCameraReadoutMode mode, Int32 index);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraQueryReadoutMode", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraQueryReadoutMode64(Int32 id, ref AOCameraReadoutMode mode, Int32 index);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraGetReadoutMode", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetReadoutMode(Int32 id, out Int32 index);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraGetReadoutMode", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetReadoutMode64(Int32 id, out Int32 index);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraSetReadoutMode", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraSetReadoutMode(Int32 id, Int32 index);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraSetReadoutMode", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraSetReadoutMode64(Int32 id, Int32 index);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraSetFormat", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraSetFormat(Int32 id, ref AOCameraFormat format);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraSetFormat", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraSetFormat64(Int32 id, ref AOCameraFormat format);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraGetFormat", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetFormat(Int32 id, out AOCameraFormat format);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraGetFormat", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetFormat64(Int32 id, out AOCameraFormat format);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraStartCapture", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraStartCapture(Int32 id, AOBool snapshot);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraStartCapture", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraStartCapture64(Int32 id, AOBool snapshot);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraStopCapture", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraStopCapture(Int32 id);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraStopCapture", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraStopCapture64(Int32 id);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraGetStatus", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetStatus(Int32 id, out AOCameraStatus status);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraGetStatus", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetStatus64(Int32 id, out AOCameraStatus status);

		/// <summary>
		/// The buffer and its length are passed separately. The marshaller does not check len
		/// against buf.Length, so callers must keep len within the array.
		/// </summary>
		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraGetFrame", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetFrame(Int32 id, out AOCameraFrameHeader header, [Out] [In] byte[] buf, Int32 len, UInt32 ms);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraGetFrame", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetFrame64(Int32 id, out AOCameraFrameHeader header, [Out] [In] byte[] buf, Int32 len, UInt32 ms);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraGuide", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGuide(Int32 id, AOCameraGuideDirection dir, Int32 duration);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraGuide", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGuide64(Int32 id, AOCameraGuideDirection dir, Int32 duration);

		/// <summary>
		/// No length travels with the array here, so the caller must size it for whatever the
		/// native side writes.
		/// </summary>
		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraGetFriendlyName", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetFriendlyName(Int32 id, [Out] [In] byte[] name);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraGetFriendlyName", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetFriendlyName64(Int32 id, [Out] [In] byte[] name);

		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraSetFriendlyName", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraSetFriendlyName(Int32 id, [Out] [In] byte[] name);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraSetFriendlyName", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraSetFriendlyName64(Int32 id, [Out] [In] byte[] name);

		/// <summary>
		/// Like the name calls, the version buffer carries no length, so sizing it is the caller's
		/// responsibility.
		/// </summary>
		[DllImport(@"AOCamera.dll", EntryPoint = "AOCameraGetSDKVersion", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetSDKVersion([Out] [In] byte[] version);

		[DllImport(@"AOCamera64.dll", EntryPoint = "AOCameraGetSDKVersion", CallingConvention = CallingConvention.Cdecl)]
		static extern AOReturn
		AOCameraGetSDKVersion64([Out] [In] byte[] version);

		// static methods

		public static string TypeToString(AOCameraType t)
		{
			// An enum can hold any int, so the range check guards the table index. A value of 5
			// returns "Unknown (5)" instead of throwing IndexOutOfRangeException.
			string[] table = { "GUIDING", "PLANETARY", "DEEPSKY" };
			if (t >= AOCameraType.AO_CAMERA_TYPE_GUIDING && t <= AOCameraType.AO_CAMERA_TYPE_DEEPSKY)
				return table [(int)t];
			else
				return "Unknown (" + ((int)t).ToString() + ")";
		}

		public static string BayerPatternToString (AOCameraBayerPattern pattern)
		{
			// Values 0 to 3 index the table directly; 0x80 returns "None"; any other value, for
			// example 4, returns "Unknown (4)".
			string[] table = { "RGGB", "GBRG", "GRBG", "BGGR" };
			if (pattern >= AOCameraBayerPattern.AO_CAMERA_BAYER_RGGB && pattern <= AOCameraBayerPattern.AO_CAMERA_BAYER_BGGR)
				return table [(int)pattern];
			else if (pattern == AOCameraBayerPattern.AO_CAMERA_BAYER_NONE)
				return "None";
			else
				return "Unknown (" + ((int)pattern).ToString() + ")";
		}

		public static string FormatToString (AOCameraPixelFormat format)
		{
			// Valid values are 0 to 2, matching the three table entries; 3 would return "Unknown
			// (3)".
			string[] table = { "RAW8", "RAW16", "RGB24" };
			if (format >= AOCameraPixelFormat.AO_CAMERA_PIXEL_RAW8 && format <= AOCameraPixelFormat.AO_CAMERA_PIXEL_RGB24)
				return table [(int)format];
			else
				return "Unknown (" + ((int)format).ToString() + ")";
		}

		// instance methods

		public	AOCameraWrapper()
		{
			// IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one. The choice is fixed for
			// the life of the instance and selects the DLL family for every later call.
			this.x64 = IntPtr.Size == 8;
		}

		public	int[]
		Scan()
		{
			int n;
			// The native scan writes into this full-size buffer. The result is then trimmed to the
			// reported count so callers see only real ids.
			int[] ids = new int[AO_CAMERA_MAX_NUM];
			int[] idsout;

			AOReturn ret = x64 ? AOCameraScan64 (out n, ids) : AOCameraScan (out n, ids);

			// On any failure the count is forced to 0, so the caller gets an empty array and
			// cannot tell an error from a scan that found no cameras.
			if (ret != AOReturn.AO_SUCCESS)
				n = 0;

			idsout = new int[n];
			// For example, if the scan reports n = 2, only ids[0] and ids[1] are copied into a
			// 2-element array.
			Array.Copy (ids, idsout, n);
			return idsout;
		}

		public	AOReturn
		GetInfo (int id,
					out	AOCameraInfo info)
		{
			// The status is returned unchanged; when it is not AO_SUCCESS, the contents of info
			// are whatever the native call and marshaller left.
			return x64 ? AOCameraGetInfo64 (id, out info) : AOCameraGetInfo (id, out info);
		}

		public	AOReturn
		Open (int id)
		{
			// Takes an id from Scan; like every forwarding method here, it adds no checks of its
			// own and leaves error handling to the returned status.
			return x64 ? AOCameraOpen64 (id) : AOCameraOpen (id);
		}

		public	AOReturn
		Close (int id)
		{
			return x64 ? AOCameraClose64 (id) : AOCameraClose (id);
		}

		public	AOReturn
		QueryCtrl (int id, ref AOCameraCtrl ctrl)
		{
			// The struct is passed by ref in both directions, so the caller's struct is updated in
			// place.
			return x64 ? AOCameraQueryCtrl64 (id, ref ctrl) : AOCameraQueryCtrl (id, ref ctrl);
		}

		public	AOReturn
		GetCtrl (int id,
					AOCameraCtrlID ctrlid,
					out int value)
		{
			// The value comes back through the out parameter and is meaningful only when the
			// return is AO_SUCCESS.
			return x64 ? AOCameraGetCtrl64 (id, ctrlid, out value) : AOCameraGetCtrl (id, ctrlid, out value);
		}

		public AOReturn
		SetCtrl (int id, AOCameraCtrlID ctrlid, int value)
		{
			return x64 ? AOCameraSetCtrl64 (id, ctrlid, value) : AOCameraSetCtrl (id, ctrlid, value);
		}

		public	AOReturn
		QueryReadoutMode (int id,
								ref AOCameraReadoutMode mode,
								int index)
		{
			// The index selects which readout mode to describe; since
			// AOCameraInfo.numOfReadoutMode gives the count, indexes run from 0 below that number.
			return x64 ? AOCameraQueryReadoutMode64 (id, ref mode, index) : AOCameraQueryReadoutMode (id, ref mode, index);
		}

		public	AOReturn
		GetReadoutMode (int id, out int index)
		{
			return x64 ? AOCameraGetReadoutMode64 (id, out index) : AOCameraGetReadoutMode (id, out index);
		}

		public	AOReturn
		SetReadoutMode (int id, int index)
		{
			return x64 ? AOCameraSetReadoutMode64 (id, index) : AOCameraSetReadoutMode (id, index);
		}

		public	AOReturn
		SetFormat (int id, ref AOCameraFormat format)
		{
			// The caller's struct is sent by ref, so the native side can also adjust its fields on
			// return.
			return x64 ? AOCameraSetFormat64 (id, ref format) : AOCameraSetFormat (id, ref format);
		}

		public	AOReturn
		GetFormat (int id, out AOCameraFormat format)
		{
			return x64 ? AOCameraGetFormat64 (id, out format) : AOCameraGetFormat (id, out format);
		}

		public	AOReturn
		StartCapture (int id, AOBool snapshot)
		{
			// The snapshot flag crosses as an AOBool integer, 0 or 1, not as a managed bool.
			return x64 ? AOCameraStartCapture64 (id, snapshot) : AOCameraStartCapture (id, snapshot);
		}

		public	AOReturn
		StopCapture (int id)
		{
			return x64 ? AOCameraStopCapture64 (id) : AOCameraStopCapture (id);
		}

		public	AOReturn
		GetStatus (int id, out AOCameraStatus status)
		{
			return x64 ? AOCameraGetStatus64 (id, out status) : AOCameraGetStatus (id, out status);
		}

		public	AOReturn
		GetFrame (int id,
					out AOCameraFrameHeader header,
					byte[] buf,
					int len,
					uint ms)
		{
			// The caller owns the buffer and can reuse it across frames, since nothing here
			// allocates or keeps it.
			return x64 ? AOCameraGetFrame64 (id, out header, buf, len, ms) : AOCameraGetFrame (id, out header, buf, len, ms);
		}

		public	AOReturn
		Guide (int id,
				AOCameraGuideDirection dir,
				int duration)
		{
			// Direction and duration are forwarded as given, with no range check on the managed
			// side.
			return x64 ? AOCameraGuide64 (id, dir, duration) : AOCameraGuide (id, dir, duration);
		}

		public AOReturn
		GetFriendlyName (int id, byte[] name)
		{
			return x64 ? AOCameraGetFriendlyName64 (id, name) : AOCameraGetFriendlyName (id, name);
		}

		public AOReturn
		SetFriendlyName (int id, byte[] name)
		{
			// Sends the raw bytes as given. The string overload below builds its buffer and then
			// calls this one, so both paths share the same DLL selection.
			return x64 ? AOCameraSetFriendlyName64 (id, name) : AOCameraSetFriendlyName (id, name);
		}

		public AOReturn
		SetFriendlyName (int id, string name)
		{
			// Only printable ASCII from space through tilde is accepted. Any control or non-ASCII
			// character returns INVALID_PARAMETER before any native call.
			foreach (char c in name) {
				if (c < ' ' || c > '~')
					return AOReturn.AO_ERROR_INVALID_PARAMETER;
			}

			byte[] buf = new byte[33];
			// After the check above, each character encodes to exactly one byte, so
			// namebytes.Length equals name.Length.
			byte[] namebytes = System.Text.Encoding.ASCII.GetBytes (name);
			Array.Clear (buf, 0, buf.Length);
			// Names longer than 32 characters are cut to the first 32 bytes. For example, a
			// 40-character name keeps bytes 0 to 31, and byte 32 stays zero as the terminator.
			Array.Copy (namebytes, buf, namebytes.Length > 32 ? 32 : namebytes.Length);
			return SetFriendlyName (id, buf);
		}

		public AOReturn
		GetSDKVersion (byte[] version)
		{
			// Forwards the caller's buffer to the native version query; the bitness flag picks the
			// DLL as in every other forwarding method.
			return x64 ? AOCameraGetSDKVersion64 (version) : AOCameraGetSDKVersion (version);
		}
	}
}
