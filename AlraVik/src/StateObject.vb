Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' buffer holds BufferSize plus one bytes, because VB array bounds give the upper index.
''' </summary>
Public Class StateObject
	' Client  socket.
		Public workSocket As Socket = Nothing
		' Size of receive buffer.
		Public BufferSize As Integer = 409600
		' Receive buffer.
		Public buffer(409600) As Byte
		' Received data string.
		Public sb As New StringBuilder()
End Class
