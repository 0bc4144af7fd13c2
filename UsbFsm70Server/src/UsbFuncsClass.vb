Imports System.Threading

''' <summary>
''' The transfers and the lock under UsbFsm70ServerClass. The driver under UsbCoreClass is one per
''' process, so the status, the lock and the drain buffer are shared by every instance. A transfer
''' returns 0 when done; on failure ErrorCode takes the driver's error (1 no device, 2 timeout).
''' </summary>
Public Class UsbFuncsClass
    Friend Const DEFAULT_BUF_SIZE As Integer = 615432

    Public Shared _ConnectionStatus As Boolean
    Public Shared LockObject As New Object
    Public Shared DefaultBuf As IntPtr = Marshal.AllocHGlobal(DEFAULT_BUF_SIZE)
    ' A Mutex may be taken again by the thread that holds it, as Command does around SendText.
    Private Shared UsbMutex As New Mutex
    Public UsbCom As Fsm70.UsbCoreClass

    Public Sub New(_handle As IntPtr)
        UsbCom = New Fsm70.UsbCoreClass(_handle)
    End Sub

    ''' <summary>
    ''' A timeout of 0 (the default of ReceiveText, ReceiveBinary and Read) waits without limit, as
    ''' the driver's transfers do.
    ''' </summary>
    Public Function MutexWaitOne(timeout As Integer) As Boolean
        Return UsbMutex.WaitOne(If(timeout = 0, Threading.Timeout.Infinite, timeout))
    End Function

    Public Sub MutexRelease()
        UsbMutex.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Returns the status; a failure throws only when exceptions are enabled.
    ''' </summary>
    Public Function SendTextBody(e As Fsm70ErrorReturnType, text As String, timeout As Integer) As Integer
        Dim buf As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        Return Status(e, UsbCom.WriteByteArray(buf, buf.Length, timeout), e.ExceptionEnabled)
    End Function

    ''' <summary>
    ''' One reply of whatever size the splicer sends. Throws on failure.
    ''' </summary>
    Public Function ReceiveBody(e As Fsm70ErrorReturnType, timeout As Integer) As Byte()
        Status(e, UsbCom.ReadAutoSized(DefaultBuf, DEFAULT_BUF_SIZE, timeout), True)
        Dim buf(UsbCom.BytesReceived() - 1) As Byte
        Marshal.Copy(DefaultBuf, buf, 0, buf.Length)
        Return buf
    End Function

    ''' <summary>
    ''' Up to size bytes; a short read gives a shorter array. Throws on failure.
    ''' </summary>
    Public Function ReadBody(e As Fsm70ErrorReturnType, size As Integer, timeout As Integer) As Byte()
        Dim buf(size - 1) As Byte
        Status(e, UsbCom.ReadByteArray(buf, size, timeout), True)
        ReDim Preserve buf(Math.Min(UsbCom.BytesReceived(), size) - 1)
        Return buf
    End Function

    ''' <summary>
    ''' Returns 0 when the data went out. Throws on failure.
    ''' </summary>
    Public Function WriteBody(e As Fsm70ErrorReturnType, buf As Byte(), size As Integer, timeout As Integer) As Integer
        Return Status(e, UsbCom.WriteByteArray(buf, size, timeout), True)
    End Function

    Private Function Status(e As Fsm70ErrorReturnType, ret As Integer, throwOnError As Boolean) As Integer
        e.ErrorCode = If(ret = 0, 0, UsbCom.GetLastError())
        If ret <> 0 And throwOnError Then
            Throw New IO.IOException("USB transfer failed with status " & ret)
        End If
        Return ret
    End Function
End Class
