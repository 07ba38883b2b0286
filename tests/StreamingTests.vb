Imports System.Net
Imports AlraVik
Imports Stubs

''' <summary>
''' OBVODEXBackChannel as Form1 uses it, with the sensor stand-in as the peer.
''' </summary>
Public Class StreamingTests
    Implements IDisposable

    Private ReadOnly standIn As New SensorStandIn(2)
    Private channel As OBVODEXBackChannel
    Private images As Integer
    Private lastID As Integer
    Private lastImage As Byte()

    Public Sub New()
        standIn.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Stop()
    End Sub

    ' Connect, resolution, colour mode, then play, in the order of Form1's Connect.
    Private Sub ConnectAndPlay(ByVal address As String, ByVal resolution As OBVODEXBackChannel.IResolutionEnum, ByVal mode As OBVODEXBackChannel.ColorMode)
        channel = New OBVODEXBackChannel(address)
        AddHandler channel.OnImage, Sub(id As Integer)
                                        images += 1
                                        lastID = id
                                        lastImage = CType(channel.GetImage24BPPByteArray().Clone(), Byte())
                                    End Sub
        channel.Connect()
        channel.ImageResolution = resolution
        channel.ImageColorMode = mode
        channel.PlayImages()
    End Sub

    ' Lets the images sent before a change pass, then waits for the next one.
    Private Sub NextImage()
        PumpFor(500)
        Dim seen As Integer = images
        Assert.True(PumpUntil(Function() images > seen), "no image arrived")
    End Sub

    ' The buffer of an image of the stand-in's scene: three bytes a pixel, blue, green, red, row by row.
    Private Function Scene(ByVal x1 As Integer, ByVal y1 As Integer, ByVal skip As Integer, ByVal color As Boolean) As Byte()
        Dim width As Integer = channel.ImageWidth
        Dim result(width * channel.ImageHeight * 3) As Byte
        For row As Integer = 0 To channel.ImageHeight - 1
            For col As Integer = 0 To width - 1
                Dim x As Integer = x1 + col * (skip + 1)
                Dim y As Integer = y1 + row * (skip + 1)
                Dim i As Integer = (row * width + col) * 3
                For plane As Integer = 0 To 2
                    result(i + plane) = ImageSession.Scene(x, y, If(color, 3 - plane, 0), lastID)
                Next
            Next
        Next
        Return result
    End Function

    <Fact>
    Public Sub GrayscaleImagesHoldTheScene()
        ConnectAndPlay("127.0.0.2", OBVODEXBackChannel.IResolutionEnum.Quarter, OBVODEXBackChannel.ColorMode.GrayScale)
        NextImage()
        Assert.Equal(320, channel.ImageWidth)
        Assert.Equal(240, channel.ImageHeight)
        Assert.Equal(Scene(0, 0, 1, False), lastImage)
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub ColourImagesHoldEachPlaneAtItsOffset()
        ConnectAndPlay("127.0.0.3", OBVODEXBackChannel.IResolutionEnum.Sixteenth, OBVODEXBackChannel.ColorMode.Color)
        NextImage()
        Assert.Equal(160, channel.ImageWidth)
        Assert.Equal(120, channel.ImageHeight)
        Assert.Equal(Scene(0, 0, 3, True), lastImage)
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub ResolutionAndWindowChangeTheImage()
        ConnectAndPlay("127.0.0.2", OBVODEXBackChannel.IResolutionEnum.Quarter, OBVODEXBackChannel.ColorMode.GrayScale)
        NextImage()
        channel.ImageResolution = OBVODEXBackChannel.IResolutionEnum.SixtyFourth
        NextImage()
        Assert.Equal(80, channel.ImageWidth)
        Assert.Equal(60, channel.ImageHeight)
        Assert.Equal(Scene(0, 0, 7, False), lastImage)

        channel.SetImageWindow(64, 48, 319, 239, OBVODEXBackChannel.IResolutionEnum.Quarter)
        NextImage()
        Assert.Equal(128, channel.ImageWidth)
        Assert.Equal(96, channel.ImageHeight)
        Assert.Equal(Scene(64, 48, 1, False), lastImage)

        channel.SetImageWindow(100, 20, 139, 59)
        NextImage()
        Assert.Equal(20, channel.ImageWidth)
        Assert.Equal(20, channel.ImageHeight)
        Assert.Equal(Scene(100, 20, 1, False), lastImage)
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub StopImagesStopsOnImage()
        ConnectAndPlay("127.0.0.2", OBVODEXBackChannel.IResolutionEnum.SixtyFourth, OBVODEXBackChannel.ColorMode.GrayScale)
        NextImage()
        channel.StopImages()
        PumpFor(500)
        Dim seen As Integer = images
        PumpFor(800)
        Assert.Equal(seen, images)
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub DisconnectRaisesOnDisconnect()
        Dim results As New List(Of Integer)
        channel = New OBVODEXBackChannel("127.0.0.2")
        AddHandler channel.OnDisconnect, Sub(result As Integer) results.Add(result)
        channel.Connect()
        channel.Disconnect()
        Assert.Equal(New Integer() {0}, results)
    End Sub

    <Fact>
    Public Sub ConnectWhereNothingListensFails()
        Dim events As New List(Of String)
        Dim unused As New Sockets.TcpListener(IPAddress.Loopback, 0)
        unused.Start()
        channel = New OBVODEXBackChannel("127.0.0.1")
        channel.Port = CType(unused.LocalEndpoint, IPEndPoint).Port
        unused.Stop()
        AddHandler channel.OnDisconnect, Sub(result As Integer) events.Add("OnDisconnect " & result)
        AddHandler channel.OnConnect, Sub(result As Integer) events.Add("OnConnect " & result)
        channel.Connect()
        Assert.Equal(New String() {"OnDisconnect 0", "OnConnect -1"}, events)
    End Sub

End Class
