''' Stand-in for the OpenNETCF library of the Windows CE device, which no registry serves. It holds
''' only the members that AlraVik's DrawImage calls: the processor of this machine, and a bitmap's
''' size with a device context for it.

Imports System.Runtime.InteropServices

Namespace Win32
    Public Class Core
        Public Enum ProcessorArchitecture As Short
            Intel = 0
            ARM = 5
        End Enum

        Public Structure SystemInfo
            Public wProcessorArchitecture As ProcessorArchitecture
        End Structure

        ''' <summary>
        ''' ARM for Arm processors, Intel for x86 and x64.
        ''' </summary>
        Public Shared Function GetSystemInfo() As SystemInfo
            Dim info As New SystemInfo
            Select Case RuntimeInformation.ProcessArchitecture
                Case Architecture.Arm, Architecture.Arm64
                    info.wProcessorArchitecture = ProcessorArchitecture.ARM
                Case Else
                    info.wProcessorArchitecture = ProcessorArchitecture.Intel
            End Select
            Return info
        End Function
    End Class
End Namespace

Namespace GDIInternals
    Public Class InMemoryBitmap
        Public hMemoryDC As IntPtr
        Public cx As Integer
        Public cy As Integer
    End Class

    Public Class BitmapHandler
        Public Shared Function GetInMemoryBitmap(ByVal bmp As Bitmap) As InMemoryBitmap
            Dim result As New InMemoryBitmap
            result.cx = bmp.Width
            result.cy = bmp.Height
            result.hMemoryDC = Graphics.FromImage(bmp).GetHdc()
            Return result
        End Function
    End Class
End Namespace
