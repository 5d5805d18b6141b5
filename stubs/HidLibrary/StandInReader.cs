// Simulated ticket reader standing in for the USB HID reader that Lettore2016 drives (vendor 0x1789,
// product 0x7D0). It is idle: no ticket is ever inserted; it keeps only the mirror's height.
using System;
using System.Collections.Generic;

namespace HidLibrary
{
    /// <summary>
    /// Each output report is the report id 0, the command code and its parameters. Each reply is an
    /// 8-byte input report after the report id 0: the command code echoed, then the result (1 done,
    /// 4 no ticket, 0 unknown command) and zeros; Versione adds the firmware version 1.0 after the
    /// result, and Input gives the sensors instead.
    /// </summary>
    public class StandInReader
    {
        public const int VendorId = 0x1789;
        public const int ProductId = 0x7D0;

        /// <summary>
        /// Whether the reader is plugged in; while False, HidDevices.Enumerate finds no device. Set by
        /// tests only.
        /// </summary>
        public static bool Connected = true;

        // Sensor bytes read 0 when active and 1 when not.
        private const byte Active = 0;
        private const byte Inactive = 1;
        private const byte Temperature = 25;

        // Steps above the bottom; 0 is the mirror down.
        private int mirror;

        internal List<byte[]> Answer(byte[] report)
        {
            var replies = new List<byte[]>();
            if (report.Length < 2)
            {
                return replies;
            }
            // Output reports are 64 bytes after the report id; shorter writes are padded with zeros.
            if (report.Length < 65)
            {
                Array.Resize(ref report, 65);
            }
            byte command = report[1];
            switch (command)
            {
                case 1: // Versione
                    replies.Add(Reply(command, 1, 1, 0));
                    break;
                case 11: // Input: insertion, inside, (unused), mirror down, insertion 1 and 2, temperature
                    replies.Add(Reply(command, Inactive, Inactive, 0, this.mirror == 0 ? Active : Inactive,
                        Inactive, Inactive, Temperature));
                    break;
                case 12: // SpecchioSu: hundreds, tens and units of the steps up
                    this.mirror += report[2] * 100 + report[3] * 10 + report[4];
                    Done(replies, command, 1);
                    break;
                case 13: // SpecchioGiu
                    this.mirror = 0;
                    Done(replies, command, 1);
                    break;
                case 15: // first half of a printed row, kept for 16
                    replies.Add(Reply(command, 1));
                    break;
                case 16: // second half of the row, printed
                case 17: // Step
                case 19: // Espelli
                case 20: // Rigetta
                case 21: // Shakera
                case 24: // PrintString
                    Done(replies, command, 1);
                    break;
                case 18: // Prendi: no ticket to take
                case 22: // PrendiInterno
                    Done(replies, command, 4);
                    break;
                default:
                    replies.Add(Reply(command, 0));
                    break;
            }
            return replies;
        }

        /// <summary>
        /// A command that moves or prints is answered twice: once when taken (result 1), once when
        /// finished. Shakera (21) also gets the third reply Lettore2016 always waits for after it.
        /// </summary>
        private static void Done(List<byte[]> replies, byte command, byte result)
        {
            replies.Add(Reply(command, 1));
            replies.Add(Reply(command, result));
            if (command == 21)
            {
                replies.Add(Reply(command, result));
            }
        }

        private static byte[] Reply(byte command, params byte[] values)
        {
            byte[] reply = new byte[9];
            reply[1] = command;
            values.CopyTo(reply, 2);
            return reply;
        }
    }
}
