''' <summary>
''' UsbFsm70ServerClass on the stand-in splicer of stubs/Fsm70Driver (seed-31S.txt). One server for
''' all tests: the driver under it is one per process.
''' </summary>
Public Class UsbFsm70ServerTests
    ''' <summary>
    ''' Built once, when the class is first used; every test shares its connection, so a test that
    ''' drops the link must bring it back, as the attach test does.
    ''' </summary>
    Shared ReadOnly Server As UsbFsm70ServerClass = Open()

    Shared Function Open() As UsbFsm70ServerClass
        Environment.SetEnvironmentVariable("FSM70_SPLICER_SEED", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed-31S.txt"))
        Dim s As New UsbFsm70ServerClass()
        ' The link comes up asynchronously; if it is not up within five seconds, Open still
        ' returns and the tests fail on their own asserts.
        WaitFor(Function() s.ConnectionStatus)
        Return s
    End Function

    Shared Sub WaitFor(done As Func(Of Boolean))
        Dim start = Environment.TickCount
        ' Polls every 20 ms for about 5000 ms and returns either way, so callers must check the
        ' condition again themselves.
        While Not done() And Environment.TickCount - start < 5000
            Thread.Sleep(20)
        End While
    End Sub

    <Fact> Sub CommandRepliesAndHints()
        ' Command returns False when the splicer accepts and True otherwise, and GetErrorHint
        ' names the reply: empty on acceptance, a NAK hint on refusal, and an unknown-response
        ' hint when a query's data reply comes back.
        Assert.False(Server.Command("#SPL-1|ARCPOWER=100"))
        Assert.Equal("", Server.GetErrorHint)
        Assert.True(Server.Command("!BPSLC|" & New String("0"c, 40)))
        Assert.Equal("Received NAK after Sending the Command", Server.GetErrorHint)
        Assert.True(Server.Command("=INF|MODELNAME"))
        Assert.Equal("Received Unknown Response after Sending the Command", Server.GetErrorHint)
        Assert.Equal("=INF|MODELNAME=31S|SERNUM=31S00012345", Server.CommandAndReceiveText("=INF|MODELNAME|SERNUM"))
    End Sub

    <Fact> Sub BinaryBlockSentAndReceivedBack()
        Dim block = New Byte() {1, 2, 3, 250}
        Assert.Equal(0, Server.SendText("?SETCONFIGURATIONSECRET", 1000))
        ' The single byte 6 (ASCII ACK) must arrive before the block is sent, and the block then
        ' reads back unchanged.
        Assert.Equal(New Byte() {6}, Server.ReceiveBinary(1000))
        Assert.Equal(0, Server.SendBinary(block, block.Length, 1000))
        Assert.Equal(block, Server.CommandAndReceiveBinary("?GETCONFIGURATIONSECRET"))
    End Sub

    <Fact> Sub LockHeldByAnotherThreadGivesErrorStatus4()
        ' The thread holds the lock for up to 1500 ms while it waits for a reply; after 300 ms,
        ' Command's 100 ms wait for the lock fails and sets ErrorStatus to 4.
        Dim holder As New Thread(Sub() Server.ReceiveText(1500))
        holder.Start()
        Thread.Sleep(300)
        Assert.True(Server.Command("=INF|SERNUM", 100))
        Assert.Equal(4, Server.ErrorStatus)
        holder.Join()
    End Sub

    <Fact> Sub AttachAndDetachRaisedOncePerTransition()
        Dim attached = 0, detached = 0
        AddHandler Server.Attached, Sub() attached += 1
        AddHandler Server.Detached, Sub() detached += 1
        Server.UninitDriver()
        WaitFor(Function() detached > 0)
        Fsm70.UsbCoreClass.FireDetachEvent()
        Assert.False(Server.ConnectionStatus)
        Assert.False(Server.InitDriver(IntPtr.Zero))
        WaitFor(Function() attached > 0)
        ' Firing each event again raises nothing new, so both counts end at 1.
        Fsm70.UsbCoreClass.FireAttachEvent()
        Assert.True(Server.ConnectionStatus)
        Assert.Equal({1, 1}, {attached, detached})
    End Sub

    <Fact> Sub VideoStreamsFramesUntilStopped()
        Dim frames = 0, ended = False
        AddHandler Server.ImageReceived, Sub(bmp)
                                          Interlocked.Increment(frames)
                                          bmp.Dispose()
                                      End Sub
        AddHandler Server.LiveVideoTerminated, Sub() ended = True
        Server.StartVideo()
        WaitFor(Function() frames >= 3)
        Server.StopVideo()
        WaitFor(Function() ended)
        Assert.True(frames >= 3 And ended)
    End Sub

    <Fact> Sub ByteHelpersOnTheirDocumentedExamples()
        ' Bytes are read least significant first: 78 56 34 12 gives &H12345678.
        Assert.Equal(&H12345678, Server.ReverseToInt32(New Byte() {&H78, &H56, &H34, &H12}, 0))
        ' year 24, month 5, day 9, 13:30:4, millisecond field 50
        Assert.Equal("5009133005244", Server.ReverseToDate(New Byte() {&H60, &H59, &H6F, &HA0, &H64, 0}, 0))
        Dim b(4) As Byte
        ' The text is padded with spaces, and the last byte is left 0.
        Server.ConvertString("AB", b, 0, 5)
        Assert.Equal(New Byte() {&H41, &H42, &H20, &H20, 0}, b)
    End Sub
End Class
