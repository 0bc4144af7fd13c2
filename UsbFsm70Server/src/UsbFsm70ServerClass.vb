' Exposes a USB device link to COM and .NET callers as text, binary and command calls, plus
' live-video control and byte-packing helpers. Most transfer methods wait on the mutex owned by
' UsbFuncs, using the caller's timeout or a fixed one. They then hand the work to a UsbFuncs body
' method or to UsbCom, and release the mutex in Finally; a failed wait records error code 4 in the
' shared ErrorData. The Command methods build on SendText and ReceiveText: they send, compare the
' reply with the ACK or NAK strings, and report failure as True or an empty result, with a reason
' in ErrorHint. Image, streaming-end, attach and detach events from UsbCom are raised again as
' this class's own events, and attach and detach are filtered through a connection flag shared on
' UsbFuncsClass. The Reverse and Convert helpers move numbers between byte arrays and values in
' host byte order.
Imports System.Runtime.InteropServices

<Serializable> <ComClass("FEB76601-1F32-414E-8D66-61CF37BFD646", "E6B9D256-D114-427B-8322-0A402838DCD9", "30462736-3D0D-4343-85D6-7E466787EA4D")> <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand)> _
Public Class UsbFsm70ServerClass
    Implements IUsbFsm70
    Implements IDisposable

    ''' <summary>
    ''' These three strings repeat the class, interface and events GUIDs given to the ComClass
    ''' attribute above, in the same order; COM clients register and bind by them, so keep both
    ''' places in step.
    ''' </summary>
    Public Const ClassId As String = "FEB76601-1F32-414E-8D66-61CF37BFD646"
    Public Const InterfaceId As String = "E6B9D256-D114-427B-8322-0A402838DCD9"
    Public Const EventsId As String = "30462736-3D0D-4343-85D6-7E466787EA4D"

    ''' <summary>
    ''' Each of these single-field structures uses explicit layout with its field at offset 0, so
    ''' Marshal.PtrToStructure in the matching ReverseTo method reads the raw bytes from unmanaged
    ''' memory straight into that field.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> _
    Private Structure DoubleField
        <FieldOffset(0)> _
        Public DoubleValue As Double
    End Structure

    <StructLayout(LayoutKind.Explicit)> _
    Private Structure Int16Field
        <FieldOffset(0)> _
        Public Int16Value As Short
    End Structure

    <StructLayout(LayoutKind.Explicit)> _
    Private Structure Int32Field
        <FieldOffset(0)> _
        Public Int32Value As Integer
    End Structure

    <StructLayout(LayoutKind.Explicit)> _
    Private Structure Int64Field
        <FieldOffset(0)> _
        Public Int64Value As Long
    End Structure

    <StructLayout(LayoutKind.Explicit)> _
    Private Structure SingleField
        <FieldOffset(0)> _
        Public SingleValue As Single
    End Structure


    Public Event ImageReceived As ImageReceivedEventHandler
    Public Event LiveVideoTerminated As EventHandler
    Public Event Attached As EventHandler
    Public Event Detached As EventHandler

    Private UsbFuncs As UsbFuncsClass
    ''' <summary>
    ''' One error record for every call on this instance. Methods here write ErrorCode 4 on a mutex
    ''' timeout and set ErrorHint, and the same object is passed to the UsbFuncs body methods. Its
    ''' ExceptionEnabled flag decides whether receive errors are rethrown or turned into empty
    ''' results.
    ''' </summary>
    Private ErrorData As New Fsm70ErrorReturnType
    Const REVERSE_ENDIAN As Boolean = False

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to it. Assigning another object moves
    ''' those handlers to that object, and assigning Nothing unhooks them.
    ''' </summary>
    Private WithEvents UsbCom As Fsm70.UsbCoreClass

    ''' <summary>
    ''' With no handle, UsbFuncs is built with IntPtr.Zero; InitDriver can later pass a real handle
    ''' to ReinitDriver.
    ''' </summary>
    Public Sub New()
        UsbFuncs = New UsbFuncsClass(IntPtr.Zero)
        UsbCom = UsbFuncs.UsbCom
    End Sub

    Public Sub New(_handle As IntPtr)
        UsbFuncs = New UsbFuncsClass(_handle)
        UsbCom = UsbFuncs.UsbCom
    End Sub

    ''' <summary>
    ''' Waits a fixed 2000 ms rather than a caller timeout. The result is ReinitDriver's return
    ''' passed through unchanged; when the mutex cannot be taken, ErrorCode becomes 4 and initfail's
    ''' starting value True is returned.
    ''' </summary>
    Public Function InitDriver(_handle As IntPtr) As Boolean Implements IUsbFsm70.InitDriver
        Dim ret As Boolean
        Dim initfail As Boolean = True
        If UsbFuncs.MutexWaitOne(2000) = True Then
            Try
                initfail = UsbCom.ReinitDriver(_handle)
                ' The 200 ms pause runs while the mutex is still held, so no other locked call
                ' reaches the device until it ends.
                System.Threading.Thread.Sleep(200)
                ' Re-reads UsbCom from UsbFuncs so that, if reinitialising replaced that object,
                ' the WithEvents field and its handlers follow the current one.
                UsbCom = UsbFuncs.UsbCom
                ret = initfail
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
            Return initfail
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Calls straight through without taking the mutex.
    ''' </summary>
    Public Sub UninitDriver() Implements IUsbFsm70.UninitDriver
        UsbCom.UninitDriver()
    End Sub
    ''' <summary>
    ''' The default timeout of 0 goes both to MutexWaitOne and to ReceiveBody. The failure paths
    ''' here return an empty string rather than Nothing: a mutex timeout, or a ReceiveBody exception
    ''' while ExceptionEnabled is False.
    ''' </summary>
    Public Function ReceiveText(Optional timeout As Int32 = 0) As String Implements IUsbFsm70.ReceiveText
        Dim nulIndex As Integer
        Dim szBuf As Byte()
        If UsbFuncs.MutexWaitOne(timeout) = True Then
            Try
                Dim RecvStr As String
                ' With ExceptionEnabled the ReceiveBody exception propagates to the caller; the
                ' outer Finally still releases the mutex.
                If ErrorData.ExceptionEnabled Then
                    szBuf = UsbFuncs.ReceiveBody(ErrorData, timeout)
                Else
                    Try
                        szBuf = UsbFuncs.ReceiveBody(ErrorData, timeout)
                    Catch eerr As System.Exception
                        Return ""
                    End Try
                End If

                ' The whole buffer is decoded as UTF-8 before any NUL trimming.
                RecvStr = System.Text.Encoding.UTF8.GetString(szBuf, 0, szBuf.Length)
                ' The text is cut at the first NUL only when nulIndex > 0. A NUL at index 0 leaves the
                ' whole decoded string, NUL included.
                nulIndex = RecvStr.IndexOf(ControlChars.NullChar)
                If nulIndex > 0 Then
                    Return RecvStr.Substring(0, nulIndex)
                End If
                Return RecvStr
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns the body bytes, or Nothing on a mutex timeout (ErrorCode 4) or on an exception while
    ''' ExceptionEnabled is False. With it True the exception is rethrown and Finally releases the
    ''' mutex on the way out.
    ''' </summary>
    Public Function ReceiveBinary(Optional timeout As Int32 = 0) As Byte() Implements IUsbFsm70.ReceiveBinary
        If UsbFuncs.MutexWaitOne(timeout) = True Then
            Try
                Return UsbFuncs.ReceiveBody(ErrorData, timeout)
            Catch eerr As System.Exception
                If ErrorData.ExceptionEnabled = True Then
                    Throw eerr
                End If
                Return Nothing
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Nothing as the default of an Int32 parameter is 0, so an omitted timeout behaves like
    ''' ReceiveText's default. Failure handling matches ReceiveBinary: Nothing, or a rethrow when
    ''' ExceptionEnabled is True.
    ''' </summary>
    Public Function Read(ByVal size As Int32, Optional timeout As Int32 = Nothing) As Byte() Implements IUsbFsm70.Read
        If UsbFuncs.MutexWaitOne(timeout) = True Then
            Try
                Return UsbFuncs.ReadBody(ErrorData, size, timeout)
            Catch eerr As System.Exception
                If ErrorData.ExceptionEnabled = True Then
                    Throw eerr
                End If
                Return Nothing
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns WriteBody's result on success, UsbCom.GetLastError() after a swallowed exception, or
    ''' 4 on a mutex timeout. CommandAndSendBinary tests it with If, so any nonzero value counts as
    ''' failure there.
    ''' </summary>
    Public Function SendBinary(ByRef buf As Byte(), ByVal size As Int32, ByVal timeout As Int32) As Int32 Implements IUsbFsm70.SendBinary
        If UsbFuncs.MutexWaitOne(timeout) Then
            Try
                Return UsbFuncs.WriteBody(ErrorData, buf, size, timeout)
            Catch eerr As System.Exception
                If ErrorData.ExceptionEnabled = True Then
                    Throw eerr
                End If
                Return UsbFuncs.UsbCom.GetLastError()
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
            Return 4
        End If
    End Function
    ''' <summary>
    ''' Exceptions from SendTextBody are not caught here, whatever ExceptionEnabled says; Finally
    ''' still releases the mutex. On a mutex timeout only ErrorCode records it, and the method
    ''' returns retval's initial value 0.
    ''' </summary>
    Public Function SendText(buf As String, timeout As Int32) As Int32 Implements IUsbFsm70.SendText
        Dim retval As Integer
        If UsbFuncs.MutexWaitOne(timeout) Then
            Try
                retval = UsbFuncs.SendTextBody(ErrorData, buf, timeout)
                Return retval
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
        End If
        Return retval
    End Function
    ''' <summary>
    ''' Drains pending input with one read of up to DEFAULT_BUF_SIZE bytes into the shared
    ''' DefaultBuf, using a 100 ms timeout; the data and any exception are discarded. Only a single
    ''' read is made, so at most one buffer's worth is taken per call.
    ''' </summary>
    Public Sub Clear() Implements IUsbFsm70.Clear
        If UsbFuncs.MutexWaitOne(3000) Then
            Try
                Try
                    UsbFuncs.UsbCom.Read(UsbFuncs.DefaultBuf, UsbFuncsClass.DEFAULT_BUF_SIZE, 100)
                Catch eerr As System.Exception
                End Try
                ' The 20 ms pause is taken while still holding the mutex.
                System.Threading.Thread.Sleep(20)
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
        End If
    End Sub

    ''' <summary>
    ''' The board version is queried first because it decides the isAsic mode passed to
    ''' StreamingStart.
    ''' </summary>
    Public Sub StartVideo() Implements IUsbFsm70.StartVideo
        Dim versionField As String
        Dim version As Integer
        Dim isAsic As Boolean
        Dim versionReply As String
        ' SendText returns an Int32 status, and If treats any nonzero value as a send failure.
        If SendText("=INF|BOARDVER", 3000) Then
            Exit Sub 'fail to communicate
        End If
        versionReply = ReceiveText(3000)
        ' ReceiveText reports its failures as an empty string, so the empty test is the one that
        ' normally fires. Both cases end the call without touching ErrorData.
        If versionReply Is Nothing Or versionReply = "" Then
            Exit Sub 'fail to get data
        End If
        ' Any exception while parsing ends the call with no error code set.
        Try
            ' Takes the piece between the first and second '|' and, within it, the piece between
            ' the first and second '='. For a reply "a|b=80" this gives "b=80" and then "80". A
            ' reply missing either separator throws IndexOutOfRangeException, caught below.
            versionField = Split(Split(versionReply, "|")(1), "=")(1)
            ' Parsed as hex into a Byte, so the field must lie between 00 and FF; a larger value
            ' throws OverflowException and is caught. "80" gives 128, the lowest value that
            ' selects YUV422; "7F" gives 127 and selects grayscale.
            version = Byte.Parse(versionField, Globalization.NumberStyles.HexNumber)
            If version >= 128 Then
                isAsic = True 'YUV422
            Else
                isAsic = False 'Grayscale
            End If
        Catch eerr As Exception
            Exit Sub 'parse error
        End Try
        ' Only StreamingStart runs under this wait. The version query above used SendText and
        ' ReceiveText, which lock separately, so other calls can run between the query and the
        ' start.
        If UsbFuncs.MutexWaitOne(3000) Then
            Try
                UsbFuncs.UsbCom.StreamingStart(isAsic)
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
        End If
    End Sub
    ''' <summary>
    ''' On a mutex timeout StreamingStop is not called, and only ErrorCode 4 records it.
    ''' </summary>
    Public Sub StopVideo() Implements IUsbFsm70.StopVideo
        If UsbFuncs.MutexWaitOne(3000) Then
            Try
                UsbFuncs.UsbCom.StreamingStop()
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
        End If
    End Sub

    ''' <summary>
    ''' Reads the connection flag shared on UsbFuncsClass, which CatchAttach and CatchDetach update
    ''' under LockObject rather than this mutex. A mutex timeout returns False, which looks like a
    ''' detached device except through ErrorStatus.
    ''' </summary>
    Public ReadOnly Property ConnectionStatus() As Boolean
        Get
            If UsbFuncs.MutexWaitOne(3000) Then
                Try
                    Return UsbFuncsClass._ConnectionStatus
                Finally
                    UsbFuncs.MutexRelease()
                End Try
            Else
                ErrorData.ErrorCode = 4
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the last code written. Within this class only the value 4 is ever written, and it is
    ''' never cleared.
    ''' </summary>
    Public ReadOnly Property ErrorStatus() As Int32
        Get
            Return ErrorData.ErrorCode
        End Get
    End Property

    Public Property ExceptionEnabled() As Boolean
        Get
            Return ErrorData.ExceptionEnabled
        End Get
        Set(value As Boolean)
            ErrorData.ExceptionEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Replies are compared against CR LF followed by the CHRW_ACK character as whole strings,
    ''' after ReceiveText's NUL trimming, so any extra text makes a reply count as unknown.
    ''' </summary>
    Public ReadOnly Property ACK() As String
        Get
            Return vbCrLf + ChrW(CHRW_ACK)
        End Get
    End Property

    Public ReadOnly Property NAK() As String
        Get
            Return vbCrLf + ChrW(CHRW_NAK)
        End Get
    End Property

    ''' <summary>
    ''' Holds the reason for the last failure set by the Command methods. Command clears it on entry
    ''' but the other Command methods do not, so it can still show an older message after they
    ''' succeed.
    ''' </summary>
    Public ReadOnly Property GetErrorHint() As String
        Get
            Return ErrorData.ErrorHint
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when the reply is exactly ACK; every other outcome returns True with
    ''' ErrorHint saying why. The outer wait spans both the send and the reply read, and SendText
    ''' and ReceiveText then wait on the same mutex again with the same timeout.
    ''' </summary>
    Public Function Command(ByVal cmd As String, Optional timeout As Int32 = 1000) As Boolean Implements IUsbFsm70.Command
        Dim retval As String
        ErrorData.ErrorHint = ""
        If UsbFuncs.MutexWaitOne(timeout) = True Then
            Try
                If SendText(cmd, timeout) Then
                    ErrorData.ErrorHint = "Communication Error at Sending the Command"
                    Return True
                End If
                ' With ExceptionEnabled, a receive exception propagates out of Command uncaught.
                retval = ReceiveText(timeout)
                ' ReceiveText returns "" rather than Nothing on its own failures, so a receive
                ' failure normally lands in the unknown-response branch.
                If retval Is Nothing Then
                    ErrorData.ErrorHint = "Communication Error after Sending the Command"
                ElseIf retval = ACK Then
                    Return False
                ElseIf retval = NAK Then
                    ErrorData.ErrorHint = "Received NAK after Sending the Command"
                Else
                    ErrorData.ErrorHint = "Received Unknown Response after Sending the Command"
                End If
                Return True
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ' A mutex timeout returns True with ErrorHint left empty by the clearing above.
            ErrorData.ErrorCode = 4
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns the reply text, or an empty string with ErrorHint set on any failure, so an empty
    ''' reply counts as a failure too. Exceptions from SendText or ReceiveText are not caught.
    ''' </summary>
    Public Function CommandAndReceiveText(ByVal cmd As String, Optional timeout As Int32 = 1000) As String Implements IUsbFsm70.CommandAndReceiveText
        If UsbFuncs.MutexWaitOne(timeout) Then
            Try
                If SendText(cmd, timeout) Then
                    ErrorData.ErrorHint = "Communication Error at Sending the Command"
                    Return ""
                End If
                Dim retval As String
                retval = ReceiveText(timeout)
                If retval Is Nothing Then
                    ErrorData.ErrorHint = "Communication Error at Receiving Data"
                    Return ""
                ElseIf retval = "" Then
                    ErrorData.ErrorHint = "Communication Error at Receiving Data"
                    Return ""
                End If
                Return retval
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Runs two phases. Command sends cmd and must get ACK; then, after a 1 ms pause, the data
    ''' block is sent and a second ACK is required. Any exception in between is caught and reported
    ''' as "Illegal Format Error" with True.
    ''' </summary>
    Public Function CommandAndSendBinary(ByVal cmd As String, ByRef buf As Byte(), ByVal dataLength As Int32, Optional timeout As Int32 = 1000) As Boolean Implements IUsbFsm70.CommandAndSendBinary
        If UsbFuncs.MutexWaitOne(timeout) Then
            Try
                ' Command has already set its own ErrorHint on failure, so the result is passed on
                ' unchanged.
                If Command(cmd, timeout) Then
                    Return True
                End If
                System.Threading.Thread.Sleep(1)
                If SendBinary(buf, dataLength, timeout) Then
                    ErrorData.ErrorHint = "Communication Error at Sending the Data"
                    Return True
                End If
                Dim retval As String
                retval = ReceiveText(timeout)
                If retval Is Nothing Then
                    ErrorData.ErrorHint = "Communication Error after Sending the Data"
                    Return True
                ElseIf retval = NAK Then
                    ErrorData.ErrorHint = "Received NAK after Sending the Data"
                    Return True
                ElseIf retval <> ACK Then
                    ErrorData.ErrorHint = "Received Unknown Response after Sending the Data"
                    Return True
                End If
            Catch eerr As System.Exception
                ErrorData.ErrorHint = "Illegal Format Error"
                Return True
            Finally
                UsbFuncs.MutexRelease()
            End Try
            ' Reached only when the second reply equalled ACK, since every other branch of the Try
            ' returns.
            Return False
        Else
            ErrorData.ErrorCode = 4
            Return True
        End If
    End Function
    ''' <summary>
    ''' Sends cmd as text and returns the raw reply bytes from ReceiveBody. A send failure, an
    ''' exception or a mutex timeout gives an empty array, and every exception is caught whatever
    ''' ExceptionEnabled says.
    ''' </summary>
    Public Function CommandAndReceiveBinary(ByVal cmd As String, Optional timeout As Int32 = 1000) As Byte() Implements IUsbFsm70.CommandAndReceiveBinary
        Dim ByteArray As Byte() = New Byte() {}
        If UsbFuncs.MutexWaitOne(timeout) Then
            Try
                If SendText(cmd, timeout) Then
                    ErrorData.ErrorHint = "Communication Error at Sending the Command"
                    Return ByteArray
                End If
                ByteArray = UsbFuncs.ReceiveBody(ErrorData, timeout)
                ' When ReceiveBody returns Nothing, Nothing is what the caller gets, not the empty
                ' array of the other failure paths, so callers must test for both.
                If ByteArray Is Nothing Then
                    ErrorData.ErrorHint = "Communication Error at Receiving Data"
                    Return ByteArray
                End If
                Return ByteArray
            Catch eerr As System.Exception
                ErrorData.ErrorHint = "Illegal Format Error"
                Return ByteArray
            Finally
                UsbFuncs.MutexRelease()
            End Try
        Else
            ErrorData.ErrorCode = 4
            Return ByteArray
        End If
    End Function
    '-------------------
    'Private subroutines
    '-------------------
    Private Sub ImageReceivedProc(ByVal bmp As System.Drawing.Bitmap) Handles UsbCom.ImageReceived
        RaiseEvent ImageReceived(bmp)
    End Sub
    Private Sub LiveVideoTerminatedProc() Handles UsbCom.StreamingTerminated
        RaiseEvent LiveVideoTerminated(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Raises Attached only on a change from disconnected to connected, so a repeated attach
    ''' notification raises nothing until a detach clears the shared flag. The event is raised after
    ''' the lock is released, so handlers never run inside it.
    ''' </summary>
    Private Sub CatchAttach() Handles UsbCom.Attached
        Dim eventneed As Boolean = False
        SyncLock UsbFuncs.LockObject
            If UsbFuncsClass._ConnectionStatus = False Then
                UsbFuncsClass._ConnectionStatus = True
                eventneed = True
            End If
        End SyncLock
        If eventneed Then
            RaiseEvent Attached(Me, EventArgs.Empty)
        End If
    End Sub
    ''' <summary>
    ''' Mirrors CatchAttach: Detached is raised only when the shared flag goes from True to False.
    ''' </summary>
    Private Sub CatchDetach() Handles UsbCom.Detached
        Dim eventneed As Boolean = False
        SyncLock UsbFuncs.LockObject
            If UsbFuncsClass._ConnectionStatus = True Then
                UsbFuncsClass._ConnectionStatus = False
                eventneed = True
            End If
        End SyncLock
        If eventneed Then
            RaiseEvent Detached(Me, EventArgs.Empty)
        End If
    End Sub
    ''' <summary>
    ''' Drops both references and forces a collection; no device call is made, so streaming and the
    ''' driver are left as they were. Setting the WithEvents UsbCom to Nothing unhooks the handlers,
    ''' so this instance forwards no further events.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        UsbFuncs = Nothing
        UsbCom = Nothing
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Like ResetDevice, calls UsbCom without taking the mutex.
    ''' </summary>
    Public Sub ResetPipe()
        UsbCom.ResetReadPipe()
    End Sub
    Public Sub ResetDevice()
        UsbCom.ResetDevice()
    End Sub
    ''' <summary>
    ''' Copies the two bytes at position, in array order, into unmanaged memory and reads them back
    ''' through Int16Field. No bytes are swapped, so the host's native order applies: on a
    ''' little-endian host, bytes 34 12 (hex) give 0x1234 = 4660. position + 1 must lie inside
    ''' byteArray.
    ''' </summary>
    Public Function ReverseToInt16(ByRef byteArray As Byte(), ByVal position As Integer) As Int16
        Dim structSize As Integer
        Dim tPtr As IntPtr
        Dim i As Integer
        Dim endIndex As Integer
        Dim _Int16Field As Int16Field
        _Int16Field = New Int16Field
        'Calculate memory allocation 
        structSize = Marshal.SizeOf(GetType(Int16))
        'Allocate memory 
        tPtr = Marshal.AllocCoTaskMem(structSize)
        'Write byte by byte
        endIndex = structSize - 1
        For i = 0 To endIndex
            Marshal.WriteByte(tPtr, i, byteArray(position + i))
        Next
        'Destor struct
        _Int16Field = CType(Marshal.PtrToStructure(tPtr, (GetType(Int16Field))), Int16Field)
        'free memory 
        Marshal.FreeCoTaskMem(tPtr)
        'Return Int16Value
        Return _Int16Field.Int16Value
    End Function
    ''' <summary>
    ''' Reads length Int16 values at a 2-byte stride, so length 3 from position 10 reads offsets 10,
    ''' 12 and 14. A length of 0 yields an empty array.
    ''' </summary>
    Public Function ReverseToInt16Array(ByRef byteArray As Byte(), ByVal position As Integer, ByVal length As Integer) As Int16()
        Dim values As Int16()
        Dim index As Integer
        Dim structSize As Integer
        values = New Int16(length - 1) {}

        structSize = Marshal.SizeOf(GetType(Int16))
        For index = 0 To length - 1
            values(index) = ReverseToInt16(byteArray, position + index * structSize)
        Next

        Return values
    End Function
    ''' <summary>
    ''' Same copy as ReverseToInt16 over four bytes, position to position + 3, in host order.
    ''' </summary>
    Public Function ReverseToInt32(ByRef byteArray As Byte(), ByVal position As Integer) As Int32
        Dim structSize As Integer
        Dim tPtr As IntPtr
        Dim i As Integer
        Dim endIndex As Integer
        Dim _Int32Field As Int32Field
        _Int32Field = New Int32Field
        'Calculate memory allocation 
        structSize = Marshal.SizeOf(GetType(Int32))
        'Allocate memory 
        tPtr = Marshal.AllocCoTaskMem(structSize)
        'Write byte by byte
        endIndex = structSize - 1
        For i = 0 To endIndex
            Marshal.WriteByte(tPtr, i, byteArray(position + i))
        Next
        'Destor struct
        _Int32Field = CType(Marshal.PtrToStructure(tPtr, (GetType(Int32Field))), Int32Field)
        'free memory 
        Marshal.FreeCoTaskMem(tPtr)
        'Return Int32Value
        Return _Int32Field.Int32Value
    End Function
    ''' <summary>
    ''' Stride is 4 bytes: element k is read from position + 4k.
    ''' </summary>
    Public Function ReverseToInt32Array(ByRef byteArray As Byte(), ByVal position As Integer, ByVal length As Integer) As Int32()
        Dim values As Int32()
        Dim index As Integer
        Dim structSize As Integer
        values = New Int32(length - 1) {}

        structSize = Marshal.SizeOf(GetType(Int32))
        For index = 0 To length - 1
            values(index) = ReverseToInt32(byteArray, position + index * structSize)
        Next

        Return values
    End Function
    ''' <summary>
    ''' Eight bytes, position to position + 7, read in host order.
    ''' </summary>
    Public Function ReverseToInt64(ByRef byteArray As Byte(), ByVal position As Integer) As Int64
        Dim structSize As Integer
        Dim tPtr As IntPtr
        Dim i As Integer
        Dim endIndex As Integer
        Dim _Int64Field As Int64Field
        _Int64Field = New Int64Field
        'Calculate memory allocation 
        structSize = Marshal.SizeOf(GetType(Int64))
        'Allocate memory 
        tPtr = Marshal.AllocCoTaskMem(structSize)
        'Write byte by byte
        endIndex = structSize - 1
        For i = 0 To endIndex
            Marshal.WriteByte(tPtr, i, byteArray(position + i))
        Next
        'Destor struct
        _Int64Field = CType(Marshal.PtrToStructure(tPtr, (GetType(Int64Field))), Int64Field)
        'free memory 
        Marshal.FreeCoTaskMem(tPtr)
        'Return Int64Value
        Return _Int64Field.Int64Value
    End Function
    ''' <summary>
    ''' Stride is 8 bytes; length 2 from position 0 reads offsets 0 and 8.
    ''' </summary>
    Public Function ReverseToInt64Array(ByRef byteArray As Byte(), ByVal position As Integer, ByVal length As Integer) As Int64()
        Dim values As Int64()
        Dim index As Integer
        Dim structSize As Integer
        values = New Int64(length - 1) {}

        structSize = Marshal.SizeOf(GetType(Int64))
        For index = 0 To length - 1
            values(index) = ReverseToInt64(byteArray, position + index * structSize)
        Next

        Return values
    End Function
    ''' <summary>
    ''' Four bytes are reinterpreted as an IEEE single in host order, with no numeric conversion.
    ''' </summary>
    Public Function ReverseToSingle(ByRef byteArray As Byte(), ByVal position As Integer) As Single
        Dim structSize As Integer
        Dim tPtr As IntPtr
        Dim i As Integer
        Dim endIndex As Integer
        Dim _SingleField As SingleField
        _SingleField = New SingleField
        'Calculate memory allocation 
        structSize = Marshal.SizeOf(GetType(Single))
        'Allocate memory 
        tPtr = Marshal.AllocCoTaskMem(structSize)
        'Write byte by byte
        endIndex = structSize - 1
        For i = 0 To endIndex
            Marshal.WriteByte(tPtr, i, byteArray(position + i))
        Next
        'Destor struct
        _SingleField = CType(Marshal.PtrToStructure(tPtr, (GetType(SingleField))), SingleField)
        'free memory 
        Marshal.FreeCoTaskMem(tPtr)
        'Return SingleValue
        Return _SingleField.SingleValue
    End Function
    ''' <summary>
    ''' Stride is 4 bytes per Single.
    ''' </summary>
    Public Function ReverseToSingleArray(ByRef byteArray As Byte(), ByVal position As Integer, ByVal length As Integer) As Single()
        Dim values As Single()
        Dim index As Integer
        Dim structSize As Integer
        values = New Single(length - 1) {}

        structSize = Marshal.SizeOf(GetType(Single))
        For index = 0 To length - 1
            values(index) = ReverseToSingle(byteArray, position + index * structSize)
        Next

        Return values
    End Function

    ''' <summary>
    ''' Eight bytes are reinterpreted as a Double in host order.
    ''' </summary>
    Public Function ReverseToDouble(ByRef byteArray As Byte(), ByVal position As Integer) As Double
        Dim structSize As Integer
        Dim tPtr As IntPtr
        Dim i As Integer
        Dim endIndex As Integer
        Dim _DoubleField As DoubleField
        _DoubleField = New DoubleField
        'Calculate memory allocation 
        structSize = Marshal.SizeOf(GetType(Double))
        'Allocate memory 
        tPtr = Marshal.AllocCoTaskMem(structSize)
        'Write byte by byte
        endIndex = structSize - 1
        For i = 0 To endIndex
            Marshal.WriteByte(tPtr, i, byteArray(position + i))
        Next
        'Destor struct
        _DoubleField = CType(Marshal.PtrToStructure(tPtr, (GetType(DoubleField))), DoubleField)
        'free memory 
        Marshal.FreeCoTaskMem(tPtr)
        'Return DoubleValue
        Return _DoubleField.DoubleValue
    End Function
    ''' <summary>
    ''' Stride is 8 bytes per Double.
    ''' </summary>
    Public Function ReverseToDoubleArray(ByRef byteArray As Byte(), ByVal position As Integer, ByVal length As Integer) As Double()
        Dim values As Double()
        Dim index As Integer
        Dim structSize As Integer
        values = New Double(length - 1) {}

        structSize = Marshal.SizeOf(GetType(Double))
        For index = 0 To length - 1
            values(index) = ReverseToDouble(byteArray, position + index * structSize)
        Next

        Return values
    End Function

    ''' <summary>
    ''' Builds the string one byte at a time through Chr and skips every zero byte rather than
    ''' stopping at the first, so bytes 41 00 42 (hex) give "AB". Space padding written by
    ''' ConvertString is kept, and Chr maps bytes above 127 through the current ANSI code page.
    ''' </summary>
    Public Function ReverseToString(ByRef byteArray As Byte(), ByVal position As Integer, ByVal length As Integer) As String
        Dim i As Integer
        Dim outputString As String
        outputString = ""
        For i = 0 To length - 1
            If (byteArray(position + i) <> 0) Then
                outputString = outputString + Chr(byteArray(position + i))
            End If
        Next
        Return outputString
    End Function

    ''' <summary>
    ''' Treats the six bytes at position as one 48-bit string, most significant bit of each byte
    ''' first, and cuts fixed bit ranges from it. Those ranges are 6 bits year, 6 month, 4 day, 5
    ''' hour, 5 minute and 3 second, then 7 bits from bit 33 for milisecond; bits 30 to 32 and 40 to
    ''' 48 are not read.
    ''' </summary>
    Public Function ReverseToDate(ByRef byteArray As Byte(), ByVal position As Integer) As String
        Dim i As Integer
        Dim timeString As String
        Dim bits As String
        Dim tempString As String

        Dim year As Int32
        Dim month As Int32
        Dim day As Int32
        Dim hour As Int32
        Dim minute As Int32
        Dim second As Int32
        Dim milisecond As Int32

        timeString = ""
        ' Each byte is left-padded to eight binary digits, so 5 becomes "00000101" and the string
        ' is always 48 characters long.
        For i = 0 To 5
            tempString = "00000000" + _
             Convert.ToString( _
             byteArray(position + i), _
             2 _
            )
            timeString = timeString + Microsoft.VisualBasic.Right(tempString, 8)
        Next

        ' Mid is 1-based. For a first byte of 0A hex, "00001010", bits 1 to 6 are "000010" and
        ' year is 2.
        bits = Mid(timeString, 1, 6)
        year = Convert.ToInt32(bits, 2)
        bits = Mid(timeString, 7, 6)
        month = Convert.ToInt32(bits, 2)
        bits = Mid(timeString, 13, 4)
        day = Convert.ToInt32(bits, 2)
        bits = Mid(timeString, 17, 5)
        hour = Convert.ToInt32(bits, 2)
        bits = Mid(timeString, 22, 5)
        minute = Convert.ToInt32(bits, 2)
        bits = Mid(timeString, 27, 3)
        second = Convert.ToInt32(bits, 2)
        'milisecond 
        bits = Mid(timeString, 33, 7)
        milisecond = Convert.ToInt32(bits, 2)

        Dim outputString As String
        ' Fields are emitted in the order milisecond, day, hour, minute, month, year, second.
        ' Format "00" pads to two digits but does not truncate, so a milisecond above 99 gives
        ' three digits and the length varies; second gets at least one digit.
        outputString = _
         milisecond.ToString("00") + _
         day.ToString("00") + _
         hour.ToString("00") + _
         minute.ToString("00") + _
         month.ToString("00") + _
         year.ToString("00") + _
         second.ToString("0")

        Return outputString
    End Function

    ''' <summary>
    ''' BitConverter writes host byte order, the same order ReverseToInt16 reads, so converting a
    ''' value and reading it back at the same offset returns it unchanged. Only two bytes are copied
    ''' into byteArray at offset.
    ''' </summary>
    Public Sub ConvertInt16(ByVal value As Short, ByRef byteArray As Byte(), ByVal offset As Integer)
        Dim i As Integer
        Dim length As Integer
        Dim bytes(8) As Byte

        length = Marshal.SizeOf(GetType(Int16))
        bytes = BitConverter.GetBytes(value)

        For i = 0 To length - 1
            byteArray(offset + i) = bytes(i)
        Next
    End Sub
    ''' <summary>
    ''' Writes length values at a 2-byte stride, value k at offset + 2k; byteArray must already be
    ''' large enough.
    ''' </summary>
    Public Sub ConvertInt16Array(ByRef values As Int16(), ByRef byteArray As Byte(), ByVal offset As Integer, ByVal length As Integer)
        Dim index As Integer
        Dim structSize As Integer

        structSize = Marshal.SizeOf(GetType(Int16))
        For index = 0 To length - 1
            ConvertInt16(values(index), byteArray, offset + index * structSize)
        Next
    End Sub

    ''' <summary>
    ''' Copies the four host-order bytes of value to offset through offset + 3.
    ''' </summary>
    Public Sub ConvertInt32(ByVal value As Integer, ByRef byteArray As Byte(), ByVal offset As Integer)
        Dim i As Integer
        Dim length As Integer
        Dim bytes(8) As Byte

        length = Marshal.SizeOf(GetType(Int32))
        bytes = BitConverter.GetBytes(value)

        For i = 0 To length - 1
            byteArray(offset + i) = bytes(i)
        Next
    End Sub
    ''' <summary>
    ''' 4-byte stride: length 3 at offset 8 fills bytes 8 to 19.
    ''' </summary>
    Public Sub ConvertInt32Array(ByRef values As Int32(), ByRef byteArray As Byte(), ByVal offset As Integer, ByVal length As Integer)
        Dim index As Integer
        Dim structSize As Integer

        structSize = Marshal.SizeOf(GetType(Int32))
        For index = 0 To length - 1
            ConvertInt32(values(index), byteArray, offset + index * structSize)
        Next
    End Sub

    ''' <summary>
    ''' Copies eight bytes to offset through offset + 7.
    ''' </summary>
    Public Sub ConvertInt64(ByVal value As Long, ByRef byteArray As Byte(), ByVal offset As Integer)
        Dim i As Integer
        Dim length As Integer
        Dim bytes(8) As Byte

        length = Marshal.SizeOf(GetType(Int64))
        bytes = BitConverter.GetBytes(value)

        For i = 0 To length - 1
            byteArray(offset + i) = bytes(i)
        Next
    End Sub
    ''' <summary>
    ''' 8-byte stride per value.
    ''' </summary>
    Public Sub ConvertInt64Array(ByRef values As Int64(), ByRef byteArray As Byte(), ByVal offset As Integer, ByVal length As Integer)
        Dim index As Integer
        Dim structSize As Integer

        structSize = Marshal.SizeOf(GetType(Int64))
        For index = 0 To length - 1
            ConvertInt64(values(index), byteArray, offset + index * structSize)
        Next
    End Sub

    ''' <summary>
    ''' Copies the four bytes of the Single's bit pattern in host order.
    ''' </summary>
    Public Sub ConvertSingle(ByVal value As Single, ByRef byteArray As Byte(), ByVal offset As Integer)
        Dim i As Integer
        Dim length As Integer
        Dim bytes(8) As Byte

        length = Marshal.SizeOf(GetType(Single))
        bytes = BitConverter.GetBytes(value)

        For i = 0 To length - 1
            byteArray(offset + i) = bytes(i)
        Next
    End Sub
    ''' <summary>
    ''' 4-byte stride per value.
    ''' </summary>
    Public Sub ConvertSingleArray(ByRef values As Single(), ByRef byteArray As Byte(), ByVal offset As Integer, ByVal length As Integer)
        Dim index As Integer
        Dim structSize As Integer

        structSize = Marshal.SizeOf(GetType(Single))
        For index = 0 To length - 1
            ConvertSingle(values(index), byteArray, offset + index * structSize)
        Next
    End Sub

    ''' <summary>
    ''' Copies the eight bytes of the Double's bit pattern in host order.
    ''' </summary>
    Public Sub ConvertDouble(ByVal value As Double, ByRef byteArray As Byte(), ByVal offset As Integer)
        Dim i As Integer
        Dim length As Integer
        Dim bytes(8) As Byte

        length = Marshal.SizeOf(GetType(Double))
        bytes = BitConverter.GetBytes(value)

        For i = 0 To length - 1
            byteArray(offset + i) = bytes(i)
        Next
    End Sub
    ''' <summary>
    ''' 8-byte stride per value.
    ''' </summary>
    Public Sub ConvertDoubleArray(ByRef values As Double(), ByRef byteArray As Byte(), ByVal offset As Integer, ByVal length As Integer)
        Dim index As Integer
        Dim structSize As Integer

        structSize = Marshal.SizeOf(GetType(Double))
        For index = 0 To length - 1
            ConvertDouble(values(index), byteArray, offset + index * structSize)
        Next
    End Sub

    ''' <summary>
    ''' Fills a fixed field of length bytes: the first length - 1 characters go in through Asc,
    ''' missing characters become spaces (20 hex) and the last byte is 0. For "AB" and length 5 the
    ''' bytes are 41 42 20 20 00, and longer strings are cut to length - 1 characters. length must
    ''' be at least 1, since the terminator goes at offset + length - 1.
    ''' </summary>
    Public Sub ConvertString(ByVal pString As String, ByRef byteArray As Byte(), ByVal offset As Integer, ByVal length As Integer)
        Dim i As Integer
        For i = 0 To length - 2
            If Mid(pString, i + 1, 1) = "" Then
                byteArray(offset + i) = &H20
            Else
                byteArray(offset + i) = Asc(Mid(pString, i + 1, 1))
            End If
        Next
        byteArray(offset + length - 1) = 0
    End Sub

End Class
