' Talks to network devices over UDP port 5000 using newline-separated ASCII text. It broadcasts
' discovery, configuration and keep-in-diagnostics commands to the broadcast address, or to the
' address in SENSOR_BROADCAST. Replies arrive through an asynchronous receive loop and are parsed
' as key:value lines into the shared m_systems list. The single m_state field gates work: each
' public operation proceeds only from Idle, and it returns to Idle when a matching reply arrives
' in ReceiveCallback or a timer tick fires, which then raises the Ack or Nak event. connect must
' run first so that the socket is bound and listening. While capturing is on, "SYSTEM ERROR!"
' datagrams are assembled into per-system crash logs, and tmrCrash reports any log left
' incomplete.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class Browser

    ''' <summary>
    ''' Carries progress notes such as "Bound to socket..." and "Timer expired" as well as exception
    ''' text, so not every message is a failure.
    ''' </summary>
    Public Event ErrorMsg(ByVal msg As String)

    ''' <summary>
    ''' errorCode is negative: a busy-state code from checkState, INVALID_MAC, RESPONSE_TIMEOUT, or
    ''' a code mapped from the digit in a device's "Error:" line.
    ''' </summary>
    Public Event EditSysNak(ByVal MACAddress As String, ByVal errorCode As Integer)

    Public Event EditSysAck(ByVal MACAddress As String)

    Public Event DiagnosticsNak(ByVal MACAddress As String, ByVal errorCode As Integer)

    Public Event DiagnosticsAck(ByVal MACAddress As String)

    ''' <summary>
    ''' index is the position of the system in m_systems at the time the event is raised.
    ''' </summary>
    Public Event SystemCrashedWithLog(ByVal MACAddress As String, ByVal index As Integer, ByVal errorLog As String)

    Public Event SystemCrashed(ByVal MACAddress As String, ByVal index As Integer)

    Public Event BrowseNak(ByVal errorCode As Integer)

    ''' <summary>
    ''' systems is the whole internal array, which can be longer than NumSys; only the first NumSys
    ''' entries were filled during this browse.
    ''' </summary>
    Public Event BrowseAck(ByVal NumSys As Integer, ByVal systems() As SIS)

    ''' <summary>
    ''' Gives a browse a 2000 ms window to collect announces; its tick ends the browse.
    ''' </summary>
    Private WithEvents tmrBrowse As New Timer

    ''' <summary>
    ''' Polls every 250 ms while capturing, looking for crash logs that have waited too long.
    ''' </summary>
    Private WithEvents tmrCrash As New Timer

    ''' <summary>
    ''' Fires every 500 ms during hard diagnostics; each tick sends one STAY command.
    ''' </summary>
    Private WithEvents tmrDiagPeriod As New Timer

    ''' <summary>
    ''' Gives an edit 3000 ms to be answered before it is reported as RESPONSE_TIMEOUT.
    ''' </summary>
    Private WithEvents tmrConfig As New Timer

    'declare socket
    Private sock As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp) 'initialize socket

    'declare port
    Private iPort As Integer = 5000

    'the address that messages are sent to: SENSOR_BROADCAST, or the broadcast address when it is unset
    Private broadcastAddress As IPAddress = If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("SENSOR_BROADCAST")), IPAddress.Broadcast, IPAddress.Parse(Environment.GetEnvironmentVariable("SENSOR_BROADCAST")))

    'declare data (string) received
    Private strdata As String

    ''' <summary>
    ''' Starts with six slots (0 to 5) and is grown by ensureCapacity and by the crash path in
    ''' ReceiveCallback.
    ''' </summary>
    Private m_systems(5) As SIS

    ''' <summary>
    ''' Count of filled entries at the front of m_systems; findSystem searches only below it.
    ''' </summary>
    Private m_NumSys As Integer

    ''' <summary>
    ''' All status codes are negative, so they cannot be mistaken for the 0 that checkState returns
    ''' when Idle.
    ''' </summary>
    Private Const INVALID_MAC As Integer = -23

    Private Const IP_EXISTS As Integer = -24

    Private Const ALREADY_BROWSING As Integer = -25

    Private Const IN_EDIT_PROCESS As Integer = -26

    ''' <summary>
    ''' Raised by tmrConfig_Tick when no reply to an edit arrives in 3 seconds.
    ''' </summary>
    Private Const RESPONSE_TIMEOUT As Integer = -27

    Private Const SETTING_DIAGNOSTICS As Integer = -28

    ''' <summary>
    ''' Reported by StopHardDiagnostics, so the caller decides when diagnostics have taken too long.
    ''' </summary>
    Private Const DIAGNOSTICS_TIMEOUT As Integer = -29

    Private Const LOADING_FIRMWARE As Integer = -30

    Private Const PASSWORD_REQUIRED As Integer = -31

    Private Const ERR_FLASH As Integer = -32

    Private Const UNKNOWN_ERROR As Integer = -33

    Private Const NO_MEM As Integer = -34

    Private Const OP_NOT_SUPPORTED As Integer = -35

    Private Const SAVING_APP As Integer = -36

    Private Const RESTORE_FILE As Integer = -37

    Private Const BACKUP_FILE As Integer = -38

    Private Const INVALID_PASSWORD As Integer = -39

    ''' <summary>
    ''' Holds at most one operation at a time; every Ack, Nak and exception path sets it back to
    ''' Idle.
    ''' </summary>
    Private m_state As CtrlState

    ''' <summary>
    ''' When True, ReceiveCallback skips everything, including arming the next receive, so the
    ''' listening loop ends.
    ''' </summary>
    Private isclosing As Boolean 'indicate if socket is closing

    ''' <summary>
    ''' Chooses whether a finished crash is reported with SystemCrashedWithLog or with
    ''' SystemCrashed.
    ''' </summary>
    Private m_sendLog As Boolean

    ''' <summary>
    ''' "SYSTEM ERROR!" datagrams are parsed only while this is True.
    ''' </summary>
    Private capturing As Boolean

    ''' <summary>
    ''' Index into m_systems of the system under diagnostics; it is read only while m_state is
    ''' SettingDiag.
    ''' </summary>
    Private m_sysDiag As Integer

    ''' <summary>
    ''' Index of the system the last CONFIG command was sent for, so that the reply or the timeout
    ''' can name it.
    ''' </summary>
    Private m_sysEditing As Integer

    Private m_diagMode As DiagMode

    ''' <summary>
    ''' checkState maps every value except Idle to its own busy code.
    ''' </summary>
    Enum CtrlState
        Idle
        Browsing
        Editing
        SettingDiag
        LoadingFirm
        RestoringSystem
        BackingUpSystem
        SavingApp
    End Enum

    Private Enum DiagMode
        Hard
        Soft
    End Enum


    ''' <summary>
    ''' Stops all timers before binding. If the socket is already bound, for example after a second
    ''' call, Bind throws and the failure goes only to ErrorMsg and the console.
    ''' </summary>
    Public Sub connect()
        tmrBrowse.Enabled = False
        tmrConfig.Enabled = False
        tmrCrash.Enabled = False
        tmrDiagPeriod.Enabled = False

        ' The Broadcast option is required before SendTo can target IPAddress.Broadcast.
        sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
        'bind the socket to any or all address and port 5000
        Try
            ' Port 5000 is both the local port and the destination port, so devices are expected
            ' to reply to 5000.
            sock.Bind(New IPEndPoint(IPAddress.Any, iPort))
            RaiseEvent ErrorMsg("Bound to socket with any address, port 5000")

            ' Starts the receive loop; replies are seen only after this point.
            Receive(sock)
        Catch ex As Exception
            RaiseEvent ErrorMsg("Winsock error: " & ex.ToString)
            Console.WriteLine("Winsock error: " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Completes in two steps. It broadcasts DISCOVER now, ReceiveCallback collects announces into
    ''' m_systems, and tmrBrowse_Tick reports them two seconds later. If the send fails, the state
    ''' returns to Idle and the exception is passed to the caller.
    ''' </summary>
    Public Sub browse()
        Dim Encoder As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim data As String = "OBVODEX DISCOVER" & vbLf
        Dim byteData() As Byte
        byteData = Encoder.GetBytes(data)
        Try
            Dim result As Integer = checkState()
            If result = 0 Then
                m_state = CtrlState.Browsing
            Else
                ' For example, calling browse again inside the 2-second window raises
                ' BrowseNak(-25), ALREADY_BROWSING.
                RaiseEvent BrowseNak(result)
                Exit Sub
            End If
            Dim epLocal As New IPEndPoint(broadcastAddress, iPort)

            'clear array
            Array.Clear(Me.m_systems, 0, UBound(m_systems) + 1)
            ' Resetting the count makes findSystem treat every announce as new, and it also
            ' forgets systems that were added by the crash path.
            Me.m_NumSys = 0

            'send browse
            sock.SendTo(byteData, epLocal)
            RaiseEvent ErrorMsg("Sent browse command through open socket to broadcast address, port 5000")

            ' One-shot: the tick handler turns the timer off again.
            tmrBrowse.Interval = 2000
            tmrBrowse.Enabled = True
        Catch ex As Exception
            m_state = CtrlState.Idle
            Throw ex
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Does not go through checkState, so capturing can run alongside any other operation.
    ''' </summary>
    Public Sub StartCapturing(ByVal sendLog As Boolean)
        m_sendLog = sendLog
        capturing = True
        tmrCrash.Interval = 250
        tmrCrash.Enabled = True
    End Sub

    Public Sub StopCapturing()
        capturing = False
        tmrCrash.Enabled = False
    End Sub

    ''' <summary>
    ''' Works only for a MAC found by an earlier browse. The first STAY is sent on the first tick,
    ''' 500 ms later. Diagnostics end when ReceiveCallback sees an announce from that MAC, or when
    ''' the caller calls StopHardDiagnostics.
    ''' </summary>
    Public Sub HardDiagnostics(ByVal MACAddress As String)
        Dim checkResult As Integer = checkState()
        If checkResult = 0 Then
            m_state = CtrlState.SettingDiag
        Else
            RaiseEvent DiagnosticsNak(MACAddress, checkResult)
            Exit Sub
        End If
        m_sysDiag = findSystem(MACAddress)
        ' -2 is findSystem's "not found" value.
        If m_sysDiag <> -2 Then
            m_diagMode = DiagMode.Hard
            tmrDiagPeriod.Interval = 500
            tmrDiagPeriod.Enabled = True
        Else
            m_state = CtrlState.Idle
            RaiseEvent DiagnosticsNak(MACAddress, INVALID_MAC)
        End If
    End Sub

    ''' <summary>
    ''' Stops the STAY loop and reports DIAGNOSTICS_TIMEOUT. It raises VB error 40020 if hard
    ''' diagnostics are not in progress.
    ''' </summary>
    Public Sub StopHardDiagnostics()
        tmrDiagPeriod.Enabled = False
        If m_state = CtrlState.SettingDiag And m_diagMode = DiagMode.Hard Then
            Dim macAdd As String = m_systems(m_sysDiag).m_strMAC
            m_state = CtrlState.Idle
            RaiseEvent DiagnosticsNak(macAdd, DIAGNOSTICS_TIMEOUT)
        Else
            Err.Raise(40020, "OBVODEXManager", "Invalid operation at current state. Not in diagnostics process")
        End If
    End Sub

    ''' <summary>
    ''' The CONFIG command is broadcast rather than sent to the device's IP, so the target is
    ''' identified only by its MAC line. The reply or the error is handled in ReceiveCallback, and
    ''' the timeout in tmrConfig_Tick.
    ''' </summary>
    Public Sub EditSystem(ByVal SysMACAddress As String, ByVal SysName As String, _
                                    ByVal SysIPAddress As String, ByVal SysMask As String)
        Dim checkResult As Integer = checkState()
        If checkResult = 0 Then
            m_state = CtrlState.Editing
        Else
            RaiseEvent EditSysNak(SysMACAddress, checkResult)
            Exit Sub
        End If

        Dim result As Integer = findSystem(SysMACAddress)
        Try
            ' A MAC not found by the last browse gives -2 and ends in INVALID_MAC without sending
            ' anything.
            If (result <> Me.m_NumSys) And (result <> -2) Then
                'let's assemble the string
                Dim strSysList As String = "OBVODEX CONFIG" & vbNewLine
                strSysList = strSysList & "MAC:" & SysMACAddress & vbLf
                strSysList = strSysList & "IP:" & SysIPAddress & vbLf
                strSysList = strSysList & "Mask:" & SysMask & vbLf
                strSysList = strSysList & "Name:" & SysName & vbLf
                Dim Encoder As System.Text.Encoding = System.Text.Encoding.ASCII
                Dim byteData() As Byte
                byteData = Encoder.GetBytes(strSysList)


                Dim epLocal As New IPEndPoint(broadcastAddress, iPort)
                sock.SendTo(byteData, epLocal)
                'so that we can respond once the reply comes in
                Me.m_sysEditing = result

                ' The timer is started only after a successful send; a failed send goes to the
                ' Catch below instead.
                tmrConfig.Interval = 3000
                tmrConfig.Enabled = True
                RaiseEvent ErrorMsg("Sent edit command")
            Else
                m_state = CtrlState.Idle
                RaiseEvent EditSysNak(SysMACAddress, INVALID_MAC)
            End If

        Catch ex As Exception
            m_state = CtrlState.Idle
            Throw ex
        End Try
    End Sub


    'receive message, after starting receive.beginreceivefrom
    'this function will be called
    Private Sub Receive(ByVal client As Socket)
        ' Each call creates a new StateObject. A failure here is written only to the console, and
        ' no callback is then pending until Receive is called again.
        Try
            ' Create a receive state object
            Dim recv_state As New StateObject
            ' assign client socket(sock) to state work socket
            recv_state.workSocket = client

            'Receive data
            client.BeginReceiveFrom(recv_state.buffer, 0, recv_state.BufferSize, SocketFlags.None, New IPEndPoint(IPAddress.Any, iPort), AddressOf ReceiveCallback, recv_state)
            ' The receive has only been started; data arrives later in ReceiveCallback.
            RaiseEvent ErrorMsg("Started beginReceive")

        Catch ex As Exception
            Console.WriteLine("EXCEPTION: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Every path that handles data must call BeginReceiveFrom again, or listening stops. After an
    ''' exception caught below, Receive arms it again.
    ''' Events raised here come from the socket callback thread, not the form's thread.
    ''' </summary>
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Try
            If isclosing = False Then 'if socket not closing(declared on above)
                Dim i_received As Integer
                Dim recv_state As StateObject = ar.AsyncState
                Dim handler As System.Net.Sockets.Socket = recv_state.workSocket
                ' Completes the pending receive; i_received is the number of bytes placed in
                ' recv_state.buffer.
                i_received = handler.EndReceiveFrom(ar, New IPEndPoint(IPAddress.Any, iPort))
                Dim Ack As Boolean

                ' A zero-byte result is not parsed, and the re-arm below this block still runs.
                If i_received > 0 Then
                    'convert data from bytes to string
                    Dim tempStr As String = Encoding.ASCII.GetString(recv_state.buffer, 0, i_received)
                    ' sb is filled and then emptied at once, so each datagram is parsed on its own
                    ' and is left in the shared strdata field.
                    recv_state.sb.Append(tempStr)

                    If recv_state.sb.Length > 0 Then
                        'put current string being read in a global string variable
                        strdata = recv_state.sb.ToString
                        recv_state.sb.Remove(0, recv_state.sb.Length)
                    End If

                    ' InStr returns a position and True is -1, so the bitwise And works as a test.
                    ' A match at position 5 with capturing True gives 5 And -1 = 5, which is
                    ' non-zero; with capturing False it gives 5 And 0 = 0.
                    If InStr(strdata, "SYSTEM ERROR!") And capturing Then
                        'Parse message and get info
                        'VbCrLf at the end, this would be a better way to evaluate it in longer strings
                        If InStrRev(strdata, vbCrLf) < Len(strdata) - 3 Then
                            Ack = False
                        Else
                            Ack = True
                        End If
                        ' Each CR LF-separated piece is examined as one crash record.
                        Dim systemData() As String = Split(strdata, vbCrLf)
                        'this could be improved but it's our way out for now
                        Dim definiteText As String = vbLf & "00000000" & vbLf

                        Dim i As Integer
                        If Not Ack Then
                            ' With no CR LF, Split yields a single element (UBound 0), so nothing
                            ' is parsed. That text is not kept in sb, and the next datagram is
                            ' parsed alone.
                            If UBound(systemData) > 0 Then
                                ReDim Preserve systemData(UBound(systemData) - 1)
                            Else
                                'keep waiting for incoming data
                                handler.BeginReceiveFrom(recv_state.buffer, 0, recv_state.BufferSize, SocketFlags.None, New IPEndPoint(IPAddress.Any, iPort), AddressOf ReceiveCallback, recv_state)
                                Exit Sub
                            End If
                        End If
                        For i = 0 To UBound(systemData)
                            'Error extra information might or might not contain the system error information (might be incomplete)
                            If (InStr(systemData(i), "SYSTEM ERROR!") And Me.m_state <> CtrlState.Browsing) Then
                                Dim macIndex As Integer = InStr(systemData(i), "MAC:")
                                If macIndex <> 0 Then
                                    'get mac info
                                    Dim sysmacvalue As String = Mid(systemData(i), macIndex + 5, 17)
                                    Dim index As Integer

                                    index = findSystem(sysmacvalue)
                                    If index <> -2 Then
                                        If InStr(systemData(i), definiteText) Then
                                            ' Packet 0 starts a new log, replacing any old text,
                                            ' and timestamps it for tmrCrash.
                                            If m_systems(index).m_nextPack = 0 Then
                                                m_systems(index).m_crashLog = systemData(i)
                                                m_systems(index).m_initTime = Date.Now.Ticks
                                                m_systems(index).m_nextPack = 1
                                            Else
                                                ' A second zero packet closes the log. The log is
                                                ' sent only if m_sendLog is set and the log is
                                                ' non-empty; it is not cleared here, and the next
                                                ' opening packet overwrites it.
                                                m_systems(index).m_initTime = 0
                                                m_systems(index).m_nextPack = 0
                                                If m_sendLog And m_systems(index).m_crashLog <> "" Then
                                                    RaiseEvent SystemCrashedWithLog(Me.m_systems(index).m_strMAC, index, Me.m_systems(index).m_crashLog)
                                                Else
                                                    RaiseEvent SystemCrashed(Me.m_systems(index).m_strMAC, index)
                                                End If

                                            End If
                                        Else
                                            ' Builds the expected marker for the next packet. With
                                            ' nextPack 3 the loop runs m = 0 to 6 and adds seven
                                            ' zeros, giving LF "00000003" LF; with nextPack 12 it
                                            ' adds six zeros, giving LF "00000012" LF.
                                            Dim textbase As String = vbLf
                                            Dim m As Integer
                                            For m = 0 To 7 - Len(CStr(m_systems(index).m_nextPack))
                                                textbase = textbase & "0"
                                            Next
                                            textbase = textbase & m_systems(index).m_nextPack & vbLf
                                            ' Records that are not exactly the next number, such
                                            ' as repeats or out-of-order packets, are ignored.
                                            If InStr(systemData(i), textbase) = 0 Then
                                            Else
                                                ' Inserts LF CR before each "SYSTEM ERROR!" in the
                                                ' appended text, matching without regard to case,
                                                ' and then expects the following packet number.
                                                m_systems(index).m_crashLog = m_systems(index).m_crashLog & Replace(systemData(i), "SYSTEM ERROR!", vbLf & vbCr & "SYSTEM ERROR!", 1, -1, CompareMethod.Text)
                                                m_systems(index).m_nextPack += 1
                                            End If
                                        End If
                                        ' Marking the system Crashing is what lets tmrCrash_Tick
                                        ' find it.
                                        Me.m_systems(index).m_SISStatus = SIS.SISStatusConst.Crashing
                                    Else 'system was not in list
                                        'enlarge array
                                        Dim temp As Integer
                                        ' For an unknown MAC, a new entry is built from the crash
                                        ' text itself, with fromError True so that setData skips
                                        ' the extra space, and SystemCrashed is raised at once
                                        ' without a log.
                                        ensureCapacity(Me.m_NumSys)
                                        Me.setData(systemData(i), Me.m_NumSys, True)
                                        Me.m_systems(Me.m_NumSys).m_SISStatus = SIS.SISStatusConst.Crashing
                                        temp = Me.m_NumSys
                                        Me.m_NumSys = Me.m_NumSys + 1
                                        ' When the new count reaches the upper bound the array
                                        ' doubles, for example a count of 5 with bound 5 gives
                                        ' bound 10.
                                        If Me.m_NumSys = UBound(m_systems) Then
                                            ReDim Preserve m_systems(2 * m_NumSys)
                                        End If

                                        RaiseEvent SystemCrashed(sysmacvalue, temp)
                                    End If
                                End If
                            End If
                        Next
                    End If
                    'CHECK FOR SPECIAL INSTRUCTIONS

                    'as a normal system responding to browse
                    If (InStr(strdata, "OBVODEX ANNOUNCE") And Me.m_state = CtrlState.Browsing) Then
                        Dim index As Integer
                        Dim strMAC As String
                        ' Announces have no space after "MAC:", so the MAC starts right after the
                        ' colon.
                        strMAC = Mid(strdata, InStr(strdata, "MAC:") + 4, 17)
                        index = findSystem(strMAC)
                        ' A repeated announce from an already-listed MAC is ignored for the rest
                        ' of the browse.
                        If index = -2 Then 'system was not in list

                            'enlarge array
                            ensureCapacity(Me.m_NumSys)

                            setData(strdata, Me.m_NumSys, False)
                            ' Fills blank serial and access fields so that the listed entry never
                            ' has them empty.
                            checkOlderSystems(m_NumSys)
                            Me.m_NumSys = Me.m_NumSys + 1
                            RaiseEvent ErrorMsg("Received announce from camera")
                        End If
                    End If

                    ' An announce from the diagnosed MAC ends diagnostics either way. A
                    ' "Status:DIAGNOSTICS" announce refreshes the entry and acks; any other status
                    ' gives UNKNOWN_ERROR. Announces from other MACs leave it waiting.
                    If (InStr(strdata, "OBVODEX ANNOUNCE") And Me.m_state = CtrlState.SettingDiag) Then
                        'diagnostics:
                        If checkCorrectSystem(strdata, m_systems(Me.m_sysDiag).m_strMAC) Then
                            'disable timer for diagnostics
                            tmrBrowse.Enabled = False
                            tmrDiagPeriod.Enabled = False
                            Dim macAdd As String = Me.m_systems(Me.m_sysDiag).m_strMAC
                            If InStr(strdata, "Status:DIAGNOSTICS") <> 0 Then
                                setData(Me.strdata, Me.m_sysDiag, False)
                                checkOlderSystems(Me.m_sysDiag)
                                m_state = CtrlState.Idle
                                RaiseEvent DiagnosticsAck(macAdd)
                            Else
                                m_state = CtrlState.Idle
                                RaiseEvent DiagnosticsNak(macAdd, UNKNOWN_ERROR)
                            End If
                        End If
                    End If


                    ' Any datagram received while editing is logged. Only an "OBVODEX REPLY" or
                    ' "OBVODEX ERROR" ends the edit; anything else leaves tmrConfig to time it
                    ' out.
                    If Me.m_state = CtrlState.Editing Then
                        RaiseEvent ErrorMsg("Handling response from editing. ")
                        If InStr(strdata, "OBVODEX REPLY") Then
                            RaiseEvent ErrorMsg("Received reply")
                            Me.tmrConfig.Enabled = False
                            ' The reply text replaces the stored entry, so the new IP, Mask and
                            ' Name take effect in m_systems.
                            setData(Me.strdata, Me.m_sysEditing, False)
                            checkOlderSystems(Me.m_sysEditing)
                            Dim mac As String = m_systems(Me.m_sysEditing).m_strMAC
                            m_state = CtrlState.Idle
                            RaiseEvent EditSysAck(mac)
                        ElseIf InStr(strdata, "OBVODEX ERROR") Then
                            RaiseEvent ErrorMsg("Received error")
                            Me.tmrConfig.Enabled = False
                            Dim VeryTemp As String
                            Dim Temp As String
                            Dim errorCode As Integer
                            Dim sysMacIP As String

                            ' Takes the single character after "Error:", so "Error:1" gives "1",
                            ' which the Select below maps to IP_EXISTS.
                            VeryTemp = Mid(strdata, InStr(strdata, "Error:") + 6, 1)
                            Temp = Left(VeryTemp, InStr(strdata, vbLf))

                            Select Case Temp 'error type, let's see what to do with the rest
                                Case 0 'cannot write to flash
                                    errorCode = ERR_FLASH
                                Case 1 'the selected IP in the reply already existed in another MAC, only let's ignore it
                                    errorCode = IP_EXISTS
                                Case 2 'the system is password protected, so should change the access state of the system on the temporary list
                                    errorCode = PASSWORD_REQUIRED
                                Case Else
                                    errorCode = UNKNOWN_ERROR
                            End Select
                            ' Takes 17 characters after the first colon in the datagram, which
                            ' assumes the MAC line is the first key:value line.
                            sysMacIP = Mid(strdata, InStr(strdata, ":") + 1, 17)
                            m_state = CtrlState.Idle
                            RaiseEvent EditSysNak(sysMacIP, errorCode)
                        End If
                    End If
                End If
                'keep waiting for incoming data
                handler.BeginReceiveFrom(recv_state.buffer, 0, recv_state.BufferSize, SocketFlags.None, New IPEndPoint(IPAddress.Any, iPort), AddressOf ReceiveCallback, recv_state)
            End If
        Catch ex As Exception
            ' Any parse or socket failure is logged, and a fresh receive is armed with a new
            ' StateObject so that listening continues; m_state is left unchanged.
            Console.WriteLine("EXCEPTION: " & ex.ToString)
            Receive(sock)
            Return
        End Try
    End Sub


    ''' <summary>
    ''' Compares exactly the 17 characters after the first "MAC:", with no space skipped, against
    ''' the stored MAC.
    ''' </summary>
    Private Function checkCorrectSystem(ByVal data As String, ByVal mac As String) As Boolean
        Dim result As Integer
        result = InStr(data, "MAC:")
        If result > 0 Then
            If Mid(data, result + 4, 17) = mac Then
                checkCorrectSystem = True
            Else
                checkCorrectSystem = False
            End If
        Else
            checkCorrectSystem = False
        End If
    End Function

    ''' <summary>
    ''' Linear search of the filled part of m_systems; returns the first matching index, or -2 if
    ''' the MAC is absent or the list is empty.
    ''' </summary>
    Private Function findSystem(ByVal mac As String) As Integer
        Dim i As Integer
        For i = 0 To Me.m_NumSys - 1
            If Me.m_systems(i).m_strMAC = mac Then
                findSystem = i
                Exit Function
            End If
        Next
        findSystem = -2
    End Function

    ''' <summary>
    ''' Grows the array once index reaches its upper bound, leaving at least one free slot. For
    ''' example, index 5 with bound 5 gives bound 11.
    ''' </summary>
    Private Sub ensureCapacity(ByVal index As Integer)
        If index >= UBound(m_systems) Then
            ReDim Preserve m_systems(2 * index + 1)
        End If
    End Sub

    Private Sub setData(ByVal data As String, ByVal sysIndex As Integer, ByVal fromError As Boolean)
        m_systems(sysIndex) = New SIS 'clear contents of the current list item
        Dim test_str As String 'test_str to store each of the returns
        While Len(data) > 3
            Dim Temp As Integer = InStr(data, vbLf)
            If Temp > 0 Then
                test_str = Left(data, Temp - 1)
                data = Mid(data, Temp + 1)
            Else
                test_str = data
                data = ""
            End If
            Temp = InStr(test_str, ":")
            Dim mini As Integer
            'If we are reading from an error we added a space to the ":"
            If fromError Then
                mini = 2
            Else
                mini = 1
            End If
            If Temp > 0 Then
                assignValue(sysIndex, Left(test_str, Temp - 1), Mid(test_str, Temp + mini))
            End If
        End While

    End Sub

    ''' <summary>
    ''' Keys not listed here are ignored. A non-numeric Capabilities value makes CInt throw, which
    ''' ends up in ReceiveCallback's Catch.
    ''' </summary>
    Private Sub assignValue(ByVal index As Integer, ByVal param As String, ByVal value As String)
        Select Case param
            Case "MAC"
                m_systems(index).m_strMAC = value
            Case "Serial"
                m_systems(index).m_strSerNumber = value
            Case "Name"
                m_systems(index).m_strName = value
            Case "IP"
                m_systems(index).m_strIP = value
            Case "Mask"
                m_systems(index).m_strMask = value
            Case "Type"
                m_systems(index).m_strType = value
            Case "Application"
                m_systems(index).m_strApplication = value
            Case "Hardware"
                m_systems(index).m_strHardware = value
            Case "Access Required"
                m_systems(index).m_strAccess = value
            Case "Capabilities"
                m_systems(index).m_Capabilities = CInt(value)
            Case "Status"
                ' Any Status other than exactly "DIAGNOSTICS" counts as Normal.
                If value = "DIAGNOSTICS" Then
                    m_systems(index).m_SISStatus = SIS.SISStatusConst.Diagnostics
                Else
                    m_systems(index).m_SISStatus = SIS.SISStatusConst.Normal
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Replaces empty serial and access values with "Unspecified" and "u".
    ''' </summary>
    Private Sub checkOlderSystems(ByVal index As Integer)
        If Me.m_systems(index).m_strSerNumber = "" Then Me.m_systems(index).m_strSerNumber = "Unspecified"
        If Me.m_systems(index).m_strAccess = "" Then Me.m_systems(index).m_strAccess = "u"
    End Sub

    ''' <summary>
    ''' One-shot. BrowseAck is raised only if the state is still Browsing, so a browse that has
    ''' already ended reports nothing.
    ''' </summary>
    Private Sub tmrBrowse_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrBrowse.Tick
        tmrBrowse.Enabled = False
        If Me.m_state = CtrlState.Browsing Then
            m_state = CtrlState.Idle
            RaiseEvent ErrorMsg("Timer expired")
            RaiseEvent BrowseAck(Me.m_NumSys, Me.m_systems)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 only for Idle; every other state gives its negative busy code.
    ''' </summary>
    Private Function checkState() As Integer
        Select Case m_state
            Case CtrlState.Idle
                checkState = 0
            Case CtrlState.Browsing
                checkState = ALREADY_BROWSING
            Case CtrlState.Editing
                checkState = IN_EDIT_PROCESS
            Case CtrlState.LoadingFirm
                checkState = LOADING_FIRMWARE
            Case CtrlState.SavingApp
                checkState = SAVING_APP
            Case CtrlState.SettingDiag
                checkState = SETTING_DIAGNOSTICS
            Case CtrlState.BackingUpSystem
                checkState = BACKUP_FILE
            Case CtrlState.RestoringSystem
                checkState = RESTORE_FILE
        End Select
    End Function


    ''' <summary>
    ''' Flushes crash logs whose closing zero packet did not arrive. TicksPerSecond is 10,000,000,
    ''' so a log started at tick T is reported on the first 250 ms poll after T + 10,000,000. The
    ''' fields are then reset so that the next packet 0 starts a new log.
    ''' </summary>
    Private Sub tmrCrash_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrCrash.Tick
        Dim i As Integer
        For i = 0 To Me.m_NumSys - 1
            If Me.m_systems(i).m_SISStatus = SIS.SISStatusConst.Crashing Then
                ' An m_initTime of 0 means no log is pending.
                If Me.m_systems(i).m_initTime <> 0 And (Date.Now.Ticks - Me.m_systems(i).m_initTime > TimeSpan.TicksPerSecond) Then
                    'OK the system should have been crashing by now, or at least it has been for more than a second and should get to "crashed status, so output it"
                    If m_sendLog Then
                        RaiseEvent SystemCrashedWithLog(Me.m_systems(i).m_strMAC, i, Me.m_systems(i).m_crashLog)
                    Else
                        RaiseEvent SystemCrashed(Me.m_systems(i).m_strMAC, i)
                    End If
                    'reset values
                    m_systems(i).m_crashLog = ""
                    m_systems(i).m_initTime = 0
                    m_systems(i).m_nextPack = 0
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Sends "OBVODEX STAY" plus the MAC line on each 500 ms tick while hard diagnostics are
    ''' running. If the send fails, the loop stops, the state returns to Idle and the exception is
    ''' thrown from the tick handler without a Nak.
    ''' </summary>
    Private Sub tmrDiagPeriod_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDiagPeriod.Tick
        Dim Encoder As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim data As String
        Dim byteData() As Byte
        'send
        Try
            If Me.m_state = CtrlState.SettingDiag And m_diagMode = DiagMode.Hard Then
                data = "OBVODEX STAY" & vbLf & "MAC:" & Me.m_systems(Me.m_sysDiag).m_strMAC & vbLf
                byteData = Encoder.GetBytes(data)
                Dim epLocal As New IPEndPoint(broadcastAddress, iPort)

                sock.SendTo(byteData, epLocal)
                tmrDiagPeriod.Enabled = True
            End If
        Catch ex As Exception
            tmrDiagPeriod.Enabled = False
            m_state = CtrlState.Idle
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' One-shot edit timeout. It raises EditSysNak with RESPONSE_TIMEOUT only if no reply has
    ''' already moved the state back to Idle.
    ''' </summary>
    Private Sub tmrConfig_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrConfig.Tick
        RaiseEvent ErrorMsg("Entered config timer. Response timeout.")
        ' Reads m_systems at m_sysEditing before the state check, so it depends on that index
        ' still being valid.
        RaiseEvent ErrorMsg("SysEditing = " & CStr(Me.m_sysEditing) & "MAC Add " & Me.m_systems(Me.m_sysEditing).m_strMAC)
        Me.tmrConfig.Enabled = False
        If Me.m_state = CtrlState.Editing Then
            Dim macAddress As String = Me.m_systems(m_sysEditing).m_strMAC
            m_state = CtrlState.Idle
            RaiseEvent EditSysNak(macAddress, RESPONSE_TIMEOUT)
        End If
    End Sub
End Class
