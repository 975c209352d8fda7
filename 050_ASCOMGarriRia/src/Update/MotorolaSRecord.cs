/*
 * Parses one S-record text line into its type, byte count, address and payload bytes. The update
 * reader then groups these records into write blocks for the device.
 */
namespace ASCOM.GarriRia.Update
{
    public struct MotorolaSRecord
    {
        public string type;
        public int recordLength;
        public uint address;
        public byte[] data;

        public MotorolaSRecord(string record)
        {
            // Only carriage returns are removed, so a line split on '\n' from a CRLF file still
            // parses.
            var data = record.Replace("\r", string.Empty);

            type = data.Substring(0, 2);
            recordLength = System.Convert.ToInt32(data.Substring(2, 2), 16);

            var unusedDataLength = 0;

            // Sets how many hex characters the address field takes for each type. Any other type
            // leaves it at zero.
            switch (type)
            {
                case "S0":
                    unusedDataLength = 4;
                    break;
                case "S1":
                    unusedDataLength = 4;
                    break;
                case "S2":
                    unusedDataLength = 6;
                    break;
                case "S3":
                    unusedDataLength = 8;
                    break;
                case "S7":
                    unusedDataLength = 8;
                    break;
                case "S8":
                    unusedDataLength = 6;
                    break;
                case "S9":
                    unusedDataLength = 4;
                    break;
            }

            address = System.Convert.ToUInt32(data.Substring(4, unusedDataLength), 16);

            // The count covers the address, data and checksum bytes, so the checksum and address
            // characters are subtracted. For an S1 record with count 0x13 this gives 38 − 2 − 4 =
            // 32 characters, or 16 payload bytes.
            var useDataLength = recordLength * 2 - 2 - unusedDataLength;

            var byteLength = useDataLength / 2;

            var dataStr = data.Substring(4 + unusedDataLength, useDataLength);

            this.data = new byte[byteLength];

            for (int i = 0; i < byteLength; i++)
            {
                var byteStr = dataStr.Substring(i * 2, 2);
                this.data[i] = System.Convert.ToByte(byteStr, 16);
            }
        }
    }
}
