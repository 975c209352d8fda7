/*
 * Decodes a byte buffer as UTF-8 or little-endian UTF-16 and keeps only the text before the first
 * null character, so trailing padding is dropped.
 */
using System;
using System.Text;

namespace HidLibrary
{
    internal static class Extensions
    {
        public static string ToUTF8String(this byte[] buffer)
        {
            var tmp = Encoding.UTF8.GetString(buffer);
            var end = tmp.IndexOf('\0');
            return end < 0 ? tmp : tmp.Remove(end);
        }

        public static string ToUTF16String(this byte[] buffer)
        {
            var tmp = Encoding.Unicode.GetString(buffer);
            var end = tmp.IndexOf('\0');
            return end < 0 ? tmp : tmp.Remove(end);
        }
    }
}
