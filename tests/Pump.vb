Imports System.Threading

Public Module Pump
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
