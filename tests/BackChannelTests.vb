Imports System.Net
Imports System.Net.Sockets
Imports AlraVik

Public Class BackChannelTests

    ' A channel connected to a listener of the test's own on 127.0.0.1, as Form1 connects it.
    Private Shared Function ConnectToPeer(ByRef peer As Socket) As OBVODEXBackChannel
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim channel As New OBVODEXBackChannel("127.0.0.1")
        channel.Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        channel.Connect()
        peer = listener.AcceptSocket()
        listener.Stop()
        Return channel
    End Function

    Private Shared Function ReadAvailable(ByVal peer As Socket, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim got As Integer = 0
        peer.ReceiveTimeout = 2000
        While got < count
            got += peer.Receive(data, got, count - got, SocketFlags.None)
        End While
        Return data
    End Function

    <Fact>
    Public Sub CommandFramesLeaveAsBytes()
        Dim peer As Socket = Nothing
        Dim channel As OBVODEXBackChannel = ConnectToPeer(peer)
        channel.ImageColorMode = OBVODEXBackChannel.ColorMode.Color
        Assert.Equal(New Byte() {&HAA, 0, 4, &H42, &H74, 1, &HD}, ReadAvailable(peer, 7))
        channel.ImageColorMode = OBVODEXBackChannel.ColorMode.GrayScale
        Assert.Equal(New Byte() {&HAA, 0, 4, &H42, &H74, 0, &HD}, ReadAvailable(peer, 7))

        ' B-, BDI, then the window 0,0,640,480 with skip 1 for rows and columns, then B+.
        channel.ImageResolution = OBVODEXBackChannel.IResolutionEnum.Quarter
        Dim expected As Byte() = {&HAA, 0, 3, &H42, &H2D, &HD, _
                                  &HAA, 0, 4, &H42, &H44, &H49, &HD, _
                                  &HAA, 0, 15, &H42, &H41, &H49, 0, 0, 0, 0, 2, &H80, 1, &HE0, 1, 1, 0, &HD, _
                                  &HAA, 0, 3, &H42, &H2B, &HD}
        Assert.Equal(expected, ReadAvailable(peer, expected.Length))
        channel.Disconnect()
        peer.Close()
    End Sub

    <Fact>
    Public Sub BinaryToIntReadsLowByteFirst()
        Dim bytes As Byte() = {&H1, &H2, &H3, &H84}
        Assert.Equal(&H201, OBVODEXBackChannel.BinaryToInt(bytes, 0, 1))
        Assert.Equal(&H84030201, OBVODEXBackChannel.BinaryToInt(bytes, 0, 3))
        ' Past the end the exception is swallowed and 0 comes back.
        Assert.Equal(0, OBVODEXBackChannel.BinaryToInt(bytes, 2, 3))
    End Sub

    ' A frame as a sensor sends it: 0xAA, the 16-bit length, the type, image ID 7, the fields, CR.
    Private Shared Function Frame(ByVal type As Byte, ByVal ParamArray fields As Byte()) As Byte()
        Dim body As New List(Of Byte)(New Byte() {type, 0, 0, 0, 7})
        body.AddRange(fields)
        body.Add(&HD)
        Dim result As New List(Of Byte)(New Byte() {&HAA, CByte(body.Count >> 8), CByte(body.Count And &HFF)})
        result.AddRange(body)
        Return result.ToArray()
    End Function

    ' A grayscale image of window (0, 0)-(x2, y2) on a 640 x 480 CCD, its samples in one data packet.
    Private Shared Function Image(ByVal x2 As Integer, ByVal y2 As Integer, ByVal samples As Byte()) As Byte()
        Dim header(34) As Byte
        header(4) = CByte(x2 >> 8)
        header(5) = CByte(x2 And &HFF)
        header(7) = CByte(y2)
        header(31) = 2
        header(32) = &H80
        header(33) = 1
        header(34) = &HE0
        Return Frame(0, 0, 0, 0, 0, 0, 0).Concat(Frame(16, header)).Concat(Frame(18, samples)) _
            .Concat(Frame(17)).Concat(Frame(21)).ToArray()
    End Function

    ' A 2 x 2 image, and the buffer that it fills: each sample three times, then the spare byte.
    Private Shared ReadOnly TwoByTwo As Byte() = Image(5, 5, New Byte() {10, 20, 30, 40})
    Private Shared ReadOnly TwoByTwoBuffer As Byte() = {10, 10, 10, 20, 20, 20, 30, 30, 30, 40, 40, 40, 0}

    ' A channel and its peer, with OnImage counted; the channel keeps its first skip of 2.
    Private images As Integer

    Private Function Receiving(ByRef peer As Socket) As OBVODEXBackChannel
        Dim channel As OBVODEXBackChannel = ConnectToPeer(peer)
        AddHandler channel.OnImage, Sub(id As Integer) images += 1
        Return channel
    End Function

    <Fact>
    Public Sub BytesBeforeTheFrameStartAreSkipped()
        Dim peer As Socket = Nothing
        Dim channel As OBVODEXBackChannel = Receiving(peer)
        peer.Send(New Byte() {1, &HD, &H55, 0}.Concat(TwoByTwo).ToArray())
        Assert.True(PumpUntil(Function() images = 1))
        Assert.Equal(TwoByTwoBuffer, channel.GetImage24BPPByteArray())
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub AFrameSplitAcrossReadsIsTakenWhole()
        Dim peer As Socket = Nothing
        Dim channel As OBVODEXBackChannel = Receiving(peer)
        Dim bytes As Byte() = TwoByTwo
        ' Cut inside the data packet, after its first two samples.
        Dim cut As Integer = bytes.Length - 21
        peer.Send(bytes.Take(cut).ToArray())
        PumpFor(300)
        Assert.Equal(0, images)
        peer.Send(bytes.Skip(cut).ToArray())
        Assert.True(PumpUntil(Function() images = 1))
        Assert.Equal(TwoByTwoBuffer, channel.GetImage24BPPByteArray())
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub AWindowOutsideTheCCDKeepsTheOldSize()
        Dim peer As Socket = Nothing
        Dim channel As OBVODEXBackChannel = Receiving(peer)
        peer.Send(TwoByTwo)
        Assert.True(PumpUntil(Function() images = 1))
        peer.Send(Image(700, 5, New Byte() {50, 60, 70, 80}))
        Assert.True(PumpUntil(Function() images = 2))
        Assert.Equal(2, channel.ImageWidth)
        Assert.Equal(2, channel.ImageHeight)
        channel.Disconnect()
    End Sub

End Class
