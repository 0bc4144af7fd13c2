''' <summary>
''' The control characters that end the splicer's replies after CR LF.
''' </summary>
Public Module UsbConstants
    Public Const CHRW_ACK As Integer = 6
    Public Const CHRW_NAK As Integer = 21
End Module
