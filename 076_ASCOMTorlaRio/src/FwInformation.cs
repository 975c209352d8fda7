/*
 * Reads the start of an ESP32 application image file and returns the project name stored in it. A
 * call to getProjectName reads the image header, then the first segment header, then the
 * application description, into the nested objects held by espAppDesc. It reads them in one pass
 * in file order with no seeking, so the order and width of each read fix where every later field
 * lands. Each call overwrites the values left by the previous one.
 */
using ASCOM.Utilities;
using System;
using System.Windows.Forms;
using InTheHand.Net.Sockets;
using Windows.Devices.Bluetooth.Advertisement;
using Newtonsoft.Json;
using Windows.Devices.Bluetooth;
using Windows.Devices.Bluetooth.GenericAttributeProfile;
using InTheHand.Net;
using Windows.Storage.Streams;
using System.IO;
using System.IO.Ports;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Linq.Expressions;

namespace ASCOM.TorlaRio
{
    internal class FwInformation
    {
        public FwInformation()
        {
        }

        /// <summary>
        /// https://docs.espressif.com/projects/esp-idf/en/v3.2/api-reference/system/app_image_format.html
        /// </summary>
        enum EspChipId : ushort
        {
            ESP_CHIP_ID_ESP32 = 0x0000,  /*!< chip ID: ESP32 */
            ESP_CHIP_ID_ESP32S2 = 0x0002,  /*!< chip ID: ESP32-S2 */
            ESP_CHIP_ID_ESP32C3 = 0x0005, /*!< chip ID: ESP32-C3 */
            ESP_CHIP_ID_ESP32S3 = 0x0009,  /*!< chip ID: ESP32-S3 */
            ESP_CHIP_ID_ESP32H2 = 0x000A,  /*!< chip ID: ESP32C3 beta version */
            ESP_CHIP_ID_INVALID = 0xFFFF /*!< Invalid chip ID (we defined it to make sure the esp_chip_id_t is 2 bytes size) */
        }

        /// <summary>
        /// Fields of the 24-byte image header at the start of the file, filled in file order with
        /// widths set by the BinaryReader call used for each.
        /// </summary>
        private class EspImageHeader
        {
            public byte magic;
            public byte segment_count; 
            public byte spi_mode;
            public byte spi_speed_spi_size;
            public UInt32 entry_addr; 
            public byte wp_pin;
            public byte[] spi_pin_drv = new byte[3];
            public EspChipId chip_id;
            public byte min_chip_rev;
            public byte[] reserved = new byte[8];
            public byte hash_appended;
        };

        /// <summary>
        /// First segment header, 8 bytes, read straight after the image header at offset 24.
        /// </summary>
        private class EspImageSegmentHeader
        {
            public uint    load_addr;
            public uint    data_len;
        };

        /// <summary>
        /// Application description starting at offset 32, whose text fields come from fixed-width,
        /// NUL-padded character blocks.
        /// </summary>
        private class EspAppDescription
        {
            public uint magic_word;
            public uint secure_version;
            public uint[] reserv1 = new uint[2];
            public string version;
            public string project_name;
            public string time;
            public string date;
            public string idf_ver;
            public byte[] app_elf_sha256 = new byte[32];
            public uint[] reserv2 = new uint[20];
        };

        private class Esp32HeaderInfo 
        {
            public EspImageHeader st_image_header = new EspImageHeader();
            public EspImageSegmentHeader st_segment_header = new EspImageSegmentHeader();
            public EspAppDescription st_app_header = new EspAppDescription();


        }

        /// <summary>
        /// Shared by all calls on this instance, and refilled by getProjectName, so the last parsed
        /// file's values remain here.
        /// </summary>
        Esp32HeaderInfo espAppDesc = new Esp32HeaderInfo();

        public string getProjectName(string FielPath)
        {
            // Disposing the reader also closes the file stream, and a missing file makes
            // File.OpenRead throw before any field is read.
            using (BinaryReader bfin = new BinaryReader(File.OpenRead(FielPath)))
            {
                espAppDesc.st_image_header.magic = bfin.ReadByte();
                espAppDesc.st_image_header.segment_count = bfin.ReadByte();
                espAppDesc.st_image_header.spi_mode = bfin.ReadByte();
                espAppDesc.st_image_header.spi_speed_spi_size = bfin.ReadByte();
                // BinaryReader reads multi-byte integers little-endian, and a file too short for a
                // fixed-size read makes that call throw EndOfStreamException.
                espAppDesc.st_image_header.entry_addr = bfin.ReadUInt32();
                espAppDesc.st_image_header.wp_pin = bfin.ReadByte();
                espAppDesc.st_image_header.spi_pin_drv = bfin.ReadBytes(3);
                // The two bytes are cast to the enum without a check, so a value outside the
                // listed IDs is kept as a bare number.
                espAppDesc.st_image_header.chip_id = (EspChipId)bfin.ReadUInt16();
                espAppDesc.st_image_header.min_chip_rev = bfin.ReadByte();
                espAppDesc.st_image_header.reserved = bfin.ReadBytes(8);
                espAppDesc.st_image_header.hash_appended = bfin.ReadByte();

                espAppDesc.st_segment_header.load_addr = bfin.ReadUInt32();
                espAppDesc.st_segment_header.data_len = bfin.ReadUInt32();

                // This read starts at offset 32, after 24 header bytes and 8 segment-header bytes.
                espAppDesc.st_app_header.magic_word = bfin.ReadUInt32();
                espAppDesc.st_app_header.secure_version = bfin.ReadUInt32();
                espAppDesc.st_app_header.reserv1[0] = bfin.ReadUInt32();
                espAppDesc.st_app_header.reserv1[1] = bfin.ReadUInt32();
                // For ASCII text each char takes one byte, so blocks of 32, 32, 16, 16 and 32 put
                // project_name at offset 80. Trailing NUL padding is trimmed, so "1.0.0" followed
                // by 27 NULs becomes "1.0.0".
                espAppDesc.st_app_header.version = new string(bfin.ReadChars(32)).TrimEnd('\0');
                espAppDesc.st_app_header.project_name = new string(bfin.ReadChars(32)).TrimEnd('\0');
                espAppDesc.st_app_header.time = new string(bfin.ReadChars(16)).TrimEnd('\0');
                espAppDesc.st_app_header.date = new string(bfin.ReadChars(16)).TrimEnd('\0');
                espAppDesc.st_app_header.idf_ver = new string(bfin.ReadChars(32)).TrimEnd('\0');
                espAppDesc.st_app_header.app_elf_sha256 = bfin.ReadBytes(32);
                // These 20 reads end the description at offset 288, and nothing after it is read.
                espAppDesc.st_app_header.reserv2 = new uint[20];
                for (int i=0;i< 20; i++)
                {
                    espAppDesc.st_app_header.reserv2[i] = bfin.ReadUInt32();
                }
            }
            // Only the project name is returned, while the version and other parsed fields stay in
            // espAppDesc.
            Console.WriteLine($"project_name = {espAppDesc.st_app_header.project_name} version = {espAppDesc.st_app_header.version}");
            return espAppDesc.st_app_header.project_name;
        }
    }
}
