''' Stand-in for the smart image sensors that JalteTra browses and streams from, which this machine
''' does not have. It simulates one or more sensors, each on its own loopback address (127.0.0.2,
''' 127.0.0.3, ...): the image channel on TCP port 3246, as OBVODEXBackChannel sends and parses it,
''' and the browsing messages on UDP port 5000, as JalteTra's Browser sends and parses them.
''' Start: SensorStandIn.exe [number of sensors, 2 if left out]. A line "crash <name>" on its
''' standard input makes that sensor send its crash log.

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class Sensor
    Public Name As String
    Public Serial As String
    Public MAC As String
    Public IP As String
    Public Mask As String = "255.0.0.0"
    Public Status As String = "NORMAL"
    ''' <summary>
    ''' The last commands the sensor received, oldest first. Its crash log is made of them.
    ''' </summary>
    Public LastCommands As New List(Of String)

    Public Sub Remember(ByVal command As String)
        SyncLock LastCommands
            LastCommands.Add(command)
            If LastCommands.Count > 8 Then LastCommands.RemoveAt(0)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The Key:Value lines of an announce or a reply, MAC first.
    ''' </summary>
    Public Function KeyValues() As String
        Return "MAC:" & MAC & vbLf & "Name:" & Name & vbLf & "IP:" & IP & vbLf & "Mask:" & Mask & vbLf & _
               "Serial:" & Serial & vbLf & "Type:Color" & vbLf & "Application:Inspection" & vbLf & _
               "Hardware:Stand-in" & vbLf & "Access Required:u" & vbLf & "Capabilities:3" & vbLf & _
               "Status:" & Status & vbLf
    End Function
End Class

Public Class SensorStandIn
    Public Const ImagePort As Integer = 3246
    Public Const BrowsePort As Integer = 5000
    Public ReadOnly Sensors As New List(Of Sensor)
    Private ReadOnly sessions As New List(Of ImageSession)
    Private ReadOnly broadcast As IPEndPoint
    Private listener As TcpListener
    Private udp As Socket

    Public Sub New(ByVal count As Integer)
        For i As Integer = 1 To count
            Dim sensor As New Sensor
            sensor.Name = "Sensor" & i
            sensor.Serial = "SN" & (1000 + i)
            sensor.MAC = String.Format("02:00:00:00:00:{0:X2}", i)
            sensor.IP = "127.0.0." & (i + 1)
            Sensors.Add(sensor)
        Next
        Dim address As String = Environment.GetEnvironmentVariable("SENSOR_BROADCAST")
        If String.IsNullOrEmpty(address) Then address = "127.255.255.255"
        broadcast = New IPEndPoint(IPAddress.Parse(address), BrowsePort)
    End Sub

    Public Shared Sub Main(ByVal args As String())
        Dim standIn As New SensorStandIn(If(args.Length > 0, CInt(args(0)), 2))
        standIn.Start()
        For Each sensor As Sensor In standIn.Sensors
            Console.WriteLine("{0} {1} MAC {2} on {3}", sensor.Name, sensor.Serial, sensor.MAC, sensor.IP)
        Next
        Console.WriteLine("Type ""crash <name>"" to make that sensor send its crash log.")
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            If line.StartsWith("crash ") Then standIn.Crash(line.Substring(6).Trim())
            line = Console.ReadLine()
        End While
        ' Standard input is closed: go on serving.
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Listens on all addresses: TCP port 3246 for the image channel, UDP port 5000 for browsing.
    ''' </summary>
    Public Sub Start()
        listener = New TcpListener(IPAddress.Any, ImagePort)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        udp = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        udp.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        udp.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, True)
        udp.Bind(New IPEndPoint(IPAddress.Any, BrowsePort))
        RunInBackground(AddressOf AcceptConnections)
        RunInBackground(AddressOf AnswerRequests)
    End Sub

    Public Sub [Stop]()
        listener.Stop()
        udp.Close()
        SyncLock sessions
            For Each session As ImageSession In sessions
                session.Close()
            Next
        End SyncLock
    End Sub

    Friend Shared Sub RunInBackground(ByVal work As ThreadStart)
        Dim worker As New Thread(work)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Function FindSensor(ByVal match As Predicate(Of Sensor)) As Sensor
        SyncLock Sensors
            Return Sensors.Find(match)
        End SyncLock
    End Function

    ''' <summary>
    ''' Serves the sensor whose address the client connected to, and closes a connection to an
    ''' address that no sensor has.
    ''' </summary>
    Private Sub AcceptConnections()
        Try
            Do
                Dim client As Socket = listener.AcceptSocket()
                Dim local As String = CType(client.LocalEndPoint, IPEndPoint).Address.ToString()
                Dim sensor As Sensor = FindSensor(Function(s) s.IP = local)
                If sensor Is Nothing Then
                    client.Close()
                Else
                    Dim session As New ImageSession(sensor, client)
                    SyncLock sessions
                        sessions.Add(session)
                    End SyncLock
                    session.Start()
                End If
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub AnswerRequests()
        Dim buffer(4095) As Byte
        Try
            Do
                Dim from As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Dim count As Integer = udp.ReceiveFrom(buffer, from)
                Answer(Encoding.ASCII.GetString(buffer, 0, count))
            Loop
        Catch ex As Exception
            ' The socket was closed.
        End Try
    End Sub

    ''' <summary>
    ''' Answers a request of Browser's: its first line names it, Key:Value lines follow. Anything
    ''' else on the port, the answers of the sensors among it, is left alone.
    ''' </summary>
    Private Sub Answer(ByVal message As String)
        Dim lines As String() = message.Replace(vbCr, "").Split(ChrW(10))
        Dim values As New Dictionary(Of String, String)
        For Each line As String In lines
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then values(line.Substring(0, colon)) = line.Substring(colon + 1)
        Next
        Dim sensor As Sensor = Nothing
        If values.ContainsKey("MAC") Then sensor = FindSensor(Function(s) s.MAC = values("MAC"))
        Select Case lines(0)
            Case "OBVODEX DISCOVER"
                For Each announcing As Sensor In Sensors
                    announcing.Remember(lines(0))
                    Send("OBVODEX ANNOUNCE" & vbLf & announcing.KeyValues())
                Next
            Case "OBVODEX CONFIG"
                If sensor Is Nothing Then Return
                sensor.Remember(lines(0))
                SyncLock Sensors
                    If Sensors.Exists(Function(s) s IsNot sensor AndAlso s.IP = values("IP")) Then
                        Send("OBVODEX ERROR" & vbLf & "MAC:" & sensor.MAC & vbLf & "Error:1" & vbLf)
                    Else
                        sensor.IP = values("IP")
                        sensor.Mask = values("Mask")
                        sensor.Name = values("Name")
                        Send("OBVODEX REPLY" & vbLf & sensor.KeyValues())
                    End If
                End SyncLock
            Case "OBVODEX STAY"
                If sensor Is Nothing Then Return
                sensor.Remember(lines(0))
                sensor.Status = "DIAGNOSTICS"
                Send("OBVODEX ANNOUNCE" & vbLf & sensor.KeyValues())
        End Select
    End Sub

    Private Sub Send(ByVal message As String)
        udp.SendTo(Encoding.ASCII.GetBytes(message), broadcast)
    End Sub

    ''' <summary>
    ''' Sends the sensor's crash log as Browser's crash parsing reads it: each datagram holds the
    ''' sensor's lines, its packet number in 8 digits between LFs and one line of the log, and ends
    ''' in CR LF. The numbers count from 00000000, and a closing 00000000 ends the log.
    ''' </summary>
    Public Sub Crash(ByVal name As String)
        Dim sensor As Sensor = FindSensor(Function(s) s.Name = name)
        If sensor Is Nothing Then
            Console.WriteLine("No sensor is named " & name)
            Return
        End If
        Dim log As New List(Of String)
        SyncLock sensor.LastCommands
            For Each command As String In sensor.LastCommands
                log.Add("Received " & command)
            Next
        End SyncLock
        If log.Count = 0 Then log.Add("Received no command")
        log.Add("End of log")
        For index As Integer = 0 To log.Count - 1
            Dim number As Integer = If(index = log.Count - 1, 0, index)
            Send("SYSTEM ERROR!" & vbLf & "MAC: " & sensor.MAC & vbLf & "Name: " & sensor.Name & vbLf & _
                 "IP: " & sensor.IP & vbLf & number.ToString("00000000") & vbLf & log(index) & vbCrLf)
        Next
    End Sub
End Class
