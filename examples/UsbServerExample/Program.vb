''' <summary>
''' UsbFsm70ServerClass as a library, on the splicer named by FSM70_SPLICER_SEED.
''' </summary>
Module Program
    Sub Main()
        Dim server As New UsbFsm70ServerClass()
        Dim start = Environment.TickCount
        ' Waits up to five seconds for the link; the calls below run even if it never comes up.
        While Not server.ConnectionStatus And Environment.TickCount - start < 5000
            Thread.Sleep(50)
        End While
        Console.WriteLine("connected: " & server.ConnectionStatus)
        Console.WriteLine("reply: " & server.CommandAndReceiveText("=INF|MODELNAME|SERNUM"))
        ' The zero-filled command is refused, and GetErrorHint reports why.
        server.Command("!BPSLC|" & New String("0"c, 40))
        Console.WriteLine("refused: " & server.GetErrorHint)

        Dim frames = 0
        AddHandler server.ImageReceived, Sub(bmp)
                                          Interlocked.Increment(frames)
                                          bmp.Dispose()
                                      End Sub
        server.StartVideo()
        Thread.Sleep(1000)
        server.StopVideo()
        Console.WriteLine("frames in 1 s: " & frames)

        Dim bytes(7) As Byte
        server.ConvertString("FSM", bytes, 4, 4)
        ' Bytes 0 to 3 take the integer, least significant first, and bytes 4 to 7 the text, so
        ' the printout shows both layouts.
        server.ConvertInt32(&H12345678, bytes, 0)
        Console.WriteLine("round trip: " & Hex(server.ReverseToInt32(bytes, 0)) & " " & server.ReverseToString(bytes, 4, 4) & " from " & BitConverter.ToString(bytes))
        server.UninitDriver()
    End Sub
End Module
