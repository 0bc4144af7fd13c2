/*
 * Declares the contract, tagged with a fixed GUID, for raw USB reads and writes, byte counters,
 * driver setup and teardown, read-pipe reset and starting or stopping streaming.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;


[GuidAttribute("ABA42223-D6F4-453D-98FC-BA812BFF3D92")]
public interface IUsbService
{
    int Read(IntPtr buf, int size, int timeout);

    int Write(IntPtr buf, int size, int timeout);

    int BytesReceived();

    int BytesTransmitted();

    /// <summary>
    /// Bool results here are marshalled as one-byte values.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    bool ReinitDriver(IntPtr _handle);

    void UninitDriver();

    [return: MarshalAs(UnmanagedType.U1)]
    bool ResetReadPipe();

    [return: MarshalAs(UnmanagedType.U1)]
    bool StreamingStart([MarshalAs(UnmanagedType.U1)]bool isAsic);

    void StreamingStop();
}
