// Stand-in device: the Profibus PA bus behind the stand-in Profibus gateway, with one PA device (profile 3.02) at
// address 126 (a PA device's address as delivered). The device holds its records by slot and index: the directory
// (slot 1, index 0 the header, index 1 the directory object), the block objects of its physical, transducer and function
// block, the physical block's DIAGNOSIS (4 bytes, block index + 13) and the I&M function at slot 0, index 255 (a written
// call header selects the record the next read answers; I&M0 holds the PA profile id). Requests: "READ slot index"
// (answers the record as hex) and "WRITE slot index hex" (answers "OK"); failures answer "ERROR ...".
using System;
using System.Collections.Generic;
using System.Linq;

namespace StandInDtms
{
    public static class ProfibusBus
    {
        public const string DeliveryAddress = "126";
        private static readonly Dictionary<string, PaDevice> s_Devices = new Dictionary<string, PaDevice> { { DeliveryAddress, new PaDevice() } };

        /// <summary>Sets the DIAGNOSIS of the device at address (byte 1 in the high bits).</summary>
        public static void SetStatus(string address, uint diagnosis) { lock (s_Devices) s_Devices[address].Diagnosis = diagnosis; }

        public static string Execute(string address, string request)
        {
            lock (s_Devices)
            {
                PaDevice dev;
                if (address == null || !s_Devices.TryGetValue(address, out dev)) return "ERROR no device at address " + address;
                string[] p = request.Split(' ');
                int slot, index;
                if (p.Length < 3 || !int.TryParse(p[1], out slot) || !int.TryParse(p[2], out index)) return "ERROR unknown command " + request;
                try
                {
                    if (p[0] == "READ" && p.Length == 3) return Hex(dev.Read(slot, index));
                    if (p[0] == "WRITE" && p.Length == 4) { dev.Write(slot, index, Bytes(p[3])); return "OK"; }
                }
                catch (ArgumentException e) { return "ERROR " + e.Message; }
                return "ERROR unknown command " + request;
            }
        }

        internal static string Hex(byte[] b) { return string.Concat(b.Select(x => x.ToString("x2"))); }
        internal static byte[] Bytes(string hex) { return Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(2 * i, 2), 16)).ToArray(); }

        private class PaDevice
        {
            private const int ImIndex = 255, Im0 = 65000, DiagnosisIndex = 13;
            // block object byte, slot, first index, parameter count: physical, transducer, function (analog input) block
            private static readonly int[][] s_Blocks = { new[] { 1, 0, 16, 14 }, new[] { 3, 1, 16, 10 }, new[] { 2, 1, 40, 10 } };
            public uint Diagnosis;
            private byte[] m_ImCall = new byte[0];

            public byte[] Read(int slot, int index)
            {
                if (slot == 1 && index == 0)   // directory header: id, revision, directory objects, entries, first composite list entry, its count
                    return Words(0, 1, 1, 2 * s_Blocks.Length, 1, s_Blocks.Length);
                if (slot == 1 && index == 1)   // composite list directory (first entry and count per block kind), then each block's slot, index, parameter count
                    return s_Blocks.SelectMany((b, i) => new[] { (byte)1, (byte)(s_Blocks.Length + 1 + i) }.Concat(Word(1)))
                        .Concat(s_Blocks.SelectMany(b => new[] { (byte)b[1], (byte)b[2] }.Concat(Word(b[3])))).ToArray();
                if (slot == 0 && index == ImIndex)
                {
                    if (m_ImCall.Length < 4 || (m_ImCall[2] << 8 | m_ImCall[3]) != Im0) throw new ArgumentException("no I&M record selected");
                    return m_ImCall.Take(4).Concat(ImRecord()).ToArray();
                }
                int[] block = s_Blocks.FirstOrDefault(b => b[1] == slot && index >= b[2] && index < b[2] + b[3]);
                if (block == null) throw new ArgumentException("invalid slot/index " + slot + "/" + index);
                if (index == block[2])   // block object: reserved, block object, parent class, class, DD reference and revision, profile, profile revision 3.02, execution time, parameters, view 1, views
                    return new byte[] { 0, (byte)block[0], 1, 1, 0, 0, 0, 0, 0, 1, 0x40, 0x02, 0x03, 0x02, 0 }.Concat(Word(block[3])).Concat(Word(0)).Concat(new byte[] { 0 }).ToArray();
                if (block[0] == 1 && index == block[2] + DiagnosisIndex) return BitConverter.GetBytes(Diagnosis).Reverse().ToArray();
                throw new ArgumentException("parameter " + slot + "/" + index + " not readable");
            }

            public void Write(int slot, int index, byte[] data)
            {
                if (slot == 0 && index == ImIndex) { m_ImCall = data; return; }
                // the stand-in takes a written DIAGNOSIS as its simulated condition (a real device computes it)
                if (slot == s_Blocks[0][1] && index == s_Blocks[0][2] + DiagnosisIndex && data.Length == 4) { Diagnosis = BitConverter.ToUInt32(data.Reverse().ToArray(), 0); return; }
                throw new ArgumentException("parameter " + slot + "/" + index + " not writable");
            }

            /// <summary>I&amp;M0: manufacturer specific header, manufacturer id, order id, serial number, hardware and software revision,
            /// revision counter, profile id (PA 0x9700), profile specific type, I&amp;M version, supported records.</summary>
            private static byte[] ImRecord()
            {
                Func<string, int, byte[]> text = (s, n) => System.Text.Encoding.ASCII.GetBytes(s.PadRight(n));
                return new byte[10].Concat(Word(0x1a)).Concat(text("PA-DEVICE-1", 20)).Concat(text("0000126", 16)).Concat(Word(1))
                    .Concat(new byte[] { (byte)'V', 1, 0, 0 }).Concat(Word(0)).Concat(Word(0x9700)).Concat(Word(0x0001)).Concat(Word(0x0101)).Concat(Word(0)).ToArray();
            }

            private static byte[] Word(int v) { return new[] { (byte)(v >> 8), (byte)v }; }
            private static byte[] Words(params int[] v) { return v.SelectMany(Word).ToArray(); }
        }
    }
}
