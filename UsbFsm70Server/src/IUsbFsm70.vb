''' <summary>
''' Declares the contract for a device link: driver setup from a handle and teardown, text and
''' binary transfers with per-call timeouts, commands optionally paired with a send or receive, and
''' video start and stop. Receive and Read default the timeout to 0, command methods to 1000.
''' </summary>
Public Interface IUsbFsm70

    Sub Clear()
    Function ReceiveText(Optional ByVal timeout As Integer = 0) As String
    Function ReceiveBinary(Optional ByVal timeout As Integer = 0) As Byte()

    Function SendText(ByVal buf As String, ByVal timeout As Integer) As Integer
    Function SendBinary(ByRef buf As Byte(), ByVal size As Integer, ByVal timeout As Integer) As Integer

    Sub StartVideo()
    Sub StopVideo()

    Function Command(ByVal cmd As String, Optional ByVal timeout As Integer = 1000) As Boolean

    Function CommandAndReceiveText(ByVal cmd As String, Optional ByVal timeout As Integer = 1000) As String
    ''' <summary>
    ''' Like SendBinary, takes an explicit length alongside the ByRef buffer.
    ''' </summary>
    Function CommandAndSendBinary(ByVal cmd As String, ByRef buf As Byte(), ByVal dataLength As Integer, Optional ByVal timeout As Integer = 1000) As Boolean
    Function CommandAndReceiveBinary(ByVal cmd As String, Optional ByVal timeout As Integer = 1000) As Byte()

    Function Read(ByVal size As Integer, Optional ByVal timeout As Integer = 0) As Byte()

    Function InitDriver(ByVal _handle As IntPtr) As Boolean

    Sub UninitDriver()

End Interface
