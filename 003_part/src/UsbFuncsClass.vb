' SKELETON (to be replaced)
Public Module UsbConstants
    Public Const CHRW_ACK As Integer = 6
    Public Const CHRW_NAK As Integer = 21
End Module
Public Class Fsm70ErrorReturnType
    Public ErrorCode As Integer
    Public ExceptionEnabled As Boolean
    Public ErrorHint As String = ""
End Class
Public Class UsbFuncsClass
    Public Shared _ConnectionStatus As Boolean
    Public LockObject As New Object
    Public UsbCom As Fsm70.UsbCoreClass
    Public DefaultBuf As IntPtr
    Public Sub New(h As IntPtr)
        UsbCom = New Fsm70.UsbCoreClass(h)
    End Sub
    Public Function MutexWaitOne(t As Integer) As Boolean
        Return True
    End Function
    Public Sub MutexRelease()
    End Sub
    Public Function SendTextBody(e As Fsm70ErrorReturnType, s As String, t As Integer) As Integer
        Return 0
    End Function
    Public Function ReceiveBody(e As Fsm70ErrorReturnType, t As Integer) As Byte()
        Return Nothing
    End Function
    Public Function ReadBody(e As Fsm70ErrorReturnType, size As Integer, t As Integer) As Byte()
        Return Nothing
    End Function
    Public Function WriteBody(e As Fsm70ErrorReturnType, b As Byte(), size As Integer, t As Integer) As Integer
        Return 0
    End Function
End Class
