/*
 * Wraps a native USB driver behind IUsbService and keeps driver, buffer and streaming state in
 * static fields that every instance shares; the most recently constructed instance receives the
 * Attached, Detached and PowerChanged events. Each constructor runs Init to allocate the native
 * util object, the streaming decoder and two bulk buffers and to create the locks. Dispose frees
 * these after it stops streaming and releases the driver. Transfer methods return -1 until the
 * driver is initialised. StreamingStart launches a background thread, and StreamingStop waits for
 * that thread and then aborts it.
 */
using System;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualC;
namespace Fsm70 {
	[Guid("6D7468CC-D7DA-41FA-8988-C23DEBF93EEC")]
    public partial class UsbCoreClass : IUsbService, IDisposable {
        private static int WIDTH_PIXELS;
        private static int HEIGHT_PIXELS;
        private static int TOTAL_PIXELS;
        private static int RECV_BULK_BUF_SIZE;
        private static int SEND_BULK_BUF_SIZE;
        private static IntPtr Handle;
        /// <summary>
        /// Set only when NativeDriver.InitDriver returns 0; every transfer method checks this flag
        /// first.
        /// </summary>
        private static bool DriverInitialized;
        private static unsafe UsbStreaming.StreamingDecoder* Strm;
        /// <summary>
        /// Assigned in Init; the static Fire methods raise events on this instance, so a
        /// constructed instance must exist before they are called.
        /// </summary>
        private static UsbCoreClass Instance;
        private static unsafe WD_UTILS.WdUtil* Ut;
        private static unsafe byte* RecvBufferBulk;
        private static unsafe byte* SendBufferBulk;
        private static bool InStreaming;
        private static int Wp;
        private static int Rp;
        private static DateTime TimeThatBmpWasSent;
        private static Thread StreamingThread;
        private static AutoResetEvent DecodeSignal;
        private static ReaderWriterLock RwLock;
        private static volatile bool EndOfStreaming;
        private static object SyncUsb;
        private static object SyncFlags;
        public static Thread PreviousThread;
        public static int PreviousThreadId;
        public static int PrevDirection;
        public static ThreadPriority ThPriority;

	public virtual event UsbSimpleEventHandler Attached;
	protected virtual void raise_Attached()
	{
	   // Copying the delegate before the null check keeps a subscriber that another thread removes
	   // between the check and the call from causing a null call; the other raise methods follow
	   // the same pattern.
	   UsbSimpleEventHandler handler = this.Attached;
	   if (handler != null)
		handler();
	}
	public virtual event UsbSimpleEventHandler Detached;
	protected virtual void raise_Detached()
	{
	   UsbSimpleEventHandler handler = this.Detached;
	   if (handler != null)
		handler();
	}
	public virtual event UsbSimpleEventHandler PowerChanged;
	protected virtual void raise_PowerChanged()
	{
	   UsbSimpleEventHandler handler = this.PowerChanged;
	   if (handler != null)
		handler();
	}
	public virtual event UsbSimpleEventHandler StreamingTerminated;
	protected virtual void raise_StreamingTerminated()
	{
	   UsbSimpleEventHandler handler = this.StreamingTerminated;
	   if (handler != null)
		handler();
	}
	public virtual event ImageReceivedEventHandler ImageReceived;
	protected virtual void raise_ImageReceived(System.Drawing.Bitmap bmp)
	{
	   ImageReceivedEventHandler handler = this.ImageReceived;
	   if (handler != null)
		handler(bmp);
	}

        /// <summary>
        /// These static thunks let Control.Invoke run the raise methods on the shared instance
        /// through a MethodInvoker.
        /// </summary>
        private static void AttachCall()
        {
            Instance.raise_Attached();
        }

        private static void DetachCall()
        {
            Instance.raise_Detached();
        }

        private static void PowerChangeCall()
        {
            Instance.raise_PowerChanged();
        }

    static UsbCoreClass() {
        // TOTAL_PIXELS is WIDTH_PIXELS × HEIGHT_PIXELS, 800 × 480 = 384000, and each bulk buffer
        // size is four bytes per pixel of that: 384000 × 4 = 1536000.
        SEND_BULK_BUF_SIZE = 1536000;
        RECV_BULK_BUF_SIZE = 1536000;
        HEIGHT_PIXELS = 480;
        WIDTH_PIXELS = 800;
        TOTAL_PIXELS = 384000;
        Handle = default(IntPtr);
        TimeThatBmpWasSent = default(DateTime);
    }

