/*
 * Converts between ints, raw byte arrays and uppercase hexadecimal ASCII text, in big-endian or
 * little-endian byte order. Encoding runs from int to bytes (IntToBytesBE/LE) to hex digits
 * (B16Encode), and decoding runs the reverse chain through B16Decode and
 * BytesBEToInt/BytesLEToInt. The decode side reports bad input through a bool result instead of an
 * exception. Slice, Append and the ASCII helpers are general array and string conversions.
 */
using System;
using System.Linq;
using System.Text;


namespace ASCOM.SynScanMobile
{
    public static class ByteArrayUtil
    {
        /// <summary>
        /// Byte index 0 is the least significant byte, so 0x1234 with index 1 gives 0x12.
        /// </summary>
        public static byte ByteOfInt( int intVal, int byteIndex )
        {
            return (byte)((intVal >> (byteIndex * 8)) & 0xff);
        }

        /// <summary>
        /// Maps a value from 0 to 15 to '0'-'9' or 'A'-'F', so 11 becomes 'B'.
        /// </summary>
        public static byte Nib_B16( byte nib )
        {
            if (nib > 15)
                throw new ArgumentException();

            if (nib < 10)
                return (byte)('0' + nib);
            else
                return (byte)('A' + (nib - 10));
        }
        
        /// <summary>
        /// Only uppercase digits are accepted; lowercase 'a' returns false with out_nib set to 0.
        /// </summary>
        public static bool B16_Nib( byte b16, out byte out_nib )
        {
            if ('0' <= b16 && b16 <= '9')
            {
                out_nib = (byte)(b16 - '0');
                return true;
            }
            else if ('A' <= b16 && b16 <= 'F')
            {
                out_nib = (byte)(10 + (b16 - 'A'));
                return true;
            }
            else
            {
                out_nib = 0;
                return false;
            }
        }

        /// <summary>
        /// endI is exclusive, so {10,20,30}.Slice(1,3) gives {20,30}. startI must be a valid index,
        /// which means startI equal to the length throws even when endI equals it too.
        /// </summary>
        public static byte[] Slice( this byte[] bytes, int startI, int endI )
        {
            if (startI > endI)
                throw new ArgumentException();

            bool start_in_range = 0 <= startI && startI < bytes.Length;
            bool end_in_range = 0 <= endI && endI <= bytes.Length;
            if (!start_in_range || !end_in_range)
                throw new IndexOutOfRangeException();

            int output_length = endI - startI;
            byte[] output = new byte[output_length];
            Array.Copy( bytes, startI, output, 0, output_length );
            return output;
        }

        public static byte[] Append( this byte[] bytes, byte[] moreBytes )
            => bytes.Concat( moreBytes ).ToArray();

        public static byte[] ToASCIIBytes( this string str )
            => Encoding.ASCII.GetBytes( str );

        public static string ToASCIIString( this byte[] bytes )
            => Encoding.ASCII.GetString( bytes );

        /// <summary>
        /// Writes the inputBytes lowest bytes of intVal, most significant first: 0x1234 with 3
        /// gives {0x00,0x12,0x34}. Any higher bytes are dropped.
        /// </summary>
        public static byte[] IntToBytesBE( this int intVal, int inputBytes )
        {
            byte[] bytes = new byte[inputBytes];
            for (int msb_i=inputBytes-1, byte_i=0;  msb_i >= 0;  msb_i--, byte_i++)
                bytes[byte_i] = ByteArrayUtil.ByteOfInt( intVal, msb_i );
            return bytes;
        }

        /// <summary>
        /// Writes the same bytes least significant first: 0x1234 with 3 gives {0x34,0x12,0x00}.
        /// </summary>
        public static byte[] IntToBytesLE( this int intVal, int inputBytes )
        {
            byte[] bytes = new byte[inputBytes];
            for (int lsb_i=0, byte_i=0;  lsb_i < inputBytes;  lsb_i++, byte_i++)
                bytes[byte_i] = ByteArrayUtil.ByteOfInt( intVal, lsb_i );
            return bytes;
        }

        /// <summary>
        /// Reverses IntToBytesBE: {0x12,0x34} gives 0x1234, and an empty array gives 0.
        /// </summary>
        public static int BytesBEToInt( this byte[] bytes )
        {
            int intVal = 0;
            for (int msb_i=bytes.Length-1, byte_i=0;  msb_i >= 0;  msb_i--, byte_i++)
                intVal |= bytes[byte_i] << (8 * msb_i);
            return intVal;
        }

        public static int BytesLEToInt( this byte[] bytes )
        {
            int intVal = 0;
            for (int lsb_i=0, byte_i=0;  lsb_i < bytes.Length;  lsb_i++, byte_i++)
                intVal |= bytes[byte_i] << (8 * lsb_i);
            return intVal;
        }

        /// <summary>
        /// Each input byte becomes two ASCII digits, high nibble first, so {0xA5,0x0F} becomes the
        /// bytes of "A50F".
        /// </summary>
        public static byte[] B16Encode( this byte[] bytes )
        {
            byte[] output = new byte[bytes.Length * 2];
            for (int inByte_i=0, outByte_i=0;  inByte_i < bytes.Length;  inByte_i++, outByte_i+=2)
            {
                byte lo = (byte)((bytes[inByte_i] >> 0) & 0xf);
                byte hi = (byte)((bytes[inByte_i] >> 4) & 0xf);
                output[ outByte_i + 0 ] = Nib_B16( hi );
                output[ outByte_i + 1 ] = Nib_B16( lo );
            }
            return output;
        }
        
        /// <summary>
        /// On an odd length or any digit B16_Nib rejects, the method returns false and output stays
        /// null. "A50F" decodes to {0xA5,0x0F}.
        /// </summary>
        public static bool B16Decode(this byte[] bytes, out byte[] output)
        {
            output = null;

            if (bytes.Length % 2 != 0)
                return false;
            
            byte[] outputVal = new byte[bytes.Length / 2];
            for (int inByte_i=0, outByte_i=0;  outByte_i < outputVal.Length;  inByte_i+=2, outByte_i++)
            {
                byte hi;
                if (!B16_Nib( bytes[inByte_i], out hi ))
                    return false;
                byte lo;
                if (!B16_Nib( bytes[inByte_i + 1], out lo ))
                    return false;
                outputVal[ outByte_i ] = (byte)((hi << 4) | lo);
            }
            
            output = outputVal;
            return true;
        }

        public static byte[] IntToB16BE( this int intVal, byte inputBytes )
            => IntToBytesBE( intVal, inputBytes ).B16Encode();

        /// <summary>
        /// Little-endian hex puts the low byte's digits first: 0x1234 with 2 gives bytes
        /// {0x34,0x12}, which encode as "3412".
        /// </summary>
        public static byte[] IntToB16LE( this int intVal, byte inputBytes )
            => IntToBytesLE( intVal, inputBytes ).B16Encode();

        /// <summary>
        /// When decoding fails, out_int is left at 0 and the method returns false.
        /// </summary>
        public static bool B16BEToInt( this byte[] bytes, out int out_int )
        {
            out_int = 0;

            byte[] decoded;
            if (!bytes.B16Decode( out decoded ))
                return false;

            out_int = decoded.BytesBEToInt();            
            return true;
        }

        public static bool B16LEToInt( this byte[] bytes, out int out_int )
        {
            out_int = 0;

            byte[] decoded;
            if (!bytes.B16Decode( out decoded ))
                return false;

            out_int = decoded.BytesLEToInt();
            return true;
        }
    }
}
