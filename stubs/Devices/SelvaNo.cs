// Stand-in for the SelvaNo USB-CDC filter wheel (not the hardware): binary frames over standard input and output,
// little-endian, each ending in the XOR of the bytes before it. A request is A5 08 <command:4> <value:4> <xor>:
// 0x1001 POSITION (value: a slot, 0-based, or 0xFFFFFFFF to calibrate), 0x1002 SLOTS, 0x1003 STATE. POSITION and
// SLOTS are answered A5 08 <command> <result:4> <xor> (POSITION 0 when started, -1 busy, -3 not calibrated, -4 no
// such slot; SLOTS the slot count, 0 before calibration), STATE A5 0C <command> <state> <position> <slots> <5 reserved>
// <xor> (state 0 idle, 1 calibrating, 2 moving). The wheel turns one way, a slot every 0.3 s; calibrating turns it
// once round to count its slots and stops at slot 0. Its firmware writes a text line before each POSITION answer.
// A frame with a bad checksum is dropped unanswered. Start: selvano [slots (default 7) [calibrated]]
//   socat pty,raw,echo=0,link=/tmp/ttySelvaNo EXEC:"mono bin/Devices.exe selvano 7"
using System;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace Devices
{
    [Device("selvano")]
    static class SelvaNo
    {
        const uint Position = 0x1001, Slots = 0x1002, State = 0x1003;
        const double SlotTime = 0.3;

        public static void Run(string[] args)
        {
            int slots = args.Length > 0 ? int.Parse(args[0]) : 7;
            bool calibrated = args.Length > 1 && args[1] == "calibrated";
            int state = 0, position = 0, from = 0, steps = 0;   // a turn under way: from where, how many slots
            var clock = Stopwatch.StartNew();
            double started = 0;
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            var frame = new byte[11];
            while (true)
            {
                // a frame: A5, its length, then that many bytes and the checksum
                int b;
                while ((b = input.ReadByte()) != 0xA5) if (b < 0) return;
                frame[0] = 0xA5;
                if ((b = input.ReadByte()) < 0) return;
                frame[1] = (byte)b;
                if (b != 8) { Console.Error.WriteLine("<- length " + b + ", dropped"); continue; }
                for (int got = 2, n; got < 11; got += n)
                    if ((n = input.Read(frame, got, 11 - got)) <= 0) return;
                byte xor = 0;
                for (int i = 0; i < 10; i++) xor ^= frame[i];
                if (xor != frame[10]) { Console.Error.WriteLine("<- " + BitConverter.ToString(frame) + "  bad checksum, dropped"); continue; }

                // the turn since the last frame
                if (state != 0)
                {
                    int done = (int)((clock.Elapsed.TotalSeconds - started) / SlotTime);
                    position = (from + Math.Min(done, steps)) % slots;
                    if (done >= steps)
                    {
                        if (state == 1) calibrated = true;
                        state = 0;
                    }
                }

                uint command = BitConverter.ToUInt32(frame, 2);
                int value = BitConverter.ToInt32(frame, 6);
                byte[] reply;
                string text = null;
                if (command == State)
                {
                    reply = new byte[15];
                    reply[6] = (byte)state;
                    reply[7] = (byte)position;
                    reply[8] = (byte)(calibrated ? slots : 0);
                }
                else
                {
                    int result;
                    if (command == Slots) result = calibrated ? slots : 0;
                    else if (command != Position) result = -2;
                    else if (state != 0) result = -1;
                    else if (value == -1)
                    {
                        // once round from the index at slot 0
                        text = "calibrating";
                        result = 0;
                        state = 1;
                        steps = (slots - position) % slots + slots;
                    }
                    else if (!calibrated) result = -3;
                    else if (value < 0 || value >= slots) result = -4;
                    else
                    {
                        text = "goto " + value;
                        result = 0;
                        state = value == position ? 0 : 2;
                        steps = (value - position + slots) % slots;
                    }
                    if (result == 0 && state != 0)
                    {
                        from = position;
                        started = clock.Elapsed.TotalSeconds;
                    }
                    reply = new byte[11];
                    BitConverter.GetBytes(result).CopyTo(reply, 6);
                }
                reply[0] = 0xA5;
                reply[1] = (byte)(reply.Length - 3);
                Array.Copy(frame, 2, reply, 2, 4);
                for (int i = 0; i < reply.Length - 1; i++) reply[reply.Length - 1] ^= reply[i];
                Console.Error.WriteLine("<- " + BitConverter.ToString(frame) + "  -> " + BitConverter.ToString(reply)
                    + "  state " + state + " position " + position + " slots " + (calibrated ? slots : 0));
                if (text != null)
                {
                    byte[] line = Encoding.ASCII.GetBytes(text + "\r\n");
                    output.Write(line, 0, line.Length);
                }
                output.Write(reply, 0, reply.Length);
                output.Flush();
            }
        }
    }
}