        /// <summary>
        /// Runs Attached on the thread that owns the control for NativeDriver.WindowHandle, through
        /// a blocking Invoke. If no control matches that handle, or if any exception occurs
        /// (including one thrown by a handler inside Invoke), the event is raised directly on the
        /// calling thread instead.
        /// </summary>
        public static void FireAttachEvent()
        {
            try
            {
                Control c = Control.FromHandle(NativeDriver.WindowHandle);
                if (c != null)
                {
                    c.Invoke(new MethodInvoker(AttachCall));
                }
                else
                {
                    //if handle not assigned
                    Instance.raise_Attached();
                }
            }
            catch (Exception)
            {
                Instance.raise_Attached();
            }
        }

        /// <summary>
        /// Routes Detached the same way FireAttachEvent routes Attached.
        /// </summary>
        public static void FireDetachEvent()
        {
            try
            {
                Control c = Control.FromHandle(NativeDriver.WindowHandle);
                if (c != null)
                {
                    c.Invoke(new MethodInvoker(DetachCall));
                }
                else
                {
                    //if handle not assigned
                    Instance.raise_Detached();
                }
            }
            catch (Exception)
            {
                Instance.raise_Detached();
            }
        }

        /// <summary>
        /// Routes PowerChanged the same way FireAttachEvent routes Attached.
        /// </summary>
        public static void FirePowerChangeEvent()
        {
            try
            {
                Control c = Control.FromHandle(NativeDriver.WindowHandle);
                if (c != null)
                {
                    c.Invoke(new MethodInvoker(PowerChangeCall));
                }
                else
                {
                    //if handle not assigned
                    Instance.raise_PowerChanged();
                }
            }
            catch (Exception)
            {
                Instance.raise_PowerChanged();
            }
        }

        /// <summary>
        /// Takes the SyncUsb monitor and holds it until SyncUsbExit is called on the same thread.
        /// If the caller differs from the last recorded thread, it sleeps 20 ms while holding the
        /// lock, records the caller's id and returns true; otherwise it returns false. For example,
        /// thread 5 after thread 5 gets false at once, and thread 7 next waits 20 ms and gets true.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool SyncUsbEnter()
        {
            Monitor.Enter(SyncUsb);
            Thread currentThread = Thread.CurrentThread;
            if (currentThread.ManagedThreadId != PreviousThreadId)
            {
                Thread.Sleep(20);
                PreviousThreadId = currentThread.ManagedThreadId;
                return true;
            }
            else
                return false;
        }

        public static void SyncUsbExit()
        {
            Monitor.Exit(SyncUsb);
        }

        /// <summary>
        /// StreamingStart and StreamingStop take this monitor to read and set InStreaming.
        /// </summary>
        public static void SyncForFlagEnter()
        {
            Monitor.Enter(SyncFlags);
        }

        public static void SyncForFlagExit()
        {
            Monitor.Exit(SyncFlags);
        }

		/// <summary>
		/// Must run before any static lock or Fire method is used, because SyncUsb, SyncFlags,
		/// DecodeSignal, RwLock and Instance are assigned only here.
		/// </summary>
		private unsafe void Init()
        {
            // Allocates raw memory for the util object and constructs it in place. If construction
            // throws, the finally block frees the memory; after success, Ut owns the pointer, and
            // a null allocation leaves Ut null.
            WD_UTILS.WdUtil* utilMemory = (WD_UTILS.WdUtil*)NativeDriver.New(1UL);
            bool utilConstructed = false;
            try
            {
                if (utilMemory != null)
                    Ut = NativeDriver.ConstructWdUtil(utilMemory);
                else
                    Ut = null;
                utilConstructed = true;
            }
            finally
            {
                if (!utilConstructed)
                    NativeDriver.Delete(utilMemory);
            }

            // The decoder is built the same way and is given Ut, so Ut has to exist before the
            // decoder is created.
            UsbStreaming.StreamingDecoder* decoderMemory = (UsbStreaming.StreamingDecoder*)NativeDriver.New(2146UL);
            bool decoderConstructed = false;
            try
            {
                if (decoderMemory != null)
                    Strm = NativeDriver.ConstructStreamingDecoder(decoderMemory, Ut, true);
                else
                    Strm = null;
                decoderConstructed = true;
            }
            finally
            {
                if (!decoderConstructed)
                    NativeDriver.Delete(decoderMemory);
            }

            RecvBufferBulk = (byte*)NativeDriver.New((ulong)RECV_BULK_BUF_SIZE);
            SendBufferBulk = (byte*)NativeDriver.New((ulong)SEND_BULK_BUF_SIZE);

            DecodeSignal = new AutoResetEvent(false);
            RwLock = new ReaderWriterLock();
            SyncUsb = new object();
            SyncFlags = new object();
            Instance = this;		

            GC.Collect();

            Wp = 0;
            Rp = 0;
        }
		

