// Stand-in for the fusion splicer at the other end of the USB cable (behind NativeDriver.cs). Its
// state comes from the seed file that FSM70_SPLICER_SEED names and stays in memory: what is written
// to it is what the next read returns. Every reply is computed from that state.
//
// Seed file: one record a line, "NAME ID=value|ID=value|..."; lines starting with '#' are comments.
//   INF          the fields =INF answers (MODELNAME, FIRMVER, SERNUM, LICENSEDAREA, BOARDVER)
//   DETAIL-a-b   ?GETDETAIL|a|b|ID answers the value of ID (the FPL model name: DETAIL-7-0 FPL785122=...)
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
        static readonly byte[] Nak = { 13, 10, 21 };
        readonly Dictionary<string, Dictionary<string, string>> records = new Dictionary<string, Dictionary<string, string>>();
        int frame;
        bool upgrade;

        public SimulatedSplicer(string seedPath)
        {
            foreach (string line in File.ReadAllLines(seedPath))
            {
                string[] w = line.Split(new[] { ' ' }, 2);
                if (line.StartsWith("#") || w.Length < 2) continue;
                foreach (string field in w[1].Split('|'))
                {
                    string[] kv = field.Split(new[] { '=' }, 2);
                    Record(w[0])[kv[0]] = kv[1];
                }
            }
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
            string text = Encoding.UTF8.GetString(data).TrimEnd('\0', '\r', '\n');
            return text.Length == 0 || text.Any(c => c < ' ') ? null : Command(text, text.Split('|'));
        }

        byte[] Command(string text, string[] p)
        {
            Dictionary<string, string> r;
            switch (p[0])
            {
                case "=INF":
                    return Fields(p[0], Record("INF"), p.Skip(1));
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
