Imports JalteTra
Imports Stubs

''' <summary>
''' Browser as Form1 joins it, with the sensor stand-in answering on the loopback broadcast.
''' </summary>
Public Class BrowserTests
    Implements IDisposable

    Private Const Mac1 As String = "02:00:00:00:00:01"
    Private Const Mac2 As String = "02:00:00:00:00:02"
    Private Const Unknown As String = "02:00:00:00:00:99"
    Private ReadOnly standIn As New SensorStandIn(2)
    Private ReadOnly browser As Browser
    Private ReadOnly events As New List(Of String)
    Private listed As String()
    Private crashLog As String

    Public Sub New()
        Environment.SetEnvironmentVariable("SENSOR_BROADCAST", "127.255.255.255")
        standIn.Start()
        browser = New Browser
        AddHandler browser.BrowseAck, Sub(count As Integer, systems As SIS())
                                          ' Only the first count entries are kept, as name, serial
                                          ' and IP; the assertions sort them or use Contains, so
                                          ' the order in which Browser lists them doesn't matter.
                                          listed = systems.Take(count).Select(Function(s) s.m_strName & " " & s.m_strSerNumber & " " & s.m_strIP).ToArray()
                                          ' Recorded after listed is set, so a test that sees the
                                          ' event also finds the list filled.
                                          Record("BrowseAck " & count)
                                      End Sub
        AddHandler browser.BrowseNak, Sub(code As Integer) Record("BrowseNak " & code)
        AddHandler browser.EditSysAck, Sub(mac As String) Record("EditSysAck " & mac)
        AddHandler browser.EditSysNak, Sub(mac As String, code As Integer) Record("EditSysNak " & mac & " " & code)
        AddHandler browser.DiagnosticsAck, Sub(mac As String) Record("DiagnosticsAck " & mac)
        AddHandler browser.DiagnosticsNak, Sub(mac As String, code As Integer) Record("DiagnosticsNak " & mac & " " & code)
        AddHandler browser.SystemCrashed, Sub(mac As String, index As Integer) Record("SystemCrashed " & mac & " " & index)
        AddHandler browser.SystemCrashedWithLog, Sub(mac As String, index As Integer, log As String)
                                                     crashLog = log
                                                     Record("SystemCrashedWithLog " & mac & " " & index)
                                                 End Sub
        browser.connect()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit makes a new instance for each test, so both are stopped here to free ports 3246
        ' and 5000 for the next one.
        browser.StopCapturing()
        standIn.Stop()
    End Sub

    ' Browser raises most events from its socket thread.
    Private Sub Record(ByVal text As String)
        SyncLock events
            events.Add(text)
        End SyncLock
    End Sub

    ' Runs the action, then pumps the message loop until the event is raised.
    Private Function Gives(ByVal action As Action, ByVal expected As String) As Boolean
        SyncLock events
            ' Cleared first so that an event from an earlier call, such as the first Browse's
            ' "BrowseAck 2", can't satisfy this wait.
            events.Clear()
        End SyncLock
        action()
        Return PumpUntil(Function()
                             SyncLock events
                                 Return events.Contains(expected)
                             End SyncLock
                         End Function)
    End Function

    Private Sub Browse()
        ' Each sensor answers DISCOVER with one ANNOUNCE, so two is the full count.
        Assert.True(Gives(AddressOf browser.browse, "BrowseAck 2"))
    End Sub

    ' Sends a datagram to Browser's port, as a host on the network would.
    Private Shared Sub SendToPort(ByVal text As String)
        Using udp As New System.Net.Sockets.UdpClient
            udp.EnableBroadcast = True
            udp.Send(System.Text.Encoding.ASCII.GetBytes(text), text.Length, "127.255.255.255", 5000)
        End Using
    End Sub

    ' The first lines of each of Sensor1's crash log packets.
    Private Const Sensor1Packet As String = "SYSTEM ERROR!" & vbLf & "MAC: " & Mac1 & vbLf & "Name: Sensor1" & vbLf & "IP: 127.0.0.2" & vbLf

    <Fact>
    Public Sub BrowseListsTheSensors()
        Browse()
        Assert.Equal(New String() {"Sensor1 SN1001 127.0.0.2", "Sensor2 SN1002 127.0.0.3"}, listed.OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub AnEmptyOrUnreadableDatagramLeavesBrowserListening()
        SendToPort("")
        Browse()
        Assert.True(Gives(Sub()
                              browser.browse()
                              ' An announce with an unknown MAC and unreadable Capabilities
                              ' arrives during this browse, yet the count must stay 2.
                              SendToPort("OBVODEX ANNOUNCE" & vbLf & "MAC:" & Unknown & vbLf & "Capabilities:none" & vbLf)
                          End Sub, "BrowseAck 2"))
        Browse()
    End Sub

    <Fact>
    Public Sub BrowseWithNoSensorListsNone()
        standIn.Stop()
        Assert.True(Gives(AddressOf browser.browse, "BrowseAck 0"))
    End Sub

    <Fact>
    Public Sub BrowseWhileBrowsingIsRefused()
        browser.browse()
        ' The first browse is still collecting answers when this one is made.
        Assert.True(Gives(AddressOf browser.browse, "BrowseNak -25"))
    End Sub

    <Fact>
    Public Sub EditSystemRenamesAndReaddresses()
        Browse()
        Assert.True(Gives(Sub() browser.EditSystem(Mac1, "Renamed", "127.0.0.9", "255.0.0.0"), "EditSysAck " & Mac1))
        Browse()
        Assert.Contains("Renamed SN1001 127.0.0.9", listed)
    End Sub

    <Fact>
    Public Sub EditSystemErrors()
        Browse()
        Assert.True(Gives(Sub() browser.EditSystem(Mac1, "Taken", "127.0.0.3", "255.0.0.0"), "EditSysNak " & Mac1 & " -24"))
        Assert.True(Gives(Sub() browser.EditSystem(Unknown, "Nobody", "127.0.0.9", "255.0.0.0"), "EditSysNak " & Unknown & " -23"))
        standIn.Stop()
        Assert.True(Gives(Sub() browser.EditSystem(Mac1, "Silent", "127.0.0.9", "255.0.0.0"), "EditSysNak " & Mac1 & " -27"))
    End Sub

    <Fact>
    Public Sub HardDiagnosticsPutsTheSensorIntoDiagnostics()
        Browse()
        Assert.True(Gives(Sub() browser.HardDiagnostics(Mac2), "DiagnosticsAck " & Mac2))
    End Sub

    <Fact>
    Public Sub DiagnosticsErrors()
        Browse()
        Assert.True(Gives(Sub() browser.HardDiagnostics(Unknown), "DiagnosticsNak " & Unknown & " -23"))
        Assert.True(Gives(Sub()
                              browser.HardDiagnostics(Mac1)
                              ' Stopping straight after the request is expected to give -29.
                              browser.StopHardDiagnostics()
                          End Sub, "DiagnosticsNak " & Mac1 & " -29"))
    End Sub

    <Fact>
    Public Sub CapturingWithLogGivesThePacketsInOrder()
        Browse()
        ' Two browses leave two "OBVODEX DISCOVER" entries in Sensor1's LastCommands, which Crash
        ' sends as packets 00000000 and 00000001; "End of log" follows as a closing 00000000 that
        ' the expected log leaves out.
        Browse()
        browser.StartCapturing(True)
        Assert.True(Gives(Sub() standIn.Crash("Sensor1"), "SystemCrashedWithLog " & Mac1 & " 0"))
        Assert.Equal(Sensor1Packet & "00000000" & vbLf & "Received OBVODEX DISCOVER" & vbLf & vbCr & _
                     Sensor1Packet & "00000001" & vbLf & "Received OBVODEX DISCOVER", crashLog)
    End Sub

    <Fact>
    Public Sub ALogThatTheTimerReportsLeavesTheNextLogWhole()
        Browse()
        browser.StartCapturing(True)
        ' A log whose closing packet never comes: the timer reports it after a second.
        Assert.True(Gives(Sub() SendToPort(Sensor1Packet & "00000000" & vbLf & "Cut off" & vbCrLf), "SystemCrashedWithLog " & Mac1 & " 0"))
        ' Sensor1 holds one DISCOVER here, so its log is packet 00000000 plus the closing one, and
        ' nothing of "Cut off" may remain.
        Assert.True(Gives(Sub() standIn.Crash("Sensor1"), "SystemCrashedWithLog " & Mac1 & " 0"))
        Assert.Equal(Sensor1Packet & "00000000" & vbLf & "Received OBVODEX DISCOVER", crashLog)
    End Sub

    <Fact>
    Public Sub CapturingWithoutLogGivesSystemCrashed()
        Browse()
        browser.StartCapturing(False)
        Assert.True(Gives(Sub() standIn.Crash("Sensor2"), "SystemCrashed " & Mac2 & " 1"))
    End Sub

    <Fact>
    Public Sub ACrashFromASensorNotListedAddsIt()
        browser.StartCapturing(False)
        ' No Browse came first, so Sensor2 is known only from its crash packets, which give index
        ' 0.
        Assert.True(Gives(Sub() standIn.Crash("Sensor2"), "SystemCrashed " & Mac2 & " 0"))
        ' Where Unknown got -23 in DiagnosticsErrors, Mac2 is now accepted because the crash added
        ' it.
        Assert.True(Gives(Sub() browser.HardDiagnostics(Mac2), "DiagnosticsAck " & Mac2))
    End Sub

End Class
