// SKELETON (to be replaced): signatures only so the other parts build.
using System;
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
        public static void* New(ulong size) { return (void*)System.Runtime.InteropServices.Marshal.AllocHGlobal((IntPtr)(long)Math.Max(size, 1UL)); }
        public static void Delete(void* p) { if (p != null) System.Runtime.InteropServices.Marshal.FreeHGlobal((IntPtr)p); }
        public static WD_UTILS.WdUtil* ConstructWdUtil(WD_UTILS.WdUtil* p) { return p; }
        public static UsbStreaming.StreamingDecoder* ConstructStreamingDecoder(UsbStreaming.StreamingDecoder* p, WD_UTILS.WdUtil* u, bool b) { return p; }
        public static void UninitStreamingDecoder(UsbStreaming.StreamingDecoder* p) { }
        public static int InitDriver(IntPtr h) { return 1; }
        public static void UninitDriver() { }
        public static IntPtr WindowHandle { get { return IntPtr.Zero; } }
        public static int BridgedRead(byte* buf, int size, int timeout) { return -1; }
        public static int BridgedReadAutoSized(byte* buf, int size, int timeout) { return -1; }
        public static int BridgedWrite(byte* buf, int size, int timeout) { return -1; }
        public static int BytesRead { get { return 0; } }
        public static int BytesSent { get { return 0; } }
        public static int ErrorCode { get { return 0; } }
        public static int ResetPipe() { return 0; }
        public static int ResetUsb() { return 0; }
        public static void SetStreamingFormat(int f) { }
        public static WD_UTILS.DeviceStatusEnum GetDeviceStatus() { return WD_UTILS.DeviceStatusEnum.DEVICE_STATUS_NOT_READY; }
        public static void StopStreaming(bool b) { }
    }
}
