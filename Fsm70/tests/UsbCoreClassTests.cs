/*
 * Tests UsbCoreClass against the simulated splicer, choosing whether it is plugged in through
 * FSM70_SPLICER_SEED before construction or reinit. Attach, frames and stream end arrive on other
 * threads, so each test waits on events with timeouts.
 */
using System;
using System.Threading;
using Fsm70;
using Xunit;

public class UsbCoreClassTests
{
    static readonly string Seed = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed-31S.txt");

    static UsbCoreClass Open(string seed)
    {
        // The driver's InitDriver reads this variable; null or empty means no device.
        Environment.SetEnvironmentVariable("FSM70_SPLICER_SEED", seed);
        return new UsbCoreClass(IntPtr.Zero);
    }

    [Fact]
    public void WithoutDriverTransfersFailAndReinitReportsFailure()
    {
        using (UsbCoreClass usb = Open(null))
        {
            Assert.Equal(-1, usb.Read(IntPtr.Zero, 8, 100));
            Assert.Equal(-1, usb.WriteByteArray(new byte[8], 8, 100));
            // True signals failure here, since no seed is set.
            Assert.True(usb.ReinitDriver(IntPtr.Zero));
        }
    }

    [Fact]
    public void ReinitWithSplicerAttaches()
    {
        using (UsbCoreClass usb = Open(null))
        using (ManualResetEvent attached = new ManualResetEvent(false))
        {
            usb.Attached += () => attached.Set();
            // Set only after construction, so just the reinit finds the splicer.
            Environment.SetEnvironmentVariable("FSM70_SPLICER_SEED", Seed);
            Assert.False(usb.ReinitDriver(IntPtr.Zero));
            // Attach fires about 500 ms after init, from another thread.
            Assert.True(attached.WaitOne(3000));
        }
    }

    [Fact]
    public void StreamingDeliversFramesUntilStopped()
    {
        using (UsbCoreClass usb = Open(Seed))
        using (ManualResetEvent attached = new ManualResetEvent(false), frames = new ManualResetEvent(false), ended = new ManualResetEvent(false))
        {
            int count = 0;
            System.Drawing.Size size = default(System.Drawing.Size);
            usb.Attached += () => attached.Set();
            // Frames come roughly every 100 ms; each bitmap is disposed here after its size is
            // read.
            usb.ImageReceived += bmp => { size = bmp.Size; bmp.Dispose(); if (++count == 3) frames.Set(); };
            usb.StreamingTerminated += () => ended.Set();
            Assert.True(attached.WaitOne(3000));
            Assert.False(usb.StreamingStart(true));
            Assert.True(frames.WaitOne(3000));
            Assert.Equal(new System.Drawing.Size(800, 480), size);
            usb.StreamingStop();
            Assert.True(ended.WaitOne(1000));
        }
    }
}
