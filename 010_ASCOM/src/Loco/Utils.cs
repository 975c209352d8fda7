using System;
using System.IO;

namespace Loco
{
	public static class Utils
	{
		private const int limitDays = 5;

		/// <summary>
		/// Convert string to int
		/// </summary>
		/// <param name="what"></param>
		/// <param name="defval"></param>
		/// <returns></returns>
		public static int StringToInt(string what, int defval)
		{
			int result = 0;
			// Null, empty, non-numeric and out-of-range text all give defval, so ("abc", 7) gives
			// 7.
			if (int.TryParse(what, out result)) {
				return result;
			}
			return defval;
		}

		/// <summary>
		/// Return value if value is in the range min, max otherwise return nearest limit
		/// </summary>
		/// <param name="min"></param>
		/// <param name="value"></param>
		/// <param name="max"></param>
		/// <returns></returns>
		public static decimal LimitToRange(decimal min, decimal value, decimal max)
		{
			// Max is checked last, so when min exceeds max the result is max: (10, 5, 3) gives 3.
			if (value < min) {
				value = min;
			}
			if (value > max) {
				value = max;
			}
			return value;
		}

		/// <summary>
		/// Return value if value is in the range min, max otherwise return nearest limit
		/// </summary>
		/// <param name="min"></param>
		/// <param name="value"></param>
		/// <param name="max"></param>
		/// <returns></returns>
		public static int LimitToRange(int min, int value, int max)
		{
			// Same order as the decimal overload, so max wins when the limits cross.
			if (value < min) {
				value = min;
			}
			if (value > max) {
				value = max;
			}
			return value;
		}

		/// <summary>
		/// Return "" is s is null
		/// </summary>
		/// <param name="s"></param>
		/// <returns></returns>
		public static string NeverNull(string s)
		{
			return s ?? "";
		}

		/// <summary>
		/// Returns true if s is null or the empty string
		/// </summary>
		/// <param name="s"></param>
		/// <returns></returns>
		public static bool IsEmpty(string s)
		{
			return s == null || s.Length == 0;
		}
		
		/// <summary>
		/// gets folder to write log file(Cyderiaastro)
		/// </summary>
		/// <returns></returns>
		public static string GetLogFolder()
		{
			return Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + Path.DirectorySeparatorChar + "Cyderiaastro";
		}

		/// <summary>
		/// Log line to file
		/// </summary>
		/// <param name="logFileName"></param>
		/// <param name="logMessage"></param>
		public static void LogWrite(string logFileName, string logMessage)
		{
			string path = GetLogFolder();
			// This runs outside the try, so a failure here reaches the caller. Later errors only
			// go to the console.
			Directory.CreateDirectory(path);

			try {
				// Every call scans the whole folder and deletes any *.log file created more than
				// five days ago, whichever driver wrote it.
				foreach (string file in Directory.GetFiles(path, "*.log")) {
					FileInfo fi = new FileInfo(file);
					if (fi.CreationTime.Add(TimeSpan.FromDays(limitDays)) < DateTime.Now) {
						File.Delete(file);
					}
				}

				// The local date prefix gives one file per day, named yyyyMMdd followed by
				// logFileName.
				string filename = DateTime.Now.ToString("yyyyMMdd") + logFileName;
				string logFilePath = path + Path.DirectorySeparatorChar + filename;
				using (StreamWriter txtWriter = File.AppendText(logFilePath)) {
					Log(logMessage, txtWriter);
				}
			} catch (Exception ex) {
				Console.WriteLine("{0:dd/MM/yyyy HH:mm:ss} Error LogWrite: {1}", DateTime.Now.ToString(), ex.Message);
			}
		}

		public static void Log(string logMessage, TextWriter txtWriter)
		{
			try {
				// The time is converted to a string before formatting, so it appears in the
				// current culture's default date and time form.
				txtWriter.WriteLine("{0:dd/MM/yyyy HH:mm:ss}: {1}", DateTime.Now.ToString(), logMessage);
			} catch (Exception ex) {
				Console.WriteLine("{0:dd/MM/yyyy HH:mm:ss} Error Log: {1}", DateTime.Now.ToString(), ex.Message);
			}
		}
	}
}
