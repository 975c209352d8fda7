/*
 * Loads firmware stored as an embedded S-record resource, reads a version number from it, and
 * turns the records into fixed-size write commands. ReadMotorolaFile must succeed first, because
 * GetVersion returns 0 until it does. UpdateQueries walks the parsed array in file order, fills
 * gaps with 0xFF and skips one reserved address range. It cuts the data into 128-byte blocks, each
 * carrying its start address.
 */
using ASCOM.GarriRia.Telescope;
using ASCOM.GarriRia.Properties;
using System.Linq;
using System.Text;
using System.Collections.Generic;
using System;

namespace ASCOM.GarriRia.Update
{
    public class UpdateDataReader
    {
        private const int MAX_SEND_SIZE = 128;

        /// <summary>
        /// Records in this 256-byte range are never sent, and one appearing next also closes the
        /// current block.
        /// </summary>
        private static bool IsExcluded(uint address) => address >= 0xfe7f5d00 && address <= 0xfe7f5dff;

        private MotorolaSRecord[] _firmwareUpdateData;

        private bool _isReadFileCompleted;

        public bool ReadMotorolaFile()
        {
            var texts = Encoding.UTF8.GetString(Resources.WLU0260).Split('\n');

            // The array is sized to the line count, but parsing stops at the first empty line, so
            // any later slots keep default records.
            _firmwareUpdateData = new MotorolaSRecord[texts.Length];

            try
            {
                for (int i = 0; i < texts.Length; i++)
                {
                    if (texts[i].Length == 0)
                    {
                        break;
                    }

                    _firmwareUpdateData[i] = new MotorolaSRecord(texts[i]);
                }
            }
            catch (Exception ex)
            {
                // A parse failure is logged and leaves the reader marked unread, which makes
                // GetVersion return 0.
                TelescopeHardware.LogMessage("FirmwareUpdate", ex.ToString());
                _isReadFileCompleted = false;
                return _isReadFileCompleted;
            }

            _isReadFileCompleted = true;

            return _isReadFileCompleted;
        }

        public double GetVersion()
        {
            if (!_isReadFileCompleted)
            {
                return 0d;
            }

            // The version is the payload of the record at address 0xffe00010, read as UTF-8 text
            // and parsed as a double.
            var version = _firmwareUpdateData.FirstOrDefault(record => record.address == 0xffe00010);
            return Convert.ToDouble(Encoding.UTF8.GetString(version.data));
        }

        public IEnumerable<UpdateQuery> UpdateQueries
        {
            get
            {
                // A start address of 0 means no block is open, so the next kept record's address
                // opens one.
                uint startAddress = 0;

                var buffer = new List<byte>();

                for (var i = 0; i < _firmwareUpdateData.Length; i++)
                {
                    var record = _firmwareUpdateData[i];

                    // The S7 terminator flushes whatever is buffered and ends the sequence, so
                    // records after it are never read.
                    if (record.type == "S7")
                    {
                        if (buffer.Count > 0)
                        {
                            yield return new UpdateQuery(MAX_SEND_SIZE, startAddress, buffer.ToArray());
                        }

                        yield break;
                    }

                    if (record.type == "S0")
                    {
                        continue;
                    }

                    if (IsExcluded(record.address))
                    {
                        continue;
                    }

                    if (startAddress == 0)
                    {
                        startAddress = record.address;
                    }


                    long nextDataPosition = startAddress + buffer.Count;

                    // With a block at 0x1000 holding 16 bytes and a record at 0x1020, 16 bytes of
                    // 0xFF are added. A record at or before the buffer end gets no padding.
                    long length = record.address - nextDataPosition;

                    if (length > 0)
                    {
                        for (var j = 0; j < length; j++)
                        {
                            buffer.Add(0xff);
                        }
                    }

                    buffer.AddRange(record.data);

                    // For example, a block at 0x1000 holding 112 bytes plus a 32-byte record
                    // reaches 144 bytes. The first 128 bytes go out at 0x1000, and the remaining
                    // 16 stay in the buffer with the start moved to 0x1080.
                    if (buffer.Count >= MAX_SEND_SIZE)
                    {
                        var data = Enumerable.Take(buffer, MAX_SEND_SIZE).ToArray();

                        var updateQuery = new UpdateQuery(MAX_SEND_SIZE, startAddress, data);

                        buffer.RemoveRange(0, MAX_SEND_SIZE);

                        if (UInt32.MaxValue - startAddress > MAX_SEND_SIZE)
                        {
                            startAddress += MAX_SEND_SIZE;
                        }

                        yield return updateQuery;
                    }
                    else if (i + 1 >= _firmwareUpdateData.Length)
                    {
                        // At the last record the partial buffer is flushed, and UpdateQuery pads
                        // it with 0xFF to 128 bytes.
                        var data = buffer.ToArray();
                        var updateQuery = new UpdateQuery(MAX_SEND_SIZE, startAddress, data);

                        buffer.Clear();

                        yield return updateQuery;
                    }
                    else if (_firmwareUpdateData[i + 1].address - startAddress > MAX_SEND_SIZE
                             || IsExcluded(_firmwareUpdateData[i + 1].address))
                    {
                        // If the next record lies more than 128 bytes past the block start or is
                        // excluded, the partial block is sent and that record opens a new one.
                        var data = buffer.ToArray();
                        var updateQuery = new UpdateQuery(MAX_SEND_SIZE, startAddress, data);

                        buffer.Clear();

                        startAddress = 0;

                        yield return updateQuery;
                    }
                }
            }
        }
    }
}
