// Stand-in for the splicer's native USB driver under Fsm70.UsbCoreClass (NativeDriver, WD_UTILS,
// UsbStreaming): unmanaged memory, the bulk pipe, attach/detach events and live video. On the other
// end of the cable is the simulated splicer (SimulatedSplicer.cs), plugged in while the environment
// variable FSM70_SPLICER_SEED names its seed file. Replies are whole messages: a read takes the
// next one (up to the buffer size) and waits up to its timeout for it (0 or less: no limit).
// Transfers return 0 when done (BytesRead/BytesSent give the counts), -1 with ErrorCode set when not.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;

namespace WD_UTILS
{
    public struct WdUtil { public int reserved; }
    public enum DeviceStatusEnum { DEVICE_STATUS_READY, DEVICE_STATUS_NOT_READY }
}

namespace UsbStreaming
{
    public struct StreamingDecoder { public int reserved; }
}

namespace Fsm70
{
    public static unsafe class NativeDriver
    {
        public const int ERROR_NO_DEVICE = 1, ERROR_TIMEOUT = 2;
        const int FRAME_INTERVAL = 100, ATTACH_DELAY = 500, REBOOT_DETACH = 200, REBOOT_ATTACH = 1200;

        static readonly object Sync = new object();
        static readonly Queue<byte[]> Pipe = new Queue<byte[]>();
        static SimulatedSplicer splicer;
        static string seedPath;
        static bool plugged, streamEnded = true;
        static int generation, format;
        static DateTime nextFrame;

        public static IntPtr WindowHandle { get; private set; }
        public static int BytesRead { get; private set; }
        public static int BytesSent { get; private set; }
        public static int ErrorCode { get; private set; }

        public static void* New(ulong size) { return (void*)Marshal.AllocHGlobal((IntPtr)(long)Math.Max(size, 1UL)); }
        public static void Delete(void* p) { if (p != null) Marshal.FreeHGlobal((IntPtr)p); }
        public static WD_UTILS.WdUtil* ConstructWdUtil(WD_UTILS.WdUtil* p) { return p; }
        public static UsbStreaming.StreamingDecoder* ConstructStreamingDecoder(UsbStreaming.StreamingDecoder* p, WD_UTILS.WdUtil* u, bool b) { return p; }
        public static void UninitStreamingDecoder(UsbStreaming.StreamingDecoder* p) { }

        /// <summary>0 when the splicer is plugged in; it attaches shortly after, from another thread.</summary>
        public static int InitDriver(IntPtr handle)
        {
            string seed = Environment.GetEnvironmentVariable("FSM70_SPLICER_SEED");
            int gen;
            lock (Sync)
            {
                WindowHandle = handle;
                if (string.IsNullOrEmpty(seed)) return ErrorCode = ERROR_NO_DEVICE;
                if (seed != seedPath) { splicer = new SimulatedSplicer(seed); seedPath = seed; }
                gen = ++generation;
            }
            Later(ATTACH_DELAY, () => Plug(true, gen, null));
            return 0;
        }

        public static void UninitDriver()
        {
            bool was;
            lock (Sync) { was = plugged; generation++; Unplug(); }
            if (was) UsbCoreClass.FireDetachEvent();
        }

        /// <summary>The splicer restarts into upgrade mode or back: detach, then attach in the new mode.</summary>
        internal static void Reboot(bool upgrade)
        {
            int gen = generation;
            Later(REBOOT_DETACH, () => Plug(false, gen, null));
            Later(REBOOT_ATTACH, () => Plug(true, gen, upgrade));
        }

        static void Later(int ms, ThreadStart a)
        {
            new Thread(() => { Thread.Sleep(ms); a(); }) { IsBackground = true }.Start();
        }

        static void Plug(bool on, int gen, bool? upgrade)
        {
            lock (Sync)
            {
                if (gen != generation) return;
                Unplug();
                if (upgrade != null) splicer.SetMode(upgrade.Value);
                plugged = on;
            }
            if (on) UsbCoreClass.FireAttachEvent(); else UsbCoreClass.FireDetachEvent();
        }

        static void Unplug()
        {
            plugged = false;
            streamEnded = true;
            Pipe.Clear();
            Monitor.PulseAll(Sync);
        }

        public static int BridgedWrite(byte* buf, int size, int timeout)
        {
            lock (Sync)
            {
                BytesSent = 0;
                if (!plugged) { ErrorCode = ERROR_NO_DEVICE; return -1; }
                byte[] data = new byte[size];
                Marshal.Copy((IntPtr)buf, data, 0, size);
                byte[] reply = splicer.Receive(data);
                if (reply != null) { Pipe.Enqueue(reply); Monitor.PulseAll(Sync); }
                BytesSent = size;
                return ErrorCode = 0;
            }
        }

        public static int BridgedRead(byte* buf, int size, int timeout)
        {
            lock (Sync)
            {
                BytesRead = 0;
                DateTime end = DateTime.Now.AddMilliseconds(timeout);
                while (plugged && Pipe.Count == 0)
                {
                    int left = timeout <= 0 ? Timeout.Infinite : (int)(end - DateTime.Now).TotalMilliseconds;
                    if (timeout > 0 && left <= 0) break;
                    Monitor.Wait(Sync, left);
                }
                if (!plugged || Pipe.Count == 0) { ErrorCode = plugged ? ERROR_TIMEOUT : ERROR_NO_DEVICE; return -1; }
                byte[] reply = Pipe.Dequeue();
                Marshal.Copy(reply, 0, (IntPtr)buf, Math.Min(size, reply.Length));
                BytesRead = Math.Min(size, reply.Length);
                return ErrorCode = 0;
            }
        }

        public static int BridgedReadAutoSized(byte* buf, int size, int timeout) { return BridgedRead(buf, size, timeout); }

        public static int ResetPipe()
        {
            lock (Sync) { Pipe.Clear(); return plugged ? 0 : ERROR_NO_DEVICE; }
        }

        public static int ResetUsb() { return ResetPipe(); }

        public static void SetStreamingFormat(int f) { lock (Sync) format = f; }

        public static WD_UTILS.DeviceStatusEnum GetDeviceStatus()
        {
            lock (Sync) return plugged ? WD_UTILS.DeviceStatusEnum.DEVICE_STATUS_READY : WD_UTILS.DeviceStatusEnum.DEVICE_STATUS_NOT_READY;
        }

        /// <summary>Empties the video FIFO; true also ends the stream (ReadFrame then returns -1).</summary>
        public static void StopStreaming(bool end)
        {
            lock (Sync) { streamEnded = end; nextFrame = DateTime.Now; Monitor.PulseAll(Sync); }
        }

        /// <summary>Waits for the next frame of the stream (format 131: 1 byte a pixel, 133: YUV422)
        /// and returns its size, or -1 when the stream has ended or the splicer is gone.</summary>
        public static int ReadFrame(byte* buf)
        {
            lock (Sync)
            {
                int left;
                while (plugged && !streamEnded && (left = (int)(nextFrame - DateTime.Now).TotalMilliseconds) > 0)
                    Monitor.Wait(Sync, left);
                if (!plugged || streamEnded) return -1;
                nextFrame = DateTime.Now.AddMilliseconds(FRAME_INTERVAL);
                return splicer.Frame(buf, format == 133 ? 2 : 1);
            }
        }
    }
}
