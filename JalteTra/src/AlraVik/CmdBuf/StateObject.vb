Imports System.Net.Sockets
Imports System.Text

Namespace Global.AlraVik.CmdBuf
''' <summary>
''' One instance per connection, carrying socket, buffer and received text between async reads.
''' </summary>
Public Class StateObject
    ' Client socket.
    Public workSocket As Socket = Nothing
    ' Size of receive buffer.
    Public BufferSize As Integer = 409600
    ' Receive buffer.
    Public buffer(409600) As Byte
    ' Received data string.
    Public sb As StringBuilder = New StringBuilder
End Class 'StateObject
End Namespace
