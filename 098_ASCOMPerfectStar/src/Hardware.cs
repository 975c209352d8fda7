/*
 * Static gateway between Focuser and one shared PSUSB instance. It tracks a connected flag and
 * runs each command as a locked write-then-read exchange. Each reply is checked for the echoed
 * command and returned without its report ID byte.
 */
using System;
using System.Text;

namespace ASCOM.PerfectStar
{
	internal static class Hardware
	{
		internal static Boolean Connected	// NB: sets connected state immediately if required
		{
			// False while the flag is clear; otherwise true if the last search found the device,
			// else a fresh FindTheHid decides.
			get
			{
				if (!usb_Connected)
					return false;

				if (usb.HidFound() )
					return true;

				return usb.FindTheHid();
			}
			set
			{
				// Acts only on a change; false just clears the flag and makes no call into PSUSB.
				if (usb_Connected != value)
				{
					if (value)
					{
						usb_Connected = usb.FindTheHid();
					}
					else
					{
						usb_Connected = false;
                    }
				}
			}
		}


		static PSUSB				usb = new PSUSB();
		static bool					usb_Connected = false;

#region USB Control

		/// <summary>
		/// The shorter overloads fill the unused parameter bytes with zeros.
		/// </summary>
		internal static byte [] UsbCommand(Focuser.CommandCode command)
		{
			return UsbCommand(command,0,0);
		}

		internal static byte [] UsbCommand(Focuser.CommandCode command, byte byte1)
		{
			return UsbCommand(command,byte1,0);
		}

		static object lockObj = new object();

		internal static byte [] UsbCommand(Focuser.CommandCode command, byte byte1, byte byte2)
		{
			Focuser.tl.LogMessage("UsbCommand", string.Format("{0} [{1:X2}] [{2:X2}] >> ",command,byte1,byte2));
			string step = string.Empty;
			try
			{
				// The write and its read form one transaction, so a concurrent caller cannot take
				// another command's reply.
				lock(lockObj)	// must not have overlapping transactions on the USB !
				{
					step = "usb.ExchangeOutputReports";
					usb.ExchangeOutputReports((byte)command, byte1, byte2);
					step = "usb.ExInputReports";
					byte[] rBuffer = null;//var array of bytes.
					if	(usb.ExInputReports( ref (rBuffer)) )
					{
						StringBuilder sb = new StringBuilder();
						foreach(byte b in rBuffer)
							sb.AppendFormat("[{0:X2}] ",b);

						// The echo must match, and more than 3 bytes guarantee that result[1] and
						// result[2] exist for callers.
						if	((rBuffer != null) && (rBuffer[1] == (byte)command) && (rBuffer.Length > 3))
						{
							Focuser.tl.LogMessage("UsbCommand", "<<" + sb.ToString() + " OK");
							// Drops the report ID at index 0, so result[0] is the echoed command.
							byte[] result = new byte[rBuffer.Length-1];
							Array.Copy(rBuffer, 1, result, 0, rBuffer.Length - 1);
							return result;
						}
						else
						{
							Focuser.tl.LogMessage("UsbCommand", "incorrect reply " + sb.ToString());
							throw new ASCOM.DriverException(string.Format("USb Command error - status {0} does not match command {1}",rBuffer[1],command));
						}
					}
					else
					{
						Focuser.tl.LogMessage("UsbCommand", " USB Input error");
						throw new ASCOM.DriverException("USB input error");
					}
				}
			}
			catch (DriverException e)
			{
				// DriverExceptions are rethrown unchanged; any other exception is wrapped below
				// with the step that was running.
				Focuser.tl.LogMessage("UsbCommand", string.Format(" on {0}: {1}",step,e));
				throw;
			}
			catch (Exception e)
			{
				Focuser.tl.LogMessage("UsbCommand", string.Format(" error on {0}: {1}",step,e));
				throw new DriverException("UsbCommand error on " + step,e);
			}
		}



#endregion


	}
}
