Imports System
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Per-socket receive state: the socket, its byte buffer and accumulated text.
''' </summary>
Public Class StateObject

    ' Client socket.
    Public workSocket As Socket = Nothing
    ' Size of receive buffer.
    Public BufferSize As Integer = 2048
    ' Receive buffer.
    Public buffer(2048) As Byte
    ' Received data string.
    Public sb As New StringBuilder


End Class