        /// <summary>
        /// Stores the window handle in the shared Handle and treats an InitDriver result of 0 as
        /// success. Any other value leaves the driver uninitialised, so transfers return -1 until
        /// ReinitDriver succeeds.
        /// </summary>
        public UsbCoreClass(IntPtr _handle) {
            Handle = _handle;
            this.Init();
            if(NativeDriver.InitDriver(Handle) == 0) {
                DriverInitialized = true;	
            } else {
                DriverInitialized = false;
            }
        }

        /// <summary>
        /// Allocates native memory and locks but never initialises the driver, so ReinitDriver is
        /// needed before any transfer.
        /// </summary>
        public UsbCoreClass() {
            Handle = IntPtr.Zero;
            this.Init();
            DriverInitialized = false;
        }

        /// <summary>
        /// Streaming is stopped and the driver is released before the buffers are freed. The
        /// decoder, which was built with Ut, is uninitialised and deleted before Ut itself.
        /// </summary>
        private unsafe void Destruct()
        {
            this.StreamingStop();

            this.UninitDriver();
			
            NativeDriver.Delete(SendBufferBulk);
            SendBufferBulk = null;
            NativeDriver.Delete(RecvBufferBulk);
            RecvBufferBulk = null;
			
            if(Strm != null)
            {
                NativeDriver.UninitStreamingDecoder(Strm);
                NativeDriver.Delete(Strm);
                Strm = null;
            }
			
            if(Ut != null)
            {
                NativeDriver.Delete(Ut);
                Ut = null;
            }
        }	
		
		/// <summary>
		/// Sets the auto-reset event, which releases one waiting thread, or lets the next wait
		/// return at once if no thread is waiting.
		/// </summary>
		public static void SetDecodeSignal()
        {
            DecodeSignal.Set();
        }

        public virtual unsafe int Read(IntPtr buf, int size, int timeout)
        {
            if (DriverInitialized)
            {
                return NativeDriver.BridgedRead((byte*)buf.ToPointer(), size, timeout);
            }
            return -1;
        }

        public virtual unsafe int ReadAutoSized(IntPtr buf, int limitSize, int timeout)
        {
            if (DriverInitialized)
            {
                return NativeDriver.BridgedReadAutoSized((byte*)buf.ToPointer(), limitSize, timeout);
            }
            return -1;
        }

        /// <summary>
        /// Copies the first size bytes of buf into temporary unmanaged memory for the native write
        /// and frees that memory afterwards. A size larger than buf.Length makes Marshal.Copy throw
        /// before anything is written.
        /// </summary>
        public virtual unsafe int WriteByteArray(byte[] buf, int size, int timeout)
        {
            if (DriverInitialized)
            {
                IntPtr vBuf = Marshal.AllocCoTaskMem(size);
                Marshal.Copy(buf, 0, vBuf, size);
                int ret = NativeDriver.BridgedWrite((byte*)vBuf.ToPointer(), size, timeout);
                Marshal.FreeCoTaskMem(vBuf);
                return ret;
            }
            return -1;
        }

        /// <summary>
        /// Clamps size to buf.Length; for example, size 1024 with a 512-byte array reads at most
        /// 512 bytes. The whole clamped length is copied back into buf, whatever count the read
        /// returns.
        /// </summary>
        public virtual unsafe int ReadByteArray(byte[] buf, int size, int timeout)
        {
            if (DriverInitialized)
            {
                int maxSize = buf.Length;
                size = (maxSize >= size) ? size : maxSize; //minimum
                IntPtr vRecvbuf = Marshal.AllocCoTaskMem(size);
                int ret = NativeDriver.BridgedRead((byte*)vRecvbuf.ToPointer(), size, timeout);
                Marshal.Copy(vRecvbuf, buf, 0, size);
                Marshal.FreeCoTaskMem(vRecvbuf);
                return ret;
            }
            return -1;
        }

