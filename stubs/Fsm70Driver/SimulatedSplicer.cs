// Stand-in for the fusion splicer at the other end of the USB cable (behind NativeDriver.cs). Its
// state comes from the seed file that FSM70_SPLICER_SEED names and stays in memory: what is written
// to it is what the next read returns. Every reply is computed from that state.
//
// Seed file: one record a line, "NAME ID=value|ID=value|..."; lines starting with '#' are comments.
//   INF          the fields =INF answers (MODELNAME, FIRMVER, SERNUM, LICENSEDAREA, BOARDVER)
//   DETAIL-a-b   ?GETDETAIL|a|b|ID answers the value of ID (the FPL model name: DETAIL-7-0 FPL785122=...)
//   SPL-n HEAT-n UTY   settings records: %SPL-n|ID|... reads them, #SPL-n|ID=value|... writes them
//   MEM-n        memory records 1..n: =MEM|COUNT, =MEM|DATA-n
//   NAME-a..b    the same fields for records a to b; a later line changes only the fields it names
//   SECRET size hex, FLUID size hex   the configuration blocks: the hex bytes repeated to size bytes
//   FLASH address text   NUL-ended ASCII text at that hex address of the 16 MiB flash image (the
//                upgrade mode's model name at 3AFFD0; a version at 3AFFE0 becomes FIRMVER on reboot)
//   MODE UPGRADE starts in upgrade mode (the bootloader), which answers the 8-byte headers of Pcug
//   BADBLOCK address size   flash writes touching that hex range are answered as bad blocks (size 0)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Fsm70
{
    internal sealed unsafe class SimulatedSplicer
    {
        const int MODEL_ADDRESS = 0x3AFFD0, VERSION_ADDRESS = 0x3AFFE0; // FsmPCUGConst.ADDRESS_OF_MODEL/_VERSION
        static readonly byte[] Ack = { 13, 10, 6 }, Nak = { 13, 10, 21 };
        readonly byte[] flash = new byte[16 << 20];
        readonly Dictionary<string, Dictionary<string, string>> records = new Dictionary<string, Dictionary<string, string>>();
        readonly Dictionary<string, byte[]> blocks = new Dictionary<string, byte[]>();
        string pendingBlock;
        long badStart, badEnd;
        int frame;
        bool upgrade;

        public SimulatedSplicer(string seedPath)
        {
            for (int i = 0; i < flash.Length; i++) flash[i] = 0xFF;
            foreach (string line in File.ReadAllLines(seedPath))
            {
                string[] w = line.Split(new[] { ' ' }, 2);
                if (line.StartsWith("#") || w.Length < 2) continue;
                string[] arg = w[1].Split(' ');
                if (w[0] == "SECRET" || w[0] == "FLUID")
                {
                    byte[] hex = Enumerable.Range(0, arg[1].Length / 2).Select(i => Convert.ToByte(arg[1].Substring(i * 2, 2), 16)).ToArray();
                    blocks[w[0]] = Enumerable.Range(0, int.Parse(arg[0])).Select(i => hex[i % hex.Length]).ToArray();
                }
                else if (w[0] == "FLASH")
                    Encoding.ASCII.GetBytes(arg[1] + "\0").CopyTo(flash, Convert.ToInt32(arg[0], 16));
                else if (w[0] == "MODE")
                    upgrade = w[1] == "UPGRADE";
                else if (w[0] == "BADBLOCK")
                    badEnd = (badStart = Convert.ToInt64(arg[0], 16)) + Convert.ToInt64(arg[1], 16);
                else
                    foreach (string name in Names(w[0]))
                        foreach (string field in w[1].Split('|'))
                        {
                            string[] kv = field.Split(new[] { '=' }, 2);
                            Record(name)[kv[0]] = kv[1];
                        }
            }
        }

        static IEnumerable<string> Names(string name)
        {
            Match m = Regex.Match(name, @"^(.+-)(\d+)\.\.(\d+)$");
            if (!m.Success) return new[] { name };
            int first = int.Parse(m.Groups[2].Value);
            return Enumerable.Range(first, int.Parse(m.Groups[3].Value) - first + 1).Select(n => m.Groups[1].Value + n);
        }

        Dictionary<string, string> Record(string name)
        {
            Dictionary<string, string> r;
            if (!records.TryGetValue(name, out r)) records[name] = r = new Dictionary<string, string>();
            return r;
        }

        /// <summary>After a reboot: leaving upgrade mode, the firmware reports the version in flash.</summary>
        public void SetMode(bool upgradeMode)
        {
            upgrade = upgradeMode;
            if (!upgrade) Record("INF")["FIRMVER"] = Version;
        }

        string Version
        {
            get { string v = FlashText(VERSION_ADDRESS); return v != "" ? v : Record("INF")["FIRMVER"]; }
        }

        string FlashText(int address)
        {
            int n = 0;
            while (n < 16 && flash[address + n] != 0 && flash[address + n] != 0xFF) n++;
            return Encoding.ASCII.GetString(flash, address, n);
        }

        /// <summary>Takes one write from the PC; returns the reply message or null for none.</summary>
        public byte[] Receive(byte[] data)
        {
            if (upgrade) return data.Length < 8 ? null : Header(data);
            if (pendingBlock != null)
            {
                blocks[pendingBlock] = data;
                pendingBlock = null;
                return null;
            }
            string text = Encoding.UTF8.GetString(data).TrimEnd('\0', '\r', '\n');
            return text.Length == 0 || text.Any(c => c < ' ') ? null : Command(text, text.Split('|'));
        }

        byte[] Command(string text, string[] p)
        {
            Dictionary<string, string> r;
            byte[] block;
            Match m = Regex.Match(p[0], @"^([%#])(SPL|HEAT|UTY)0?(-\d+)?$");
            if (m.Success)
            {
                if (!records.TryGetValue(m.Groups[2].Value + m.Groups[3].Value, out r)) return Nak;
                if (m.Groups[1].Value == "%") return Fields(p[0], r, p.Skip(1));
                string[][] set = p.Skip(1).Select(f => f.Split(new[] { '=' }, 2)).ToArray();
                if (!set.All(kv => kv.Length == 2 && r.ContainsKey(kv[0]))) return Nak;
                foreach (string[] kv in set) r[kv[0]] = kv[1];
                return Ack;
            }
            switch (p[0])
            {
                case "=INF":
                    return Fields(p[0], Record("INF"), p.Skip(1));
                case "=MEM":
                    if (text == "=MEM|COUNT") return Text(text + "=" + records.Keys.Count(k => k.StartsWith("MEM-")));
                    return p.Length == 2 && p[1].StartsWith("DATA-") && records.TryGetValue("MEM" + p[1].Substring(4), out r) ? Fields(text, r, r.Keys) : Nak;
                case "?GETCONFIGURATIONSECRET":
                case "?GETCONFIGURATIONFLUID":
                    return blocks.TryGetValue(p[0].Substring(17), out block) ? (byte[])block.Clone() : Nak;
                case "?SETCONFIGURATIONSECRET":
                case "?SETCONFIGURATIONFLUID":
                    if (!blocks.ContainsKey(p[0].Substring(17))) return Nak;
                    pendingBlock = p[0].Substring(17);
                    return new byte[] { 6 };
                case "?UPG":
                    NativeDriver.Reboot(true);
                    return Ack;
                case "?GETDETAIL":
                    return p.Length == 4 && records.TryGetValue("DETAIL-" + p[1] + "-" + p[2], out r) && r.ContainsKey(p[3]) ? Text(r[p[3]]) : Nak;
            }
            return Nak;
        }

        /// <summary>Upgrade mode: big-endian header command(2) address(4) size(2), then the data of a
        /// flash write. Information (model 0x20, version 0x21, 0x51) comes back as the header with
        /// size 16 and 16 bytes of text; flash writes echo the header (size 0: a bad block), flash reads add the data;
        /// reboot (0x80) answers nothing; anything else gets command 0xFFFF.</summary>
        byte[] Header(byte[] d)
        {
            int command = d[0] << 8 | d[1], size = d[6] << 8 | d[7];
            long address = (uint)(d[2] << 24 | d[3] << 16 | d[4] << 8 | d[5]);
            bool inFlash = address + size <= flash.Length;
            byte[] data = new byte[16];
            switch (command)
            {
                case 0x00:
                    return Reply(command, address, 0, null);
                case 0x20:
                case 0x21:
                case 0x51:
                    string info = command == 0x20 ? FlashText(MODEL_ADDRESS) : command == 0x21 ? Version : "";
                    Encoding.ASCII.GetBytes(info.Substring(0, Math.Min(16, info.Length))).CopyTo(data, 0);
                    return Reply(command, address, 16, data);
                case 0x40:
                    if (!inFlash || d.Length < 8 + size) break;
                    if (address < badEnd && address + size > badStart) return Reply(command, address, 0, null);
                    Array.Copy(d, 8, flash, address, size);
                    return Reply(command, address, size, null);
                case 0x41:
                    if (!inFlash) break;
                    data = new byte[size];
                    Array.Copy(flash, address, data, 0, size);
                    return Reply(command, address, size, data);
                case 0x80:
                    NativeDriver.Reboot(false);
                    return null;
            }
            return Reply(0xFFFF, address, 0, null);
        }

        static byte[] Reply(int command, long address, int size, byte[] data)
        {
            return new[] { command >> 8, command, (int)(address >> 24), (int)(address >> 16), (int)(address >> 8), (int)address, size >> 8, size }
                .Select(b => (byte)b).Concat(data ?? new byte[0]).ToArray();
        }

        static byte[] Fields(string header, Dictionary<string, string> r, IEnumerable<string> ids)
        {
            return ids.All(r.ContainsKey) ? Text(header + string.Concat(ids.Select(id => "|" + id + "=" + r[id]))) : Nak;
        }

        static byte[] Text(string s) { return Encoding.UTF8.GetBytes(s); }

        /// <summary>Draws the next 800x480 test-pattern frame: diagonal bands moving with the frame
        /// counter, and in YUV422 (Y0 U Y1 V) colour running across (U) and down (V).</summary>
        public int Frame(byte* buf, int bytesPerPixel)
        {
            int f = frame++;
            for (int y = 0; y < 480; y++)
                for (int x = 0; x < 800; x++)
                {
                    byte* p = buf + (y * 800 + x) * bytesPerPixel;
                    p[0] = (byte)((x + y) / 4 + f * 4);
                    if (bytesPerPixel == 2) p[1] = (byte)((x & 1) == 0 ? x * 255 / 800 : y * 255 / 480);
                }
            return 800 * 480 * bytesPerPixel;
        }
    }
}
