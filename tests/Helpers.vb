Imports System.Threading
Imports AlraVik
Imports Stubs

Public Module Helpers
    ''' <summary>
    ''' Runs the message loop, as the form's would, until the condition holds or the time is up.
    ''' </summary>
    Public Function PumpUntil(ByVal condition As Func(Of Boolean), Optional ByVal milliseconds As Integer = 5000) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        While Not condition() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return condition()
    End Function

    Public Sub PumpFor(ByVal milliseconds As Integer)
        PumpUntil(Function() False, milliseconds)
    End Sub
End Module

''' <summary>
''' Counts a channel's images and keeps a copy of the last one.
''' </summary>
Public Class ImageWatcher
    Private ReadOnly channel As OBVODEXBackChannel
    Public Images As Integer
    Public LastID As Integer
    Public LastImage As Byte()

    Public Sub New(ByVal channel As OBVODEXBackChannel)
        Me.channel = channel
        AddHandler channel.OnImage, Sub(id As Integer)
                                        Images += 1
                                        LastID = id
                                        LastImage = CType(channel.GetImage24BPPByteArray().Clone(), Byte())
                                    End Sub
    End Sub

    ''' <summary>
    ''' Lets the images sent before a change pass, then waits for the next one.
    ''' </summary>
    Public Sub NextImage()
        PumpFor(500)
        Dim seen As Integer = Images
        Assert.True(PumpUntil(Function() Images > seen), "no image arrived")
    End Sub

    ''' <summary>
    ''' The stand-in's scene as the last image should hold it in the channel's size: three bytes a
    ''' pixel, blue, green, red, row by row, sampled from (x1, y1) with a step of skip + 1.
    ''' </summary>
    Public Function Scene(ByVal x1 As Integer, ByVal y1 As Integer, ByVal skip As Integer, ByVal color As Boolean) As Byte()
        Dim width As Integer = channel.ImageWidth
        Dim result(width * channel.ImageHeight * 3) As Byte
        For row As Integer = 0 To channel.ImageHeight - 1
            For col As Integer = 0 To width - 1
                For plane As Integer = 0 To 2
                    result((row * width + col) * 3 + plane) = ImageSession.Scene(x1 + col * (skip + 1), y1 + row * (skip + 1), If(color, 3 - plane, 0), LastID)
                Next
            Next
        Next
        Return result
    End Function
End Class