        public virtual unsafe int Write(IntPtr buf, int size, int timeout)
        {
            if (DriverInitialized)
            {
                return NativeDriver.BridgedWrite((byte*)buf.ToPointer(), size, timeout);
            }
            return -1;
        }

        public virtual int BytesReceived()
        {
            return NativeDriver.BytesRead;
        }

        public virtual int BytesTransmitted()
        {
            return NativeDriver.BytesSent;
        }

        public virtual int GetLastError()
        {
            return NativeDriver.ErrorCode;
        }

        /// <summary>
        /// Releases an initialised driver, falls back to the stored Handle when IntPtr.Zero is
        /// passed, and waits 200 ms before initialising again. When the driver was not initialised,
        /// a zero handle is used as given. Returns true when initialisation failed and false when
        /// it succeeded.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public virtual bool ReinitDriver(IntPtr _handle)
        {
            if (DriverInitialized)
            {
                NativeDriver.UninitDriver();
                if (_handle == IntPtr.Zero)
                    _handle = Handle;
                Thread.Sleep(200);
            }

            Handle = _handle;

            if (NativeDriver.InitDriver(Handle) == 0)
                DriverInitialized = true;
            else
                DriverInitialized = false;
            return !DriverInitialized;
        }

        public virtual void UninitDriver()
        {
            if (DriverInitialized)
            {
                NativeDriver.UninitDriver();
                DriverInitialized = false;
            }
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public virtual bool ResetReadPipe()
        {
            // True when the native pipe reset returns 0.
            return NativeDriver.ResetPipe() == 0;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public virtual bool ResetDevice()
        {
            // Unlike ResetReadPipe, a nonzero native result maps to true here.
            return NativeDriver.ResetUsb() != 0;
        }

        /// <summary>
        /// Returns false when a streaming thread was started. Returns true when nothing started,
        /// either because the device is not DEVICE_STATUS_READY or because streaming is already on.
        /// The format code chosen by isAsic is set in every case.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public virtual bool StreamingStart([MarshalAs(UnmanagedType.U1)] bool isAsic)
        {
            int format = isAsic ? 133 : 131;
            NativeDriver.SetStreamingFormat(format);

            Monitor.Enter(SyncFlags);
            bool prevInStreaming = InStreaming;
            Monitor.Exit(SyncFlags);

            if (NativeDriver.GetDeviceStatus() == WD_UTILS.DeviceStatusEnum.DEVICE_STATUS_READY
                && !prevInStreaming)
            {
                //reset device FIFO
                NativeDriver.StopStreaming(false);

                Monitor.Enter(SyncFlags);
                InStreaming = true;
                Monitor.Exit(SyncFlags);

                // As a background thread it does not keep the process alive if StreamingStop is
                // never called.
                StreamingThread = new Thread(new ThreadStart(ImageStreamingThreadProc));
                StreamingThread.IsBackground = true;
                StreamingThread.Start();

                return false;
            }
            else
            {
                return true; //already streaming
            }
        }

        /// <summary>
        /// Does nothing when InStreaming is false. Otherwise it tells the driver to stop, polls
        /// every 100 ms until the thread reaches Stopped or Aborted, then calls Abort and a Join
        /// capped at 7 seconds before clearing the flag.
        /// </summary>
        public virtual void StreamingStop()
        {
            Monitor.Enter(SyncFlags);
            bool prevInStreaming = InStreaming;
            Monitor.Exit(SyncFlags);

            if (prevInStreaming)
            {
                NativeDriver.StopStreaming(true);

                // ThreadState is a set of flags (a background thread keeps Background), so each
                // state is tested by its own flag.
                if ((StreamingThread.ThreadState & System.Threading.ThreadState.Aborted) == 0)
                {
                    while ((StreamingThread.ThreadState & System.Threading.ThreadState.Stopped) == 0)
                    {
                        Thread.Sleep(100);
                        if ((StreamingThread.ThreadState & System.Threading.ThreadState.Aborted) != 0)
                            break;
                    }
                }
                StreamingThread.Abort();
                StreamingThread.Join(7000);

                InStreaming = false;
            }
        }

        /// <summary>
        /// Native resources are freed only on the disposing path; Dispose(false) does nothing.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                Destruct();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
