''' <summary>
''' The device's GDI calls that DrawImage makes. coredll.dll exists only on Windows CE; elsewhere
''' each call throws, and DrawImage's Try catches it.
''' </summary>
Public Module DVTGDI
    ''' <summary>
    ''' A DC made here is freed with DeleteDC, not ReleaseDC, and it holds a one-pixel monochrome
    ''' bitmap until SelectObject puts another in.
    ''' </summary>
    Public Declare Function CreateCompatibleDC Lib "coredll.dll" (ByVal hdc As IntPtr) As IntPtr
    ''' <summary>
    ''' Each DC from GetDC goes back through ReleaseDC with the same window handle.
    ''' </summary>
    Public Declare Function GetDC Lib "coredll.dll" (ByVal hWnd As IntPtr) As IntPtr
    Public Declare Function ReleaseDC Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Int32
    Public Declare Function GetActiveWindow Lib "coredll.dll" () As IntPtr
    Public Declare Function CreateBitmap Lib "coredll.dll" (ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal cPlanes As Int32, ByVal cBitsPerPel As Int32, ByVal lpvBits() As Byte) As IntPtr
    Public Declare Function CreateCompatibleBitmap Lib "coredll.dll" (ByVal hdc As IntPtr, ByVal nWidth As Int32, ByVal nHeight As Int32) As IntPtr
    ''' <summary>
    ''' Returns the object it replaced, which GDI expects selected back before the new object or the
    ''' DC is deleted.
    ''' </summary>
    Public Declare Function SelectObject Lib "coredll.dll" (ByVal hdc As IntPtr, ByVal hgdiobj As IntPtr) As IntPtr
    ''' <summary>
    ''' Returns False when the copy fails.
    ''' </summary>
    Public Declare Function StretchBlt Lib "coredll.dll" (ByVal hdcDest As IntPtr, ByVal nXOriginDest As Int32, ByVal nYOriginDest As Int32, ByVal nWidthDest As Int32, ByVal nHeightDest As Int32, ByVal hdcSrc As IntPtr, ByVal nXOriginScr As Int32, ByVal nYOriginScr As Int32, ByVal nWidthScr As Int32, ByVal nHeightScr As Int32, ByVal dwRop As Int32) As Boolean
    Public Declare Function DeleteObject Lib "coredll.dll" (ByVal hObject As IntPtr) As Int32
    Public Declare Function DeleteDC Lib "coredll.dll" (ByVal hdc As IntPtr) As Int32
End Module
