// Stand-in for CSharpFITS's nom.tam.fits classes that 090's driver writes its second camera's frames with (Fits,
// BasicHDU, FitsFactory, FitsException): a Fits holds one image, made from an array of rows, and writes it as a FITS
// file's primary HDU: the header cards (SIMPLE, BITPIX from the element type, NAXIS, NAXIS1 the row length, NAXIS2 the
// row count, END), then the pixels big-endian, each part filled up to whole 2880-byte blocks.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using nom.tam.util;

namespace nom.tam.fits
{
    public class FitsException : Exception
    {
        public FitsException(string msg) : base(msg) { }
    }

    /// <summary>An image: its rows of pixels and the BITPIX of their element type.</summary>
    public class BasicHDU
    {
        internal readonly Array[] Rows;
        internal readonly int Bitpix;

        internal BasicHDU(Array[] rows, int bitpix)
        {
            Rows = rows;
            Bitpix = bitpix;
        }
    }

    public static class FitsFactory
    {
        static readonly Dictionary<Type, int> Bitpix = new Dictionary<Type, int>
        {
            { typeof(byte), 8 }, { typeof(short), 16 }, { typeof(int), 32 }, { typeof(long), 64 }, { typeof(float), -32 }, { typeof(double), -64 }
        };

        /// <summary>The image of an array of rows whose element type FITS has.</summary>
        public static BasicHDU HDUFactory(object o)
        {
            if (ArrayFuncs.IsArrayOfArrays(o) && Bitpix.TryGetValue(o.GetType().GetElementType().GetElementType(), out int bitpix))
                return new BasicHDU((Array[])o, bitpix);
            throw new FitsException("Invalid Object Type for FITS data: " + o.GetType());
        }
    }

    public class Fits
    {
        BasicHDU hdu;

        public void AddHDU(BasicHDU hdu) => this.hdu = hdu;

        public void Write(BufferedDataStream o)
        {
            string header = Card("SIMPLE", "T") + Card("BITPIX", hdu.Bitpix) + Card("NAXIS", 2) + Card("NAXIS1", hdu.Rows[0].Length) + Card("NAXIS2", hdu.Rows.Length) + "END";
            o.Write(Encoding.ASCII.GetBytes(header.PadRight((header.Length + 2879) / 2880 * 2880)));
            int size = Math.Abs(hdu.Bitpix) / 8;
            long length = 0;
            foreach (Array row in hdu.Rows)
            {
                byte[] bytes = new byte[Buffer.ByteLength(row)];
                Buffer.BlockCopy(row, 0, bytes, 0, bytes.Length);
                if (BitConverter.IsLittleEndian)
                    for (int i = 0; i < bytes.Length; i += size)
                        Array.Reverse(bytes, i, size);
                o.Write(bytes);
                length += bytes.Length;
            }
            o.Write(new byte[(length + 2879) / 2880 * 2880 - length]);
        }

        // A fixed-format card: the keyword in columns 1-8, "= ", the value right-justified to column 30.
        static string Card(string keyword, object value) => string.Format(CultureInfo.InvariantCulture, "{0,-8}= {1,20}", keyword, value).PadRight(80);
    }
}
