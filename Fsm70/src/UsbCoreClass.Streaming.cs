using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Threading;

namespace Fsm70 {
    public partial class UsbCoreClass {
        /// <summary>
        /// The streaming thread: takes each frame through the driver into RecvBufferBulk, decodes
        /// it (TOTAL_PIXELS bytes: grayscale, format 131; twice that: YUV422 as Y0 U Y1 V, format
        /// 133) into a new 800x480 Bitmap and raises ImageReceived with it. When the driver ends the
        /// stream (StopStreaming(true) from StreamingStop, or the device gone) the thread clears
        /// InStreaming and raises StreamingTerminated.
        /// </summary>
        private static unsafe void ImageStreamingThreadProc()
        {
            EndOfStreaming = false;
            try
            {
                int size;
                while ((size = NativeDriver.ReadFrame(RecvBufferBulk)) > 0)
                {
                    bool yuv = size >= TOTAL_PIXELS * 2;
                    Bitmap bmp = new Bitmap(WIDTH_PIXELS, HEIGHT_PIXELS, PixelFormat.Format32bppRgb);
                    BitmapData bits = bmp.LockBits(new Rectangle(0, 0, WIDTH_PIXELS, HEIGHT_PIXELS), ImageLockMode.WriteOnly, PixelFormat.Format32bppRgb);
                    int* pixel = (int*)bits.Scan0;
                    for (int i = 0; i < TOTAL_PIXELS; i++)
                    {
                        int y = RecvBufferBulk[yuv ? i * 2 : i], r = y, g = y, b = y;
                        if (yuv)
                        {
                            int u = RecvBufferBulk[(i & ~1) * 2 + 1] - 128, v = RecvBufferBulk[(i & ~1) * 2 + 3] - 128;
                            r = y + (359 * v >> 8);
                            g = y - ((88 * u + 183 * v) >> 8);
                            b = y + (454 * u >> 8);
                        }
                        pixel[i] = Math.Min(255, Math.Max(0, r)) << 16 | Math.Min(255, Math.Max(0, g)) << 8 | Math.Min(255, Math.Max(0, b));
                    }
                    bmp.UnlockBits(bits);
                    TimeThatBmpWasSent = DateTime.Now;
                    Instance.raise_ImageReceived(bmp);
                }
            }
            finally
            {
                EndOfStreaming = true;
                Monitor.Enter(SyncFlags);
                InStreaming = false;
                Monitor.Exit(SyncFlags);
                Instance.raise_StreamingTerminated();
            }
        }
    }
}
