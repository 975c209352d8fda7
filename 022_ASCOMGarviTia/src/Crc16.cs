/*
 * Computes a 16-bit CRC over the first len bytes, starting from 0xFFFF and applying the 0x1021
 * polynomial one byte at a time, without a table.
 */
namespace ASCOM.GarviTia
{
    public class Crc16
    {
        public static ushort ComputeChecksum(byte[] bytes, int len)
        {
            ushort crc = 0xffff;
            ushort x;

            for (int i = 0; i < len; i++)
            {
                x = (ushort)((crc>>8) ^ bytes[i]);
                x = (ushort)(x ^ (x >> 4));
                crc = (ushort)((crc << 8) ^ x ^ (x << 12) ^ (x << 5));
            }
            return crc;
        }
    }
}
