/*
 * Converts byte buffers to strings that end at the first NUL character, and holds a pair of
 * delegates as untyped objects for later retrieval.
 */
using System;
using System.Runtime.ConstrainedExecution;
using System.Security.Permissions;
using System.Text;
using System.Windows.Forms;
using Microsoft.Win32.SafeHandles;
using System.Runtime.Versioning;

namespace HidLibrary
{
    internal static class Extensions
    {
        public static string ToUTF8String(this byte[] buffer)
        {
            var converted = Encoding.UTF8.GetString(buffer);
            // UTF-8 text is cut at the first NUL, e.g. bytes 'A','B',0,0 give "AB"; a buffer
            // without a NUL is returned whole.
            int end = converted.IndexOf('\0');
            return end < 0 ? converted : converted.Remove(end);
        }

        public static string ToUTF16String(this byte[] buffer)
        {
            String converted = Encoding.Unicode.GetString(buffer);
            // Makes the same cut for UTF-16LE, where each character takes two bytes, so bytes
            // 'A',0,0,0 give "A".
            int end = converted.IndexOf('\x0000');
            return end < 0 ? converted : converted.Remove(end);
        }
    }

    /// <summary>
    /// Both values are stored as object and set only in the constructor; callers must cast them
    /// back to their delegate types.
    /// </summary>
    internal class HidAsyncState
    {
        private readonly object _callerDelegate;
        private readonly object _callbackDelegate;

        public HidAsyncState(object callerDelegate, object callbackDelegate)
        {
            _callerDelegate = callerDelegate;
            _callbackDelegate = callbackDelegate;
        }

        public object CallerDelegate
        {
            get { return _callerDelegate; }
        }

        public object CallbackDelegate
        {
            get { return _callbackDelegate; }
        }
    }
}
