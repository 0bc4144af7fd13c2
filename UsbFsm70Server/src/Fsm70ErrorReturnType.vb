''' <summary>
''' The last error of a UsbFsm70ServerClass: the transfer status or 4 for a lock timeout, whether
''' failures reach the caller as exceptions, and the hint of the last failed command.
''' </summary>
Public Class Fsm70ErrorReturnType
    Public ErrorCode As Integer
    Public ExceptionEnabled As Boolean
    Public ErrorHint As String = ""
End Class
