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

End Class
