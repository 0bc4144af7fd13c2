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
        static readonly byte[] Ack = { 13, 10, 6 }, Nak = { 13, 10, 21 };
        readonly Dictionary<string, Dictionary<string, string>> records = new Dictionary<string, Dictionary<string, string>>();
        readonly Dictionary<string, byte[]> blocks = new Dictionary<string, byte[]>();
        string pendingBlock;
        int frame;
        bool upgrade;

        public SimulatedSplicer(string seedPath)
        {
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

        public void SetMode(bool upgradeMode) { upgrade = upgradeMode; }

        /// <summary>Takes one write from the PC; returns the reply message or null for none.</summary>
        public byte[] Receive(byte[] data)
        {
            if (upgrade) return null;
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
                case "?GETDETAIL":
                    return p.Length == 4 && records.TryGetValue("DETAIL-" + p[1] + "-" + p[2], out r) && r.ContainsKey(p[3]) ? Text(r[p[3]]) : Nak;
            }
            return Nak;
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
