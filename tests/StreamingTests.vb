Imports System.Net
Imports AlraVik
Imports Stubs

''' <summary>
''' OBVODEXBackChannel as Form1 uses it, with the sensor stand-in as the peer.
''' </summary>
Public Class StreamingTests
    Implements IDisposable

    Private ReadOnly standIn As New SensorStandIn(2)
    ''' <summary>
    ''' Each test assigns the channel and watcher itself.
    ''' </summary>
    Private channel As OBVODEXBackChannel
    Private watcher As ImageWatcher

    Public Sub New()
        standIn.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Stop()
    End Sub

    ' Connect, resolution, colour mode, then play, in the order of Form1's Connect.
    Private Sub ConnectAndPlay(ByVal address As String, ByVal resolution As OBVODEXBackChannel.IResolutionEnum, ByVal mode As OBVODEXBackChannel.ColorMode)
        ' The watcher is attached before Connect so it counts every OnImage raised afterwards.
        channel = New OBVODEXBackChannel(address)
        watcher = New ImageWatcher(channel)
        channel.Connect()
        channel.ImageResolution = resolution
        channel.ImageColorMode = mode
        channel.PlayImages()
        ' This returns only after an image in the chosen settings has arrived.
        watcher.NextImage()
    End Sub

    <Fact>
    Public Sub GrayscaleImagesHoldTheScene()
        ' Quarter gives 320 × 240, sampling every second pixel.
        ConnectAndPlay("127.0.0.2", OBVODEXBackChannel.IResolutionEnum.Quarter, OBVODEXBackChannel.ColorMode.GrayScale)
        Assert.Equal(320, channel.ImageWidth)
        Assert.Equal(240, channel.ImageHeight)
        Assert.Equal(watcher.Scene(0, 0, 1, False), watcher.LastImage)
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub ColourImagesHoldEachPlaneAtItsOffset()
        ConnectAndPlay("127.0.0.3", OBVODEXBackChannel.IResolutionEnum.Sixteenth, OBVODEXBackChannel.ColorMode.Color)
        Assert.Equal(160, channel.ImageWidth)
        Assert.Equal(120, channel.ImageHeight)
        Assert.Equal(watcher.Scene(0, 0, 3, True), watcher.LastImage)
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub ResolutionAndWindowChangeTheImage()
        ConnectAndPlay("127.0.0.2", OBVODEXBackChannel.IResolutionEnum.Quarter, OBVODEXBackChannel.ColorMode.GrayScale)
        ' Changing the resolution while playing takes effect without another PlayImages call.
        channel.ImageResolution = OBVODEXBackChannel.IResolutionEnum.SixtyFourth
        watcher.NextImage()
        Assert.Equal(80, channel.ImageWidth)
        Assert.Equal(60, channel.ImageHeight)
        Assert.Equal(watcher.Scene(0, 0, 7, False), watcher.LastImage)

        ' The window (64, 48) to (319, 239) spans 256 × 192 pixels; at Quarter that gives 128 ×
        ' 96, sampled from (64, 48).
        channel.SetImageWindow(64, 48, 319, 239, OBVODEXBackChannel.IResolutionEnum.Quarter)
        watcher.NextImage()
        Assert.Equal(128, channel.ImageWidth)
        Assert.Equal(96, channel.ImageHeight)
        Assert.Equal(watcher.Scene(64, 48, 1, False), watcher.LastImage)

        ' With no resolution argument, the Quarter setting from the previous call persists: the 40
        ' × 40 window becomes 20 × 20.
        channel.SetImageWindow(100, 20, 139, 59)
        watcher.NextImage()
        Assert.Equal(20, channel.ImageWidth)
        Assert.Equal(20, channel.ImageHeight)
        Assert.Equal(watcher.Scene(100, 20, 1, False), watcher.LastImage)
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub SettingsMadeBeforeConnectGoOutWithPlay()
        channel = New OBVODEXBackChannel("127.0.0.2")
        watcher = New ImageWatcher(channel)
        ' Settings made while disconnected are kept and take effect once PlayImages runs.
        channel.ImageResolution = OBVODEXBackChannel.IResolutionEnum.SixtyFourth
        channel.ImageColorMode = OBVODEXBackChannel.ColorMode.Color
        channel.Connect()
        channel.PlayImages()
        watcher.NextImage()
        Assert.Equal(80, channel.ImageWidth)
        Assert.Equal(watcher.Scene(0, 0, 7, True), watcher.LastImage)
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub ConnectAgainAfterDisconnectStreamsAgain()
        ' At full size an image spans many reads, so Disconnect leaves part of one unread.
        ConnectAndPlay("127.0.0.2", OBVODEXBackChannel.IResolutionEnum.Full, OBVODEXBackChannel.ColorMode.GrayScale)
        ' Disconnecting at full size cuts an image partway through.
        channel.Disconnect()
        Dim results As New List(Of Integer)
        ' The handler is added after the first connect, so only the reconnect's result is
        ' recorded.
        AddHandler channel.OnConnect, Sub(result As Integer) results.Add(result)
        channel.Connect()
        Assert.Equal(New Integer() {0}, results)
        channel.PlayImages()
        watcher.NextImage()
        ' A full-size image (skip 0) matching the scene shows that no leftover bytes from the cut
        ' image shifted the new one.
        Assert.Equal(watcher.Scene(0, 0, 0, False), watcher.LastImage)
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub StopImagesStopsOnImage()
        ConnectAndPlay("127.0.0.2", OBVODEXBackChannel.IResolutionEnum.SixtyFourth, OBVODEXBackChannel.ColorMode.GrayScale)
        channel.StopImages()
        ' The first pause lets images already in flight arrive; the count must then stay unchanged
        ' for 800 ms.
        PumpFor(500)
        Dim seen As Integer = watcher.Images
        PumpFor(800)
        Assert.Equal(seen, watcher.Images)
        channel.Disconnect()
    End Sub

    <Fact>
    Public Sub DisconnectRaisesOnDisconnect()
        Dim results As New List(Of Integer)
        channel = New OBVODEXBackChannel("127.0.0.2")
        AddHandler channel.OnDisconnect, Sub(result As Integer) results.Add(result)
        channel.Connect()
        channel.Disconnect()
        ' Disconnect raises OnDisconnect exactly once, with result 0.
        Assert.Equal(New Integer() {0}, results)
    End Sub

    <Fact>
    Public Sub ConnectWhereNothingListensFails()
        Dim events As New List(Of String)
        ' Binding port 0 makes the operating system choose a free port; the listener is stopped
        ' again so that nothing listens there.
        Dim unused As New Sockets.TcpListener(IPAddress.Loopback, 0)
        unused.Start()
        channel = New OBVODEXBackChannel("127.0.0.1")
        channel.Port = CType(unused.LocalEndpoint, IPEndPoint).Port
        unused.Stop()
        AddHandler channel.OnDisconnect, Sub(result As Integer) events.Add("OnDisconnect " & result)
        AddHandler channel.OnConnect, Sub(result As Integer) events.Add("OnConnect " & result)
        channel.Connect()
        ' A refused connect raises OnDisconnect with 0 first, then OnConnect with −1.
        Assert.Equal(New String() {"OnDisconnect 0", "OnConnect -1"}, events)
    End Sub

End Class
