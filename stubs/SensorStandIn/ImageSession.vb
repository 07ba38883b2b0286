Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' One connection to a sensor's image channel. It acts on the command frames it reads and, while
''' started, sends an image about every 200 ms, made for the window, skips and colour mode in force.
''' </summary>
Public Class ImageSession
    Public Const CCDWidth As Integer = 640
    Public Const CCDHeight As Integer = 480
    Private Const DataBytes As Integer = 1024
    Private ReadOnly sensor As Sensor
    Private ReadOnly client As Socket
    Private x1 As Integer = 0
    Private y1 As Integer = 0
    Private x2 As Integer = CCDWidth - 1
    Private y2 As Integer = CCDHeight - 1
    Private skipRows As Integer = 0
    Private skipCols As Integer = 0
    Private color As Boolean
    Private started As Boolean
    Private closed As Boolean
    Private nextImage As DateTime
    Private imageNumber As Integer

    Public Sub New(ByVal sensor As Sensor, ByVal client As Socket)
        Me.sensor = sensor
        Me.client = client
    End Sub

    Public Sub Start()
        SensorStandIn.RunInBackground(AddressOf ReadCommands)
        SensorStandIn.RunInBackground(AddressOf SendImages)
    End Sub

    Public Sub Close()
        SyncLock Me
            closed = True
        End SyncLock
        client.Close()
    End Sub

    ''' <summary>
    ''' The scene the sensor sees at pixel (x, y) of its CCD: a gradient, another one for each plane
    ''' (0 grey, 1 red, 2 green, 3 blue), and a bright 64-pixel block that moves 16 pixels to the
    ''' right with each image.
    ''' </summary>
    Public Shared Function Scene(ByVal x As Integer, ByVal y As Integer, ByVal plane As Integer, ByVal imageNumber As Integer) As Byte
        Dim blockX As Integer = (imageNumber * 16) Mod (CCDWidth - 64)
        If x >= blockX AndAlso x < blockX + 64 AndAlso y >= 208 AndAlso y < 272 Then Return CByte(255 - 40 * plane)
        Return CByte((x \ 3 + y * (plane + 1) \ 2 + 50 * plane) And &HFF)
    End Function

    ''' <summary>
    ''' Reads frames as the cmd_* builders write them: 0xAA, a 16-bit big-endian length, then that
    ''' many bytes, the last of which is CR. Bytes before 0xAA are dropped.
    ''' </summary>
    Private Sub ReadCommands()
        Dim pending As New List(Of Byte)
        Dim buffer(4095) As Byte
        Try
            Do
                Dim count As Integer = client.Receive(buffer)
                If count = 0 Then Exit Do
                pending.AddRange(buffer.Take(count))
                Do
                    Dim start As Integer = pending.IndexOf(CByte(&HAA))
                    If start < 0 Then
                        pending.Clear()
                        Exit Do
                    End If
                    pending.RemoveRange(0, start)
                    If pending.Count < 3 Then Exit Do
                    Dim length As Integer = pending(1) * 256 + pending(2)
                    If pending.Count < length + 3 Then Exit Do
                    Act(pending.GetRange(3, length - 1).ToArray())
                    pending.RemoveRange(0, length + 3)
                Loop
            Loop
        Catch ex As Exception
            ' The connection was closed.
        End Try
        Close()
    End Sub

    ''' <summary>
    ''' Acts on BAI (window X1, Y1, X2, Y2, skip rows, skip columns), Bt (0 grayscale, 1 colour), B+
    ''' and B-. The others are only remembered. A window outside the CCD is not taken.
    ''' </summary>
    Private Sub Act(ByVal payload As Byte())
        Dim nameLength As Integer = 0
        While nameLength < payload.Length AndAlso payload(nameLength) > 32 AndAlso payload(nameLength) < 127
            nameLength += 1
        End While
        Dim command As String = Encoding.ASCII.GetString(payload, 0, nameLength)
        SyncLock Me
            Select Case command
                Case "BAI"
                    Dim window(3) As Integer
                    For i As Integer = 0 To 3
                        window(i) = payload(3 + 2 * i) * 256 + payload(4 + 2 * i)
                    Next
                    If window(0) <= window(2) AndAlso window(1) <= window(3) AndAlso _
                       window(2) <= CCDWidth AndAlso window(3) <= CCDHeight Then
                        x1 = window(0)
                        y1 = window(1)
                        x2 = window(2)
                        y2 = window(3)
                    End If
                    skipRows = payload(11)
                    skipCols = payload(12)
                    command = String.Format("BAI {0},{1},{2},{3} skip {4},{5}", x1, y1, x2, y2, skipRows, skipCols)
                Case "Bt"
                    color = payload(2) = 1
                    command = "Bt " & payload(2)
                Case "B+"
                    started = True
                    nextImage = DateTime.Now.AddMilliseconds(200)
                Case "B-"
                    started = False
            End Select
        End SyncLock
        sensor.Remember(command)
    End Sub

    Private Sub SendImages()
        Try
            Do
                Thread.Sleep(10)
                Dim image As Byte() = Nothing
                SyncLock Me
                    If closed Then Exit Do
                    If started AndAlso DateTime.Now >= nextImage Then
                        nextImage = DateTime.Now.AddMilliseconds(200)
                        imageNumber += 1
                        image = MakeImage()
                    End If
                End SyncLock
                If image IsNot Nothing Then client.Send(image)
            Loop
        Catch ex As Exception
            ' The connection was closed.
        End Try
        Close()
    End Sub

    ''' <summary>
    ''' A packet header, then for each plane (format 0 in grayscale; 1, 2 and 3, red, green and blue,
    ''' in colour) an image header, data packets and an end-image packet, then the image end. Rows
    ''' and columns are sampled from Y1 and X1 with a step of skip + 1.
    ''' </summary>
    Private Function MakeImage() As Byte()
        Dim rows As Integer = Math.Max(0, (y2 - y1 + 1) \ (skipRows + 1))
        Dim cols As Integer = Math.Max(0, (x2 - x1 + 1) \ (skipCols + 1))
        Dim image As New IO.MemoryStream
        Dim header As Byte() = NewPacket(0, 13)
        Put(header, 7, Environment.TickCount, 4)
        image.Write(header, 0, header.Length)
        For Each format As Integer In If(color, New Integer() {1, 2, 3}, New Integer() {0})
            Dim imageHeader As Byte() = NewPacket(16, 42)
            For i As Integer = 0 To 1
                ' The window at offset 7, and the acquisition window at 24.
                Put(imageHeader, 7 + 17 * i, x1, 2)
                Put(imageHeader, 9 + 17 * i, y1, 2)
                Put(imageHeader, 11 + 17 * i, x2, 2)
                Put(imageHeader, 13 + 17 * i, y2, 2)
            Next
            Put(imageHeader, 16, format, 2)
            Put(imageHeader, 18, format, 2)
            Put(imageHeader, 38, CCDWidth, 2)
            Put(imageHeader, 40, CCDHeight, 2)
            image.Write(imageHeader, 0, imageHeader.Length)
            Dim samples(rows * cols - 1) As Byte
            For row As Integer = 0 To rows - 1
                For col As Integer = 0 To cols - 1
                    samples(row * cols + col) = Scene(x1 + col * (skipCols + 1), y1 + row * (skipRows + 1), format, imageNumber)
                Next
            Next
            For offset As Integer = 0 To samples.Length - 1 Step DataBytes
                Dim count As Integer = Math.Min(DataBytes, samples.Length - offset)
                Dim data As Byte() = NewPacket(18, 7 + count)
                Array.Copy(samples, offset, data, 8, count)
                image.Write(data, 0, data.Length)
            Next
            Dim endImage As Byte() = NewPacket(17, 7)
            image.Write(endImage, 0, endImage.Length)
        Next
        Dim imageEnd As Byte() = NewPacket(21, 7)
        image.Write(imageEnd, 0, imageEnd.Length)
        Return image.ToArray()
    End Function

    ''' <summary>
    ''' A frame whose offsets count from its first length byte, as ProcessPacket's handlers read
    ''' them: the length at 0, the type at 2, the image ID at 3 and CR at crOffset. 0xAA stands one
    ''' byte before offset 0.
    ''' </summary>
    Private Function NewPacket(ByVal type As Byte, ByVal crOffset As Integer) As Byte()
        Dim frame(crOffset + 1) As Byte
        frame(0) = &HAA
        Put(frame, 0, crOffset - 1, 2)
        frame(3) = type
        Put(frame, 3, imageNumber, 4)
        frame(crOffset + 1) = 13
        Return frame
    End Function

    ''' <summary>
    ''' Writes value big-endian in size bytes at offset, counted as NewPacket counts it.
    ''' </summary>
    Private Shared Sub Put(ByVal frame As Byte(), ByVal offset As Integer, ByVal value As Integer, ByVal size As Integer)
        For i As Integer = 0 To size - 1
            frame(offset + 1 + i) = CByte((value >> (8 * (size - 1 - i))) And &HFF)
        Next
    End Sub
End Class
