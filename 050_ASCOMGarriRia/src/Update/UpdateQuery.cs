/*
 * Formats one 128-byte firmware block as a $SYUPD command line. The line holds an eight-digit hex
 * address, the data as hex and a one-byte checksum.
 */
using System;

namespace ASCOM.GarriRia.Update
{
    public struct UpdateQuery
    {
        private int recordLength;
        private uint address;
        private byte[] data;

        public UpdateQuery(int recordLength, uint address, byte[] data)
        {
            this.recordLength = recordLength;
            this.address = address;
            this.data = data;
        }

        public string GetQueryString()
        {
            return $"$SYUPD={GetAddressString()},{GetDataString()},{GetChecksumString()}\r\n";
        }

        public string GetAddressString()
        {
            return address.ToString("X8");
        }

        public string GetDataString()
        {
            var datastr = new System.Text.StringBuilder();
            // Always emits exactly recordLength bytes: missing bytes become FF and any beyond that
            // count are dropped.
            for (int i = 0; i < recordLength; i++)
            {
                if (data.Length > i)
                {
                    datastr.Append(data[i].ToString("X2"));
                }
                else
                {
                    datastr.Append("FF");
                }
            }

            return datastr.ToString();
        }

        public string GetChecksumString()
        {
            // Sums the four address bytes and the padded data bytes, wrapping modulo 256 in an
            // unchecked context. Address 0x00001000 with one data byte 0x01, padded by 127 bytes
            // of 0xFF, sums to 32402, giving 0x92.
            byte checksum = 0;

            var addressStr = GetAddressString();
            for (int i = 0; i < addressStr.Length / 2; i++)
            {
                checksum += Convert.ToByte(addressStr.Substring(i * 2, 2), 16);
            }

            for (int i = 0; i < recordLength; i++)
            {
                if (data.Length > i)
                {
                    checksum += data[i];
                }
                else
                {
                    checksum += 0xff;
                }
            }

            return checksum.ToString("X2");
        }
    }
}
