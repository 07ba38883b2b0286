''***************
''OBVODEX SDK
''
''Description: This component was implemented to provide a easy to use OBVODEX's ethernet communication interface to
''OBVODEX Station software. For now, this component implements automatic recovery of image data in real time. Streaming data
''is asynchronous and decoupled from user application by the fact it runs in background.
''This component supports online configuration of image acquisition window (zoom-in),
''color and gray scale data acquisition.

Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlraVik.DVTGDI
Imports AlraVik.OBVODEXCmdBuf

''' <summary>
''' Keeps a TCP connection to an inspection camera, sends it binary commands that set the image
''' window, pixel skipping and color mode, and rebuilds the streamed images into a 24-bit RGB buffer
''' that is drawn into a PictureBox. Connect opens the socket and starts a 50 ms Windows Forms
''' timer. Each tick compacts the shared PacketBuffer, reads what the socket holds and calls
''' ProcessPacket, which frames messages and passes each one through GetBGLine to a handler for its
''' type byte. The image header handler sizes pRGBImageBuffer, data packets fill it through the
''' shared pCPixIndex cursor, the end-image packet rewinds that cursor, and the final end packet
''' draws the frame and raises OnImage. Commands are strings of a 0xAA marker, a length, letters and
''' arguments, closed by a carriage return; SendCommand sends them, and StartBackgroundTransfers
''' sends the full setup list over the connected socket.
''' </summary>
Public Class OBVODEXBackChannel
    Implements IDisposable

    ''' <summary>
    ''' Private structures
    ''' </summary>
    Private Structure ImageWindow
        Dim x1 As Integer
        Dim y1 As Integer
        Dim x2 As Integer
        Dim y2 As Integer
    End Structure

    ''' <summary>
    ''' Receive buffer shared by the timer and the parsers. head is the index of the first unread
    ''' byte, dataLength the count of unread bytes, tail the index where the next Receive writes,
    ''' and spaceAvailable the free room. Any code that moves head forward must lower dataLength by
    ''' the same amount, because the next tick rebuilds head and tail from dataLength alone.
    ''' </summary>
    Private Structure PacketBuffer
        Dim ByteBuffer() As Byte
        Dim head As Integer
        Dim tail As Integer
        Dim buffersize As Integer
        Dim dataLength As Integer
        Dim spaceAvailable As Integer
        Dim pBytes As IntPtr
    End Structure

    ''' <summary>
    ''' Camera-side settings. The acquisition window and sensor size fields are filled from each
    ''' image header, and IsConnected decides whether property setters also send commands.
    ''' </summary>
    Private Structure OBVODEXCamera
        Dim IPAddress As String
        Dim Port As Integer
        Dim IsConnected As Boolean
        Dim CameraType As CameraType
        Dim CameraResolution As CCDResolutionEnum
        Dim AcqWindowX1 As Integer
        Dim AcqWindowY1 As Integer
        Dim AcqWindowX2 As Integer
        Dim AcqWindowY2 As Integer
        Dim CCDWidth As Integer
        Dim CCDHeight As Integer
        Dim ImagerSize As ImagerSizeEnum
    End Structure

    ''' <summary>
    ''' State of the frame being assembled and of the requested window. Width and Height come from
    ''' image headers and size pRGBImageBuffer; SkipCols and SkipRows are the counts sent in the
    ''' window command and divide the window into the image size.
    ''' </summary>
    Private Structure DVTSIDImage
        Dim Width As Integer
        Dim Height As Integer
        Dim WindowX1 As Integer
        Dim WindowY1 As Integer
        Dim WindowX2 As Integer
        Dim WindowY2 As Integer
        Dim Resolution As IResolutionEnum
        Dim SkipCols As Integer
        Dim SkipRows As Integer
        Dim BitDepth As Integer
        Dim ColorMode As ColorMode
        Dim TransferMode As TransferModeEnum
        Dim ImageResolution As IResolutionEnum
        Dim MarkingMode As Integer
        Dim MarkImage As Integer
        Dim ImageID As Integer
        Dim ImageName As String
        Dim AcquisitionTime As Integer
        Dim InspectionProductID As Integer
    End Structure

    ''***************
    ''Declarations
    ''***************

#Region "Private Copy Flags"
    ''' <summary>
    ''' Raster-operation codes for GDI BitBlt and StretchBlt; DrawImage passes SRCCOPY so source
    ''' pixels replace the destination.
    ''' </summary>
    Friend Const DSTINVERT As Integer = &H550009
    Friend Const BLACKNESS As Integer = &H42
    Friend Const MERGECOPY As Integer = &HC000CA
    Friend Const MERGEPAINT As Integer = &HBB0226
    Friend Const NOTSRCCOPY As Integer = &H330008
    Friend Const NOTSRCERASE As Integer = &H1100A6
    Friend Const PATCOPY As Integer = &HF00021
    Friend Const PATINVERT As Integer = &H5A0049
    Friend Const PATPAINT As Integer = &HFB0A09
    Friend Const SRCAND As Integer = &H8800C6
    Friend Const SRCCOPY As Integer = &HCC0020
    Friend Const SRCERASE As Integer = &H440328
    Friend Const SRCINVERT As Integer = &H660046
    Friend Const SRCPAINT As Integer = &HEE0086
    Friend Const WHITENESS As Integer = &HFF0062
#End Region

    Public Enum ImageQPriorityEnum As Integer
        LIFO_Priority = 0
        FIFO_Priority = 1
    End Enum

    Public Enum OrientationEnum As Integer
        ZeroDegrees = 0
        NinetyDegrees = 1
        OneEightyDegrees = 2
        TwoSeventyDegrees = 3
    End Enum

    Public Enum MirrorEnum As Integer
        No = 0
        LongAxis = 1
        ShortAxis = 2
    End Enum

    Enum MarkingEnum As Integer
        Images_Only = -1
        Sensor_Marking = -2
    End Enum

    Public Enum ColorModeEnum As Integer
        obvodexGrayScale = 1
        obvodexColor = 2
    End Enum

    ''' <summary>
    ''' Each value is used directly as the skip count for both columns and rows, so every (value +
    ''' 1)th pixel is kept each way: Quarter 1 keeps every 2nd (1/4 of the pixels), Sixteenth 3
    ''' every 4th, SixtyFourth 7 every 8th.
    ''' </summary>
    Public Enum IResolutionEnum As Integer
        Full = 0
        Quarter = 1
        Sixteenth = 3
        SixtyFourth = 7
    End Enum

    Public Enum ColorPlaneEnum As Integer
        RedPlane = 1
        BluePlane = 2
        GreenPlane = 3
        Intensity = 4
        MarkingPlane = 5
    End Enum

    Public Enum CCDResolutionEnum As Integer
        CCD_640x480 = 0
        CCD_1280x1024 = 1
    End Enum

    Public Enum CCDSizeEnum As Integer
        CCD_640X480 = 0
        CCD_1280X1024 = 1
    End Enum

    Enum GraphPacketTypes As Byte
        PixelIntensityGraph = 0
        IntensityHistogramGraph = 1
        PixelGradientGraph = 2
    End Enum

    ''' <summary>
    ''' Widths in bytes of the wire integer types; signed and unsigned types of the same width share
    ''' a value.
    ''' </summary>
    Public Enum ByteSize As Byte
        UINT8 = 1
        UINT16 = 2
        UINT32 = 4
        INT16 = 2
        INT32 = 4
        INT8 = 1
        rSTRING = 0
    End Enum

    Public Enum PerformancePacketTypes As Byte
        ProductCounts = 0
        SensorCounts = 1
        SensorSpecificOutput = 2
        ' Begin Sensor Status Tags
        ProductStatus = 6
        SensorStatus = 7
        IOHistoryData = 8
        CurrentIOState = 9
    End Enum

    ''' <summary>
    ''' Type codes found in the byte right after the 16-bit length of a framed message. GetBGLine
    ''' switches on them, and only the packet header and image codes have handlers.
    ''' </summary>
    Public Enum PacketEnum As Byte
        PacketHeader = 0
        ImagePacketHeader = 16
        ImagePacketData = 18
        ImagePacketDataName = 20
        ImagePacketEndImage = 17
        ImagePacketEnd = 21
        PerformancePacketHeader = 2
        PerformancePacketData = 48
        PerformancePacketEndData = 3
        GraphPacketHeader = 32
        GraphPacketData = 34
        GraphPacketEndGraph = 33
        Unknown19 = 19
        Unknown23 = 23
        PacketEnd = 1
    End Enum

    Private Enum CameraType As Integer
        C510 = 0
        C520 = 1
        C530 = 2
        C540 = 3
        C542C = 4
        C550 = 5
        C552C = 6
        CIS = 7
        CSR = 8
        CISXS = 9
    End Enum

    Public Enum ColorMode As Byte
        GrayScale = 0
        Color = 1
    End Enum

    Public Enum ImagerSizeEnum As Byte
        p640x480 = 0
        p1280x124 = 1
    End Enum

    Public Structure MBitmap
        Dim bmType As Integer
        Dim bmWidth As Integer
        Dim bmHeight As Integer
        Dim bmWidthBytes As Integer
        Dim bmPlanes As Short
        Dim bmBitsPixel As Short
        Dim bmBits As Long
    End Structure

    Private Structure RGBQUAD
        Dim rgbBlue As Byte
        Dim rgbGreen As Byte
        Dim rgbRed As Byte
        Dim rgbReserved As Byte
    End Structure

    Private Structure BITMAPINFOHEADER
        Dim biSize As Long
        Dim biWidth As Long
        Dim biHeight As Long
        Dim biPlanes As Integer
        Dim biBitCount As Integer
        Dim biCompression As Long
        Dim biSizeImage As Long
        Dim biXPelsPerMeter As Long
        Dim biYPelsPerMeter As Long
        Dim biClrUsed As Long
        Dim biClrImportant As Long
    End Structure

    Private Structure BITMAPINFO
        Dim bmiHeader As BITMAPINFOHEADER
        Dim bmiColors As RGBQUAD
    End Structure

    Public Enum State As Integer
        sidBinding
        sidBound
        sidError
    End Enum

    ''' <summary>
    ''' Chooses whether ImageWidth and ImageHeight report the size from the last image header or the
    ''' full sensor size divided by the skip counts.
    ''' </summary>
    Public Enum TransferModeEnum As Byte
        CCDSize = 0
        ImageSize = 1
    End Enum

    Public Enum TriggerModeEnum As Integer
        External = 0
        Internal = 1
    End Enum

    Public Enum ResolutionEnum As Integer
        Full = 0
        Quarter = 1
        Sixteenth = 2
    End Enum

    Public Enum InspectModeEnum As Integer
        Running = 0
        Stopped = 1
    End Enum

    Private Enum MouseModeEnum As Integer
        Normal = 0
        Zoom = 1
    End Enum

    Public Enum ImageFormatEnum As Integer
        ' bits-per-pixel uncompressed image format
        ' divided into NROW groups of BITDEPTH rows
        UNCOMPRESSED = 0
        ' variable-bpp Huffman-encoded 1-dimensional differential
        ' row-by-row
        HUFFMAN_1D = 1
        ' 4-bit residuals, vertical differential flowing downward
        ' with a possible -1 shift every from original stream
        NBIT_RESIDUAL = 2
        ' 8-bit original image data
        FULL_DEPTH = 3
        ' simple length encoding
        RUN_LENGTH = 4
        ' image data at 1 bpp presenting finished calculation
        ' one bits represent those pixels which satisfy
        ' marking image criteria, zeros for those which do not.
        MARKING_IMAGE = 5
        COLOR_IMAGE = 6
    End Enum

    Public Enum ImageTypeEnum As Integer
        All = 0
        Pass_Only = 1
        Fail_Warn_Only = 2
        Fail_Only = 3
        All_FIFO = 4
        Pass_Only_FIFO = 5
        Fail_Warn_Only_FIFO = 6
        Fail_Only_FIFO = 7
    End Enum

    ''*******************
    ''Private Constants
    ''*******************
    Friend WithEvents bgReceiveTimer As System.Windows.Forms.Timer

    ''**************
    ''Properties
    ''**************
    '

    Private pOBVODEXCamera As OBVODEXCamera
    Private pOBVODEXImage As DVTSIDImage
    Friend WithEvents pSIDPBox As PictureBox
    Private pSIDState As State
    ''' <summary>
    ''' Created with the object so Connect can use it at once; AddressFamily.InterNetwork limits it
    ''' to IPv4, matching the numeric address Connect parses.
    ''' </summary>
    Private pbgSocket As System.Net.Sockets.Socket = New System.Net.Sockets.Socket( _
                         Net.Sockets.AddressFamily.InterNetwork, _
                         Net.Sockets.SocketType.Stream, _
                         Net.Sockets.ProtocolType.Tcp)
    Private pState As Integer
    Private pGetImageMode As TransferModeEnum = TransferModeEnum.ImageSize
    Private pPacketBuffer As PacketBuffer
    ''' <summary>
    ''' Format code from the last image header. Format 1 switches the component to color, and
    ''' formats 1, 2 and 3 choose which byte of each RGB triple a data packet fills.
    ''' </summary>
    Private pImageFormat As Integer
    ''' <summary>
    ''' Plane value from the image header; here it is only reported through DebugInfo.
    ''' </summary>
    Private pPlane As Integer
    ''' <summary>
    ''' Product result from the image header, kept for DebugInfo.
    ''' </summary>
    Private pProductResult As Integer
    ''' <summary>
    ''' Assembled frame, three bytes per pixel in row order with no row padding. It is reallocated
    ''' whenever the header size changes and handed out by reference from GetImage24BPPByteArray.
    ''' </summary>
    Private pRGBImageBuffer(57600) As Byte
    ''' <summary>
    ''' Write cursor into pRGBImageBuffer shared across data packets. In color mode it counts pixels
    ''' and is multiplied by 3; in grayscale it counts bytes and steps by 3. ProcessBGImageEndImage
    ''' puts it back to 0.
    ''' </summary>
    Private pCPixIndex As Integer
    Private pbytesPerPixel As Integer = 3
    ''' <summary>
    ''' These initializers run while Width is still 0, so pextraBytes and pBMStride start at 0 and
    ''' get real values only when ProcessBGImageHeader recomputes them.
    ''' </summary>
    Private pextraBytes As Integer = (pOBVODEXImage.Width * pbytesPerPixel) Mod 2
    Private pBMStride As Integer = (pbytesPerPixel * pOBVODEXImage.Width) + pextraBytes
    ''' <summary>
    ''' Time the last packet header arrived; ProcessBGPacketHeader sets it.
    ''' </summary>
    Private t1 As DateTime = DateTime.Now
    ''' <summary>
    ''' Holds the ID of the last image finished by ProcessBGImageEnd.
    ''' </summary>
    Dim b As Integer
    ''' <summary>
    ''' The bitmap DrawImage last gave the picture box; it is freed when the next one replaces it.
    ''' </summary>
    Private pShownBitmap As Bitmap

    ''*************
    'Object Events
    ''*************
    Public Event OnImage(ByVal ImageID As Integer)
    Public Event Graph(ByVal ImageID As Integer)
    Public Event Data(ByVal ImageID As Integer)
    Public Event DebugInfo(ByVal DebugStr As String)
    Public Event OnDisconnect(ByVal Result As Integer)
    Public Event OnConnect(ByVal Result As Integer)

    ''**********
    'Constructs
    ''**********
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks>
    ''' In this instance, you will need to set the IPAddress property before calling Connect()
    ''' </remarks>
    Public Sub New()
        ' Default endpoint. The IPAddress setter or the other constructors can replace the address
        ' before Connect uses it.
        With pOBVODEXCamera
            .IPAddress = "192.168.0.56"
            .Port = 3246
        End With
        GetImageMode = pGetImageMode
        ' Allocated once here. ReDim with upper bound buffersize gives 64001 elements, one more
        ' than the capacity the reads use.
        With pPacketBuffer
            .head = 0
            .tail = 0
            .buffersize = 64000
            .spaceAvailable = .buffersize
            .dataLength = 0
            ReDim .ByteBuffer(.buffersize)
        End With
        ' Initial window 0..640 by 0..480 with 2 pixels skipped per kept pixel. cmd_BAI sends
        ' whatever these fields hold, so SetImageWindow, ImageResolution or an incoming image
        ' header can change what StartBackgroundTransfers sends. Width and Height stay 0 until the
        ' first image header.
        With pOBVODEXImage
            .ColorMode = ColorMode.GrayScale
            .WindowX1 = 0
            .WindowX2 = 640
            .WindowY1 = 0
            .WindowY2 = 480
            .SkipCols = 2
            .SkipRows = 2
        End With
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="DVTIPAddress"></param>
    ''' <remarks>In this instance, you need only to supply the camera's IPAddress</remarks>
    Public Sub New(ByVal DVTIPAddress As String)
        ' Runs the defaults first, so the address set here overrides the default one.
        Me.New()
        IPAddress = DVTIPAddress
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="DVTIPAddress"></param>
    ''' <param name="ImageSensorColorType"></param>
    ''' <remarks>In this instance, you supply the objects with camera's IPAddress and expected image color type</remarks>
    Public Sub New(ByVal DVTIPAddress As String, ByVal ImageSensorColorType As ColorMode)
        Me.New()
        IPAddress = DVTIPAddress
        ' Goes through the property setter, which reallocates pRGBImageBuffer for the current
        ' Width and Height. Both are 0 here, so the buffer has one element until the first header
        ' arrives. No command is sent because the socket is not yet connected.
        ImageColorMode = ImageSensorColorType
    End Sub
    ''' <summary>
    ''' Releases the timer and the socket without calling Disconnect, so OnDisconnect is not raised.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(bgReceiveTimer) Then bgReceiveTimer.Dispose()
        If Not IsNothing(Me.pbgSocket) Then Me.pbgSocket.Close()
        Me.pbgSocket = Nothing
    End Sub

    ''*********
    'Properties
    ''*********
    ''' <summary>
    ''' Property
    ''' </summary>
    ''' <value>ip address in string format (only the numeric notation would work)</value>
    Public Property IPAddress() As String
        Get
            Return pOBVODEXCamera.IPAddress
        End Get
        Set(ByVal Value As String)
            pOBVODEXCamera.IPAddress = Value
        End Set
    End Property
    ''' <summary>
    ''' Property
    ''' </summary>
    ''' <value>connect port number (default 3246)</value>
    Public Property Port() As Integer
        Get
            Return pOBVODEXCamera.Port
        End Get
        Set(ByVal Value As Integer)
            pOBVODEXCamera.Port = Value
        End Set
    End Property
    ''' <summary>
    ''' Property
    ''' </summary>
    ''' <value></value>
    ''' <remarks>To enable streaming of color images, set this value to ColorMode.Color.
    ''' Keep in mind images may still come from the camera either in color if the sensor is so equiped
    ''' is coming in color or the images are gray because the sensor is monochrome. In this case, we
    ''' are expanding the grayscale image to rgb (3 planes).</remarks>
    Public Property ImageColorMode() As ColorMode
        Get
            Return pOBVODEXImage.ColorMode
        End Get
        Set(ByVal Value As ColorMode)
            ' Both modes allocate three bytes per pixel because grayscale samples are expanded to
            ' RGB triples; ReDim's upper bound leaves one spare byte. Example: 213 by 160 gives an
            ' upper bound of 102240.
            If Value = ColorMode.Color Then
                ReDim pRGBImageBuffer((pOBVODEXImage.Width * pOBVODEXImage.Height * 3))
            ElseIf Value = ColorMode.GrayScale Then
                ReDim pRGBImageBuffer((pOBVODEXImage.Width * pOBVODEXImage.Height * 3))
            End If
            pOBVODEXImage.ColorMode = Value
            ' The color command goes out only while connected; otherwise StartBackgroundTransfers
            ' sends it later through cmd_Bt.
            If pOBVODEXCamera.IsConnected Then
                SendCommand(cmd_Bt)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Property
    ''' </summary>
    ''' <value></value>
    ''' <remarks>Must be one of IResolutionEnum values. Setting the resolution, sets the SkipCols and SkipRows
    ''' properties, and the current window is sent again in order for the
    ''' image window to be in sync with current resolution and skip values.</remarks>
    Public Property ImageResolution() As IResolutionEnum
        Get
            Return pOBVODEXImage.Resolution
        End Get
        Set(ByVal Value As IResolutionEnum)
            'Set resolution related values up
            pOBVODEXImage.SkipCols = Value
            ' The enum value is the skip count itself. With the default 0..640 window, Sixteenth
            ' (3) gives Floor(641 / 4) = 160 columns.
            pOBVODEXImage.SkipRows = Value
            pOBVODEXImage.Resolution = Value
            ' Resends the window so the sensor applies the new skip values. Only while connected;
            ' otherwise the window goes out with StartBackgroundTransfers.
            If pOBVODEXCamera.IsConnected Then
                SetImageWindow()
            End If
            GetImageMode = pGetImageMode
        End Set
    End Property
    ''' <summary>
    ''' Property
    ''' </summary>
    ''' <value></value>
    ''' <remarks>Used only to tell retrieve user image resolution.</remarks>
    Public ReadOnly Property ImageHeight() As Integer
        Get
            ' ImageSize mode reports the size from the last image header; CCDSize mode reports the
            ' full sensor divided by the skip counts.
            If GetImageMode = TransferModeEnum.ImageSize Then
                Return pOBVODEXImage.Height
            Else : Return FullHeight
            End If
        End Get
    End Property
    ReadOnly Property ImageWidth() As Integer
        Get
            If GetImageMode = TransferModeEnum.ImageSize Then
                Return pOBVODEXImage.Width
            Else : Return FullWidth
            End If
        End Get
    End Property
    ReadOnly Property FullHeight() As Integer
        Get
            ' Example: CCDHeight 480 with SkipRows 2 gives Floor(480 / 3) = 160. CCDHeight is 0
            ' until an image header reports it, so the result is 0 before the first image.
            Return Math.Floor(pOBVODEXCamera.CCDHeight / (pOBVODEXImage.SkipRows + 1))
        End Get
    End Property
    ReadOnly Property FullWidth() As Integer
        Get
            ' Same rule across columns: CCDWidth 640 with SkipCols 2 gives Floor(213.33) = 213.
            Return Math.Floor(pOBVODEXCamera.CCDWidth / (pOBVODEXImage.SkipCols + 1))
        End Get
    End Property
    ReadOnly Property CCDWidth() As Integer
        Get
            Return pOBVODEXCamera.CCDWidth
        End Get
    End Property
    ReadOnly Property CCDHeight() As Integer
        Get
            Return pOBVODEXCamera.CCDHeight
        End Get
    End Property
    ReadOnly Property ImagerSize() As ImagerSizeEnum
        Get
            Return pOBVODEXCamera.ImagerSize
        End Get
    End Property
    Public Property GetImageMode() As TransferModeEnum
        Get
            Return pGetImageMode
        End Get
        Set(ByVal Value As TransferModeEnum)
            pGetImageMode = Value
        End Set
    End Property
    Public Property CameraResolution() As CCDResolutionEnum
        Get
            Return pOBVODEXCamera.CameraResolution
        End Get
        Set(ByVal value As CCDResolutionEnum)
            pOBVODEXCamera.CameraResolution = value
        End Set
    End Property
    Public Property SIDPictureBox() As PictureBox
        Get
            Return pSIDPBox
        End Get
        Set(ByVal Value As PictureBox)
            ' Nothing is ignored and the previous box stays. The box is sized from ImageWidth and
            ' ImageHeight at assignment, which are 0 before the first image header in the default
            ' ImageSize mode; DrawImage resizes it later.
            If Not IsNothing(Value) Then
                pSIDPBox = Value
                With pSIDPBox
                    .Height = ImageHeight
                    .Width = ImageWidth
                End With
            End If
        End Set
    End Property
    Public ReadOnly Property SIDState() As State
        Get
            Return pSIDState
        End Get
    End Property

    ''********
    'Methods
    ''********
    ''' <summary>
    ''' Public Method
    ''' </summary>
    Public Sub Connect()
        ' IPAddress.Parse accepts only a numeric address, so a host name throws and ends in the
        ' catch, which raises OnConnect(-1).
        Try
            Dim tempaddress As System.Net.IPAddress = Net.IPAddress.Parse(pOBVODEXCamera.IPAddress)
            Dim ipep As New System.Net.IPEndPoint(tempaddress, Port)
            pbgSocket.Connect(ipep)
            pOBVODEXCamera.IsConnected = True
            ' bgReceiveTimer is declared WithEvents, so assigning the new timer attaches
            ' bgReceiveTimer_Tick through its Handles clause. Ticks run on the thread that pumps
            ' Windows Forms messages.
            bgReceiveTimer = New Timer
            With bgReceiveTimer
                .Interval = 50
                .Enabled = True
            End With
            RaiseEvent OnConnect(0)
        Catch ex As Exception
            ' The socket is not connected at this point, so Disconnect only raises OnDisconnect(0)
            ' before OnConnect(-1) reports the failure.
            Disconnect()
            Console.WriteLine("Connect->" & ex.ToString)
            RaiseEvent OnConnect(-1)
        End Try
    End Sub

    ''' <summary>
    ''' Public Method
    ''' </summary>
    Public Sub Disconnect()
        Try
            ' Only a connected socket is torn down; otherwise the method just raises
            ' OnDisconnect(0), as it does after a failed Connect.
            If pbgSocket.Connected Then
                pOBVODEXCamera.IsConnected = False
                pbgSocket.Shutdown(Net.Sockets.SocketShutdown.Both)
                ' Polling and the unread bytes end with the connection, and a shut-down socket
                ' cannot connect again, so the next Connect gets a new one.
                bgReceiveTimer.Enabled = False
                pPacketBuffer.dataLength = 0
                pbgSocket.Close()
                pbgSocket = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
            End If
            RaiseEvent OnDisconnect(0)
        Catch ex As Exception
            ' An exception here, for example from Shutdown, reports -1 and leaves the socket and
            ' timer in whatever state they reached.
            RaiseEvent OnDisconnect(-1)
        Finally
        End Try
    End Sub

    Private Function SetImageWindow() As Integer
        ' Sends "-" to stop transfers, then the "DI" state command, then the window and skip
        ' counts from pOBVODEXImage, and restarts with "+", so the new window is applied between a
        ' stop and a start. The return value is never set, so callers get 0.
        Dim cmds(4) As String
        Dim itrcmds As Integer
        cmds(0) = cmd_B("-")
        cmds(1) = cmd_B("DI")
        cmds(2) = cmd_BAI()
        cmds(3) = cmd_B("+")
        For itrcmds = 0 To 3
            SendCommand(cmds(itrcmds))
        Next
    End Function

    Public Function SetImageWindow(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
        With pOBVODEXImage
            .WindowX1 = X1
            .WindowY1 = Y1
            .WindowX2 = X2
            .WindowY2 = Y2
        End With
        ' Unlike the ImageResolution setter, this sends at once and does not check IsConnected.
        SetImageWindow()
    End Function

    Public Function SetImageWindow(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal ImageResolution As IResolutionEnum) As Integer
        ' Sets only the skip counts; pOBVODEXImage.Resolution, and so the ImageResolution getter,
        ' keeps its previous value.
        pOBVODEXImage.SkipRows = ImageResolution
        pOBVODEXImage.SkipCols = ImageResolution
        SetImageWindow(X1, Y1, X2, Y2)
    End Function

    Public Sub StartBackgroundTransfers()
        ' Sends, in order: the "S" state, the window and skips, the four Bm values, the color
        ' flag, and "+" last. A failing send is swallowed and the rest of the list is not sent.
        Dim cmds(5) As String
        Dim itrcmds As Integer
        Try
            cmds(0) = cmd_B("S")
            cmds(1) = cmd_BAI()
            cmds(2) = cmd_Bm()
            cmds(3) = cmd_Bt()
            cmds(4) = cmd_B("+")
            For itrcmds = 0 To 4
                SendCommand(cmds(itrcmds))
            Next
        Catch Exception As Exception
        End Try
    End Sub

    Public Sub StopBackgroundTransfers()
        ' Sends the same "-" state command that SetImageWindow uses to stop before changing the
        ' window.
        SendCommand(cmd_B("-"))
    End Sub

    Public Sub PlayImages()
        StartBackgroundTransfers()
    End Sub
    Public Sub StopImages()
        StopBackgroundTransfers()
    End Sub
    Public Sub SaveImage()
    End Sub
    Public Sub ClearImage()
    End Sub
    Private Function cmd_B(ByVal state As String) As String
        ' Frame shared by all commands: character 0xAA, a 16-bit length counting every byte after
        ' it up to and including the carriage return, then the letters. Example: state "+" gives
        ' "B" + "+" + CR = 3, which equals 2 + state.Length.
        Return Chr(Val("&HAA")) + BinUINT16(2 + state.Length) + "B" + state + vbCr
    End Function
    Public Function cmd_Bt() As String
        ' Length 4 covers "Bt", the one-byte flag and the carriage return; the flag is 1 for color
        ' and 0 for grayscale.
        If ImageColorMode = ColorMode.Color Then
            Return Chr(Val("&HAA")) + BinUINT16(4) + "Bt" + BinUINT8(1) + vbCr
        Else
            Return Chr(Val("&HAA")) + BinUINT16(4) + "Bt" + BinUINT8(0) + vbCr
        End If
    End Function
    Private Function cmd_BAI() As String
        ' Length 15 is three letters, four 16-bit window corners, three one-byte values and the
        ' carriage return. Skip rows go before skip columns, and the last byte, sendImageInfo, is
        ' always 0.
        Dim sendImageInfo As Integer = 0
        Return Chr(Val("&HAA")) + BinUINT16(15) + "BAI" + BinUINT16(pOBVODEXImage.WindowX1) + _
                    BinUINT16(pOBVODEXImage.WindowY1) + _
                    BinUINT16(pOBVODEXImage.WindowX2) + _
                    BinUINT16(pOBVODEXImage.WindowY2) + _
                    BinUINT8(pOBVODEXImage.SkipRows) + _
                    BinUINT8(pOBVODEXImage.SkipCols) + _
                    BinUINT8(sendImageInfo) + vbCr
    End Function

    Private Function cmd_Bm() As String
        ' Length 19 is two letters, four 32-bit values and the carriage return; the values are
        ' fixed here, unlike the overload that takes them as arguments.
        Return Chr(Val("&HAA")) + BinUINT16(19) + "Bm" + BinUINT32(100) + BinUINT32(1) + BinUINT32(300) + BinUINT32(0) + vbCr
    End Function

    Private Function cmd_BAG(ByVal ProductID As Integer, ByVal SensorID As Integer, ByVal GraphType As Integer) As String
        ' Length 9: three letters, two 16-bit IDs, a one-byte type and the carriage return.
        Return Chr(Val("&HAA")) + BinUINT16(9) + "BAG" + BinINT16(ProductID) + _
                                    BinINT16(SensorID) + _
                                    BinINT8(GraphType) + vbCr
    End Function

    Private Function cmd_BAH(ByVal ProductID As Integer, ByVal SensorID As Integer, ByVal HistoryType As Integer) As String
        Return Chr(Val("&HAA")) + BinUINT16(9) + "BAH" + BinINT16(ProductID) + _
                             BinINT16(SensorID) + _
                             BinINT8(HistoryType) + vbCr
    End Function

    Private Function cmd_Bm(ByVal AutoDisable As Integer, ByVal Mode As Integer, _
                            ByVal PriorityLow As Integer, ByVal PriorityHigh As Integer, _
                            ByVal SelectionCriteria As Integer) As String

        ' Uses upper-case "BM", unlike the parameterless cmd_Bm's "Bm"; length 8 is two letters,
        ' five one-byte values and the carriage return.
        Return Chr(Val("&HAA")) + BinUINT16(8) + "BM" + BinINT8(AutoDisable) + _
             BinINT8(Mode) + _
             BinINT8(PriorityLow) + _
             BinINT8(PriorityHigh) + _
             BinINT8(SelectionCriteria) + vbCr

    End Function

    Private Function cmd_BDG(ByVal ProductID As Integer, ByVal SensorID As Integer, ByVal GraphType As Integer) As String
        Return Chr(Val("&HAA")) + BinUINT16(9) + "BAH" + BinINT16(ProductID) + _
                    BinINT16(SensorID) + _
                    BinINT8(GraphType) + vbCr
    End Function

    Private Function cmd_BDH(ByVal ProductID As Integer, ByVal SensorID As Integer, ByVal HistoryType As Integer) As String
        Return Chr(Val("&HAA")) + BinUINT16(9) + "BAH" + BinINT16(ProductID) + _
                             BinINT16(SensorID) + _
                             BinINT8(HistoryType) + vbCr
    End Function

    Private Function cmd_BP(ByVal ProductID As Integer) As String
        Return Chr(Val("&HAA")) + BinUINT16(4) + "BP" + BinINT16(ProductID) + vbCr
    End Function

    Private Function cmd_BS(ByVal HoldImage As Integer) As String
        Return Chr(Val("&HAA")) + BinUINT16(3) + "BS" + BinINT8(HoldImage) + vbCr
    End Function

    ''' <summary>
    ''' Length 7: two letters, a 32-bit image ID and the carriage return.
    ''' </summary>
    Private Function cmd_BTT(ByVal ImageID As Integer) As String
        Return Chr(Val("&HAA")) + BinUINT16(7) + "BT" + BinINT32(ImageID) + vbCr
    End Function

    ''' <summary>
    ''' Length 5: two letters, a 16-bit value and the carriage return.
    ''' </summary>
    Private Function cmd_BY(ByVal MarkImage As Integer) As String
        Return Chr(Val("&HAA")) + BinUINT16(5) + "BY" + BinINT16(MarkImage) + vbCr
    End Function

    Private Sub ProcessPacket()
        Dim packetEnd As Integer
        Dim Code As Integer
        Try
            ' Loops until the buffer is empty or a message is incomplete, so one tick can consume
            ' several messages. A message is 0xAA, a two-byte length L read by PeekInt16 with the
            ' first byte high, then L bytes ending in a carriage return: L + 3 bytes in all.
            While pPacketBuffer.dataLength > 0
                If pPacketBuffer.ByteBuffer(pPacketBuffer.head) = &HAA Then
                    ' Lengths of 0x8000 and above come back negative from the Int16 read, and
                    ' PeekInt16 yields 0 if the two bytes fall past the array.
                    packetEnd = PeekInt16(pPacketBuffer.head + 1)
                    Code = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 3)
                    ' If we have all the bytes of the message, process it, and
                    ' remove the bytes from the buffer
                    If packetEnd < 0 Then
                        ' Not a valid length, skip the header byte
                        pPacketBuffer.head += 1
                        pPacketBuffer.dataLength -= 1
                    ElseIf pPacketBuffer.dataLength >= packetEnd + 3 AndAlso _
                       packetEnd + pPacketBuffer.head + 2 < pPacketBuffer.buffersize AndAlso _
                       pPacketBuffer.ByteBuffer(pPacketBuffer.head + packetEnd + 2) = &HD Then
                        ' Move the head forward one to remove the header byte from the head of the buffer
                        pPacketBuffer.head += 1
                        pPacketBuffer.dataLength -= 1
                        ' GetBGLine runs with head on the first length byte, so handlers read the
                        ' length at head, the type at head + 2, the image ID at head + 3 and data
                        ' from head + 7. Example: L = 106 starting at index 0 needs 109 bytes,
                        ' with the carriage return at index 108.
                        GetBGLine()
                        ' Remove the rest of the bytes. We can't count on GetBGLine to do this for us as it might not be called
                        pPacketBuffer.head += packetEnd + 2
                        pPacketBuffer.dataLength -= packetEnd + 2
                    Else
                        ' Couldn't find the surrounding character bytes. Wait for enough data to arrive.
                        Exit While
                    End If
                Else
                    ' A byte that is not 0xAA cannot start a message, so bytes are dropped one at
                    ' a time until a marker is found.
                    pPacketBuffer.head += 1
                    pPacketBuffer.dataLength -= 1
                End If
            End While
        Catch Exception As Exception
        End Try
    End Sub

    Private Function GetBGLine() As String
        Dim PType As PacketEnum
        Try
            ' The type byte sits two bytes past head, after the length field, because
            ' ProcessPacket has already stepped over the 0xAA marker.
            PType = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 2)
            ' Graph, performance, end and the two unnamed codes are accepted and ignored; only
            ' codes outside the enum raise DebugInfo.
            Select Case PType
                Case PacketEnum.PacketHeader
                    ProcessBGPacketHeader()
                Case PacketEnum.ImagePacketHeader
                    ProcessBGImageHeader()
                Case PacketEnum.ImagePacketDataName
                    ProcessBGImageName()
                Case PacketEnum.ImagePacketData
                    ProcessBGImageData()
                Case PacketEnum.ImagePacketEndImage
                    ProcessBGImageEndImage()
                Case PacketEnum.ImagePacketEnd
                    ProcessBGImageEnd()
                Case PacketEnum.GraphPacketHeader
                Case PacketEnum.GraphPacketData
                Case PacketEnum.GraphPacketEndGraph
                Case PacketEnum.PerformancePacketHeader
                Case PacketEnum.PerformancePacketData
                Case PacketEnum.PerformancePacketEndData
                Case PacketEnum.PacketEnd
                Case PacketEnum.Unknown19
                Case PacketEnum.Unknown23
                Case Else
                    RaiseEvent DebugInfo("GetBGLine->WrongPacket: " & PType & " head:" & pPacketBuffer.head)
            End Select
            ' Under Option Strict Off the -1 becomes the string "-1"; ProcessPacket ignores the
            ' result.
            GetBGLine = -1
        Catch Exception As Exception

        End Try
    End Function

    Private Function ProcessBGPacketHeader() As String
        ' Records the arrival time and reads the image ID, acquisition time and product ID from
        ' fixed offsets after the type byte.
        t1 = DateTime.Now
        pOBVODEXImage.ImageID = PeekInt32(pPacketBuffer.head + 3)
        pOBVODEXImage.AcquisitionTime = PeekInt32(pPacketBuffer.head + 7)
        pOBVODEXImage.InspectionProductID = PeekInt16(pPacketBuffer.head + 11)
    End Function

    Private Function ProcessBGGraphData(ByVal Data As String) As String

    End Function

    Private Function ProcessBGPacketPerformanceData(ByVal Data As String) As String

    End Function

    Private Function ProcessBGImageHeader() As String
        Dim ImageHeight As Integer
        Dim ImageWidth As Integer

        ' Offsets count from the length field: ID at 3, window corners at 7 to 13, format at 16,
        ' plane at 18, acquisition window at 24 to 30, mark byte at 35, product result at 36, and
        ' sensor width and height at 38 and 40. The corners read here replace the requested
        ' window, so a later cmd_BAI sends them back.
        pOBVODEXImage.ImageID = PeekInt32(pPacketBuffer.head + 3)
        pOBVODEXImage.WindowX1 = PeekInt16(pPacketBuffer.head + 7)
        pOBVODEXImage.WindowY1 = PeekInt16(pPacketBuffer.head + 9)
        pOBVODEXImage.WindowX2 = PeekInt16(pPacketBuffer.head + 11)
        pOBVODEXImage.WindowY2 = PeekInt16(pPacketBuffer.head + 13)
        pImageFormat = PeekInt16(pPacketBuffer.head + 16)
        pPlane = PeekInt16(pPacketBuffer.head + 18)

        ' Sizes use the inclusive window and the skip counts last sent, not values from this
        ' header. Example: Y 0..479 with SkipRows 2 gives Floor(480 / 3) = 160 rows; X 0..639 with
        ' SkipCols 2 gives Floor(640 / 3) = 213 columns.
        ImageHeight = Math.Floor((pOBVODEXImage.WindowY2 - pOBVODEXImage.WindowY1 + 1) / (pOBVODEXImage.SkipRows + 1))
        ImageWidth = Math.Floor((pOBVODEXImage.WindowX2 - pOBVODEXImage.WindowX1 + 1) / (pOBVODEXImage.SkipCols + 1))

        pOBVODEXCamera.AcqWindowX1 = PeekInt16(pPacketBuffer.head + 24)
        pOBVODEXCamera.AcqWindowY1 = PeekInt16(pPacketBuffer.head + 26)
        pOBVODEXCamera.AcqWindowX2 = PeekInt16(pPacketBuffer.head + 28)
        pOBVODEXCamera.AcqWindowY2 = PeekInt16(pPacketBuffer.head + 30)
        pOBVODEXImage.MarkImage = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 35)
        pProductResult = PeekInt16(pPacketBuffer.head + 36)
        pOBVODEXCamera.CCDWidth = PeekInt16(pPacketBuffer.head + 38)
        pOBVODEXCamera.CCDHeight = PeekInt16(pPacketBuffer.head + 40)

        RaiseEvent DebugInfo("    " & pOBVODEXImage.ImageID & ", " & pOBVODEXImage.WindowX1 & ", " & pOBVODEXImage.WindowY1 & ", " & _
                              pOBVODEXImage.WindowX2 & ", " & pOBVODEXImage.WindowY2 & ", " & _
                              pImageFormat & ", " & pPlane & ", " & _
                              pOBVODEXImage.SkipRows & ", " & pOBVODEXImage.SkipCols & ", " & _
                              ImageHeight & ", " & ImageWidth & ", " & _
                              pOBVODEXCamera.AcqWindowX1 & ", " & pOBVODEXCamera.AcqWindowY1 & ", " & _
                              pOBVODEXCamera.AcqWindowX2 & ", " & pOBVODEXCamera.AcqWindowY2 & ", " & _
                              pOBVODEXImage.MarkImage & ", " & pProductResult & ", " & _
                              pOBVODEXCamera.CCDWidth & ", " & pOBVODEXCamera.CCDHeight)

        ' Rejects an empty size, a window outside the reported sensor, or a triple-size buffer
        ' that would not fit an Integer. This happens before Width, Height and the buffer change,
        ' so data packets keep filling the old buffer within its bounds.
        If ImageHeight <= 0 OrElse ImageWidth <= 0 OrElse _
           pOBVODEXImage.WindowX1 < 0 OrElse pOBVODEXImage.WindowY1 < 0 OrElse _
           pOBVODEXImage.WindowX2 > pOBVODEXCamera.CCDWidth OrElse _
           pOBVODEXImage.WindowY2 > pOBVODEXCamera.CCDHeight OrElse _
           CLng(ImageWidth) * CLng(ImageHeight) * 3L >= Integer.MaxValue Then
            RaiseEvent DebugInfo("ProcessBGImageHeader->InvalidWindow")
            Exit Function
        End If

        ' Format 1 forces color mode, whose setter reallocates the buffer and, while connected,
        ' sends the color command.
        If pImageFormat = 1 Then
            If ImageColorMode <> ColorMode.Color Then
                ImageColorMode = ColorMode.Color
            End If
        End If
        ' The buffer is reallocated only when the size changes, so frames of the same size reuse
        ' it and old pixels stay until overwritten.
        If ImageHeight <> pOBVODEXImage.Height OrElse _
           ImageWidth <> pOBVODEXImage.Width Then
            pOBVODEXImage.Height = ImageHeight
            pOBVODEXImage.Width = ImageWidth
            ' Rows are padded to whole 16-bit words. Example: Width 161 gives 483 Mod 2 = 1 and a
            ' stride of 484.
            pextraBytes = (pOBVODEXImage.Width * pbytesPerPixel) Mod 2
            pBMStride = (pbytesPerPixel * pOBVODEXImage.Width) + pextraBytes
            If ImageColorMode = ColorMode.Color Then
                ReDim pRGBImageBuffer((pOBVODEXImage.Width * pOBVODEXImage.Height * 3))
            Else
                ReDim pRGBImageBuffer((pOBVODEXImage.Width * pOBVODEXImage.Height * 3))
            End If
        End If
    End Function

    Private Function ProcessBGImageName() As String
        Dim packetLength As Integer

        ' The name takes packetLength − 6 bytes after the image ID. BitConverter.ToString renders
        ' them as hyphen-separated hex pairs (bytes 0x41 0x42 become "41-42"), not as text.
        packetLength = PeekInt16(pPacketBuffer.head + 0)
        pOBVODEXImage.ImageID = PeekInt32(pPacketBuffer.head + 3)
        pOBVODEXImage.ImageName = PeekString(pPacketBuffer.head + 7, _
                                          (packetLength - 6))
    End Function

    Private Function ProcessBGImageData() As String
        Dim ix As Integer
        Dim aByte As Byte
        Dim plnMinus As Integer
        Dim packetLength As Integer
        Dim byteStart As Integer
        Try
            packetLength = PeekInt16(pPacketBuffer.head + 0)
            pOBVODEXImage.ImageID = PeekInt32(pPacketBuffer.head + 3)
            ' Format 1 writes byte 2 of each triple, format 2 writes byte 1, and format 3 or any
            ' other writes byte 0. Example: format 2 at pixel 10 writes index 31.
            If pImageFormat = 1 Then
                plnMinus = 2
            ElseIf pImageFormat = 2 Then
                plnMinus = 1
            ElseIf pImageFormat = 3 Then
                plnMinus = 0
            Else
                plnMinus = 0
            End If

            ' Color data is written here only for formats below 4; in color mode with any other
            ' format nothing is written. Grayscale data is written whatever the format.
            If (ImageColorMode = ColorMode.Color) And (pImageFormat < 4) Then
                byteStart = (pPacketBuffer.head + 7)
                ' The inclusive bound covers the packetLength − 6 bytes between the image ID and the
                ' CR (length = type 1 + ID 4 + data + CR 1). Example: length 106 carries 100 pixel
                ' bytes.
                For ix = 0 To (packetLength - 7)
                    ' Stops at the end of the buffer instead of throwing, so data beyond the
                    ' header size is cut off; pCPixIndex keeps counting pixels across packets
                    ' until the end-image packet.
                    If pCPixIndex < 0 OrElse (pCPixIndex * 3) + plnMinus >= pRGBImageBuffer.Length Then
                        Exit For
                    End If
                    aByte = pPacketBuffer.ByteBuffer(byteStart + ix)
                    pRGBImageBuffer((pCPixIndex * 3) + plnMinus) = aByte
                    pCPixIndex += 1
                Next ix
            ElseIf ImageColorMode = ColorMode.GrayScale Then
                byteStart = (pPacketBuffer.head + 7)
                For ix = 0 To (packetLength - 7)
                    ' Each grayscale byte becomes three equal bytes, so pCPixIndex advances by 3.
                    ' Example: the fifth byte of an image goes to indexes 12, 13 and 14.
                    If pCPixIndex < 0 OrElse (pCPixIndex) + 2 >= pRGBImageBuffer.Length Then
                        Exit For
                    End If
                    aByte = pPacketBuffer.ByteBuffer(byteStart + ix)
                    pRGBImageBuffer((pCPixIndex)) = aByte
                    pRGBImageBuffer((pCPixIndex) + 1) = aByte
                    pRGBImageBuffer((pCPixIndex) + 2) = aByte
                    pCPixIndex += 3
                Next ix
            End If
        Catch exception As Exception
        End Try

    End Function

    Private Function ProcessBGImageEndImage() As String

        pOBVODEXImage.ImageID = PeekInt32(pPacketBuffer.head + 3)

        ' Rewinds the cursor so the next data packet starts at pixel 0. Without this, its writes
        ' would begin past the end of the frame and be dropped by the bound check.
        pCPixIndex = 0
    End Function

    Private Function ProcessBGImageEnd() As String
        pOBVODEXImage.ImageID = PeekInt32(pPacketBuffer.head + 3)
        b = pOBVODEXImage.ImageID
        ' Draws first and then raises OnImage, so a handler can read the finished frame with
        ' GetImage24BPPByteArray.
        DrawImage(pOBVODEXImage.ImageID)
        RaiseEvent OnImage(pOBVODEXImage.ImageID)
    End Function

    Private Function GetBGPacketEnd() As String

    End Function
    Public Function GetImage24BPPByteArray() As Byte()
        ' Returns the live buffer, not a copy. Later data packets overwrite it in place, and a
        ' size change replaces it with a new array that this reference will not see.
        Return pRGBImageBuffer

    End Function
    ''' <summary>
    ''' A copy of the assembled image with each row padded to pBMStride bytes, as CreateBitmap
    ''' reads its bits.
    ''' </summary>
    Private Function GetImageWordAlignedBytes() As Byte()
        ' Rows in pRGBImageBuffer are packed at Width × 3 bytes; each one is copied to the start
        ' of its padded row. Example: Width 213 gives 639-byte rows placed every 640 bytes.
        Dim rowBytes As Integer = pOBVODEXImage.Width * pbytesPerPixel
        ' Upper bound pBMStride × Height leaves one spare byte, and the padding bytes stay 0.
        Dim aligned(pBMStride * pOBVODEXImage.Height) As Byte
        For iy As Integer = 0 To pOBVODEXImage.Height - 1
            Buffer.BlockCopy(pRGBImageBuffer, iy * rowBytes, aligned, iy * pBMStride, rowBytes)
        Next
        Return aligned
    End Function
    Public Function GetImage24BPPBytes() As Byte()
        Dim BlueValue As Integer
        ' Sized from ImageWidth and ImageHeight, so in CCDSize mode it spans the sensor divided by
        ' the skips, and pixels are placed at the acquisition window offset.
        Dim mybmp As Bitmap = New Bitmap(ImageWidth, ImageHeight)
        Dim PixColor As Color
        Dim tStart As DateTime = DateTime.Now
        Dim GreenValue As Integer
        Dim ImBuff() As Byte
        Dim Intensity As Integer
        Dim Int16Data As Short
        Dim ix As Integer
        Dim iy As Integer

        Dim pLong As Integer
        ' This local shadows the field of the same name, so the strides computed here do not
        ' change pBMStride.
        Dim pbytesPerPixel As Integer
        Dim extraBytes As Integer
        Dim stride As Integer

        Try
            Select Case GetImageMode
                Case TransferModeEnum.CCDSize
                    With pOBVODEXImage
                        If ImageColorMode = ColorMode.Color Then
                            For ix = 0 To .Width - 1
                                For iy = 0 To .Height - 1
                                    mybmp.SetPixel(ix + pOBVODEXCamera.AcqWindowX1, iy + pOBVODEXCamera.AcqWindowY1, PixColor)
                                Next
                            Next
                        Else

                            For ix = 0 To .Width - 1
                                For iy = 0 To .Height - 1
                                    ' just set everything to zero for now
                                    GreenValue = Intensity
                                    BlueValue = Intensity
                                    PixColor = Color.FromArgb(Intensity, GreenValue, BlueValue)
                                    mybmp.SetPixel(ix + pOBVODEXCamera.AcqWindowX1, iy + pOBVODEXCamera.AcqWindowY1, PixColor)
                                Next
                            Next
                        End If

                    End With
                Case TransferModeEnum.ImageSize
                    If ImageColorMode = ColorMode.Color Then
                        pbytesPerPixel = 3
                        ' Pads each row by the remainder Mod 4: Width 213 gives 639 Mod 4 = 3 and
                        ' a stride of 642.
                        extraBytes = (pOBVODEXImage.Width * pbytesPerPixel) Mod 4
                        stride = (pbytesPerPixel * pOBVODEXImage.Width) + extraBytes
                        ReDim ImBuff(stride * pOBVODEXImage.Height)
                        For ix = 0 To pOBVODEXImage.Width - 1
                            For iy = 0 To pOBVODEXImage.Height - 1
                                ' Bytes go blue, green, red within each triple, the order GDI uses
                                ' for 24-bit bitmaps.
                                ImBuff(stride * iy + 3 * ix) = BlueValue
                                ImBuff(stride * iy + 3 * ix + 1) = GreenValue
                                ImBuff(stride * iy + 3 * ix + 2) = Intensity
                            Next
                        Next
                    Else
                        ' Intensity shifted by 10, 5 and 0 packs three 5-bit fields into one
                        ' 16-bit value. Rows are stored bottom-up, so row 0 lands in the last row
                        ' of ImBuff.
                        pbytesPerPixel = 2
                        extraBytes = (pOBVODEXImage.Width * pbytesPerPixel) Mod 4
                        stride = (pbytesPerPixel * pOBVODEXImage.Width) + extraBytes
                        ReDim ImBuff(pOBVODEXImage.Width * pOBVODEXImage.Height)
                        pLong = 0
                        For iy = 0 To pOBVODEXImage.Height - 1
                            For ix = 0 To pOBVODEXImage.Width - 1
                                Int16Data = Intensity << 10 Or Intensity << 5 Or Intensity
                                ImBuff(pOBVODEXImage.Width * (pOBVODEXImage.Height - 1 - iy) + ix) = Int16Data
                                pLong += 1
                            Next
                        Next
                    End If
            End Select

            ' ImBuff is filled only in ImageSize mode, so CCDSize mode returns Nothing; any
            ' exception also leaves the result Nothing.
            GetImage24BPPBytes = ImBuff
        Catch exception As Exception

        End Try

    End Function

    Private Sub DrawImage(ByVal ImageID As Integer)
        Dim img24bppBuff As Byte()
        Dim sysinfo As Global.OpenNETCF.Win32.Core.SystemInfo
        Dim mybmp As Bitmap
        Dim hsidDC As IntPtr
        Dim hbmpSid As IntPtr
        Dim hWnd As IntPtr
        Dim hDC As IntPtr
        Dim Hbmp As IntPtr
        Dim bmWidth As Integer
        Dim bmHeight As Integer
        Dim StretchResult As Integer
        Dim DeleteResult As IntPtr
        Dim OutputString As String


        Try
            ' The drawing path depends on the processor architecture name. ARM gets a scaled
            ' managed Bitmap set on the picture box, Intel paints straight onto the active window,
            ' and any other architecture draws nothing.
            sysinfo = Global.OpenNETCF.Win32.Core.GetSystemInfo()
            If sysinfo.wProcessorArchitecture.ToString() = "ARM" Then
                Dim hImageDC As IntPtr
                Dim hOldBitmap As IntPtr
                Dim hScreenDC As IntPtr
                Dim hImageBitmap As IntPtr
                Dim hCompatibleBitmap As IntPtr
                Dim hCompatibleDC As IntPtr
                Dim height As Integer
                Dim width As Integer
                Dim myInMemoryBitmap As OpenNETCF.GDIInternals.InMemoryBitmap
                hImageDC = CreateCompatibleDC(IntPtr.Zero)
                hCompatibleDC = CreateCompatibleDC(IntPtr.Zero)
                hScreenDC = GetDC(IntPtr.Zero)
                width = pOBVODEXImage.Width
                height = pOBVODEXImage.Height
                img24bppBuff = GetImageWordAlignedBytes()
                hImageBitmap = CreateBitmap(pOBVODEXImage.Width, pOBVODEXImage.Height, 1, 24, img24bppBuff)
                hCompatibleBitmap = CreateCompatibleBitmap(hCompatibleDC, 240, 180)
                mybmp = New Bitmap(240, 180)
                ' The in-memory bitmap supplies the device context and size (cx, cy) that
                ' StretchBlt uses as its target.
                myInMemoryBitmap = OpenNETCF.GDIInternals.BitmapHandler.GetInMemoryBitmap(mybmp)
                ' The frame bitmap is selected into a memory DC so it can be the StretchBlt
                ' source; the previous bitmap is kept so it can be put back before deletion.
                hOldBitmap = SelectObject(hImageDC, hImageBitmap)
                ' Scales the whole Width by Height frame into the 240 by 180 target, so the shown
                ' aspect ratio is the target's, not the frame's.
                StretchBlt(myInMemoryBitmap.hMemoryDC, _
                          0, 0, _
                          myInMemoryBitmap.cx, myInMemoryBitmap.cy, _
                          hImageDC, 0, 0, _
                          width, height, SRCCOPY)

                'Paint image right here
                pSIDPBox.Width = mybmp.Width
                pSIDPBox.Height = mybmp.Height

                pSIDPBox.Image = mybmp

                pSIDPBox.Refresh()
                ' Selecting the old bitmap back releases the frame bitmap from the DC before
                ' DeleteObject, since GDI does not delete a bitmap that is still selected into a
                ' DC.
                hImageBitmap = SelectObject(hImageDC, hOldBitmap)
                DeleteObject(hCompatibleBitmap)
                DeleteDC(hCompatibleDC)
                DeleteObject(hImageBitmap)
                DeleteDC(hImageDC)
                DeleteDC(myInMemoryBitmap.hMemoryDC)
                ReleaseDC(IntPtr.Zero, hScreenDC)

                ' The picture box shows mybmp now, so the one it showed before is the one to free.
                If Not IsNothing(pShownBitmap) Then pShownBitmap.Dispose()
                pShownBitmap = mybmp
            ElseIf sysinfo.wProcessorArchitecture.ToString() = "Intel" Then
                img24bppBuff = GetImageWordAlignedBytes()
                ' The Intel path paints straight into the active window's DC at the picture box's
                ' Location, so the frame is not stored in the picture box.
                hWnd = GetActiveWindow()
                RaiseEvent DebugInfo("Paint->hWnd:" & hWnd.ToString)
                hDC = GetDC(hWnd)
                RaiseEvent DebugInfo("Paint->hwDC:" & hDC.ToString)
                bmWidth = ImageWidth
                bmHeight = ImageHeight
                hsidDC = CreateCompatibleDC(IntPtr.Zero)
                RaiseEvent DebugInfo("Paint->hDC:" & hsidDC.ToString)
                hbmpSid = CreateBitmap(bmWidth, bmHeight, 1, 24, img24bppBuff)
                RaiseEvent DebugInfo("Paint->hBmp:" & hbmpSid.ToString)
                Hbmp = SelectObject(hsidDC, hbmpSid)
                RaiseEvent DebugInfo("Paint->SelectObjectHBmp:" & Hbmp.ToString)

                ' Assigning Nothing to an Integer property sets it to 0, so the box takes no space
                ' while the frame is painted at its location.
                pSIDPBox.Width = Nothing
                pSIDPBox.Height = Nothing

                RaiseEvent DebugInfo("Paint->StretchBit Info:" & pSIDPBox.Location.X & ", " & pSIDPBox.Location.Y & ", " & bmWidth & ", " & bmHeight)
                ' Source and destination sizes are equal, so StretchBlt copies without scaling.
                StretchResult = StretchBlt(hDC, _
                                pSIDPBox.Location.X, pSIDPBox.Location.Y, _
                                bmWidth, bmHeight, _
                                hsidDC, 0, 0, _
                                bmWidth, bmHeight, SRCCOPY)
                RaiseEvent DebugInfo("Paint->StretchResult:" & StretchResult)
                ' Puts the DC's original bitmap back and gets the frame bitmap in return, which is
                ' deleted along with the DC; the window DC is released last.
                hbmpSid = SelectObject(hsidDC, Hbmp)

                RaiseEvent DebugInfo("Paint->SelecthOld:" & hbmpSid.ToString)
                DeleteResult = DeleteObject(hbmpSid)
                RaiseEvent DebugInfo("Paint->DeleteHBmp:" & StretchResult)
                DeleteResult = DeleteDC(hsidDC)
                RaiseEvent DebugInfo("Paint->DeleteHDC:" & StretchResult)
                DeleteResult = ReleaseDC(hWnd, hDC)
                RaiseEvent DebugInfo("Paint->DeleteHwDC:" & StretchResult)
            End If
        Catch Ex As Exception
            ' Failures are swallowed, so a frame that cannot be drawn leaves the previous one on
            ' screen and ProcessBGImageEnd still raises OnImage.
            Dim intMaxLength As Integer = 1000

            If Not OutputString Is Nothing AndAlso OutputString.Length > intMaxLength Then
                OutputString = OutputString.Substring(0, intMaxLength)
            End If
        End Try
    End Sub

    Private Function RemoveBGLine(ByVal PType As PacketEnum) As String

    End Function

    Private Sub bgReceiveTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bgReceiveTimer.Tick
        ' Background timer callback procedure. It gets invoked every 50ms

        Try
            Dim receiveFlags As Net.Sockets.SocketFlags = Net.Sockets.SocketFlags.None
            Dim bytesRead As Integer = 0
            Dim bytesReadAtStart As Integer = 0
            Dim bytesAvailable As Integer

            ' Get how many bytes we can expect per read
            bytesAvailable = pbgSocket.Available
            ' The temporary copy moves the unread bytes to index 0. Example: 100 unread bytes at
            ' head 5000 end up at 0 to 99, with tail 100 and 63900 bytes free.
            Dim ReadBuffer(pPacketBuffer.dataLength) As Byte
            ' Move all the data still in the buffer to the start of the buffer. This is so that
            ' the tail is always pointing to the next spot to start putting data into the buffer.
            Buffer.BlockCopy(pPacketBuffer.ByteBuffer, pPacketBuffer.head, ReadBuffer, 0, pPacketBuffer.dataLength)
            Buffer.BlockCopy(ReadBuffer, 0, pPacketBuffer.ByteBuffer, 0, pPacketBuffer.dataLength)
            pPacketBuffer.head = 0
            pPacketBuffer.tail = pPacketBuffer.dataLength
            ' A read takes no more than this free space.
            pPacketBuffer.spaceAvailable = pPacketBuffer.buffersize - pPacketBuffer.dataLength

            ' If there is not enough spaceAvailable, we read what fits and processing makes room
            If bytesAvailable > pPacketBuffer.spaceAvailable Then
                RaiseEvent DebugInfo("Buffer Full")
                ' TCP keeps the rest until a later tick
                bytesAvailable = pPacketBuffer.spaceAvailable
            End If
            ' When nothing arrived, ProcessPacket is not called, so an incomplete message waits in
            ' the buffer for the next data.
            If bytesAvailable > 0 Then
                ' If the read region of the buffer will overflow the end of the buffer, we need to read in
                ' two separate 'wrapping' chunks. If not, we can read it all in directly
                If bytesAvailable + pPacketBuffer.tail > pPacketBuffer.buffersize Then
                    ' Read in from the tail until the end of the buffer
                    bytesRead = pbgSocket.Receive(pPacketBuffer.ByteBuffer, pPacketBuffer.tail, pPacketBuffer.buffersize - pPacketBuffer.tail, receiveFlags)
                    ' Read the rest of the required bytes from the start of the buffer
                    bytesReadAtStart = pbgSocket.Receive(pPacketBuffer.ByteBuffer, 0, bytesAvailable - (pPacketBuffer.buffersize - pPacketBuffer.tail), receiveFlags)
                    pPacketBuffer.tail = bytesReadAtStart
                Else
                    bytesRead = pbgSocket.Receive(pPacketBuffer.ByteBuffer, pPacketBuffer.tail, bytesAvailable, receiveFlags)
                    pPacketBuffer.tail += bytesRead
                End If
                ' Adds the counts Receive actually returned, which can be fewer than requested, so
                ' dataLength matches the bytes really stored.
                pPacketBuffer.dataLength += bytesRead + bytesReadAtStart
                pPacketBuffer.spaceAvailable = pPacketBuffer.buffersize - pPacketBuffer.dataLength
                ' Since messages are limited to < 255 bytes long, just try to process a message each time we get data
                ProcessPacket()
            End If
        Catch Exception As Exception

        End Try
    End Sub
    ''' <summary>
    ''' This method helps the parsing of incoming messages by taking a hex string
    ''' and making it ready for the bcl parser
    ''' </summary>
    ''' <param name="HexStr"></param>
    ''' <returns></returns>
    ''' <remarks>If the incoming command arrives in ASCII format, use this method.</remarks>
    Private Function ParseHexString(ByVal HexStr As String) As String
        Dim N As String
        Dim pass As Integer = HexStr.IndexOf("A8")
        Dim fail As Integer = HexStr.IndexOf("A9")
        Dim ACK As Integer
        Dim NACK As Integer
        Dim Mark As Integer
        ACK = HexStr.IndexOf("3F")
        NACK = HexStr.IndexOf("AA")
        ' Cuts the text after each "AA" or "3F", taking whichever comes first, and appends a CRLF
        ' after every piece. Example: "01AA023F" gives "01AA" and "023F" on separate lines. Text
        ' after the last marker is dropped, and with no marker the result is Nothing.
        Do While NACK >= 0 Or ACK >= 0
            If NACK < ACK And NACK <> -1 Then
                Mark = NACK
            Else : Mark = ACK
            End If
            N += HexStr.Substring(0, Mark + 2) + vbCrLf
            HexStr = HexStr.Remove(0, Mark + 2)
            pass = HexStr.IndexOf("A8")
            fail = HexStr.IndexOf("A9")
            ACK = HexStr.IndexOf("3F")
            NACK = HexStr.IndexOf("AA")
        Loop
        ParseHexString = N
    End Function

    ''' <summary>
    ''' Method helps parsing of incomming messages.
    ''' </summary>
    ''' <param name="BinBytes"></param>
    ''' <param name="startLocation"></param>
    ''' <param name="length"></param>
    ''' <returns></returns>
    ''' <remarks>How to use it. First, don't permit input length
    ''' to be more than 7 bytes, meaning, 0, 1, 2 and 3 offsets reserved to mark the length of incomming data.
    ''' Second, StartLocation should be offset of the first byte of the message, the third parameter
    ''' length is the length of the message less 4 bytes.</remarks>
    Public Overloads Shared Function BinaryToInt(ByRef BinBytes() As Byte, ByVal startLocation As Integer, ByVal length As Integer) As Integer
        Dim ix As Integer
        Dim tempInt As Integer = 0
        Dim aByte As Integer
        Try
            ' Reads length + 1 bytes, with the one at startLocation least significant. Example:
            ' bytes 0x34, 0x12 with length 1 give 0x1234 = 4660. An index past the array ends in
            ' the catch and returns 0.
            For ix = length To 0 Step -1
                aByte = BinBytes(startLocation + ix)
                tempInt += aByte << (ix * 8)
            Next ix
            BinaryToInt = tempInt
        Catch Exception As Exception

        End Try
    End Function

    Private Function PullString(ByVal length As Integer) As String
        Dim returnValue As String = BitConverter.ToString(pPacketBuffer.ByteBuffer, length)

        ' Consumes length bytes from head, keeping dataLength in step with head.
        pPacketBuffer.head += length
        pPacketBuffer.dataLength -= length
        PullString = returnValue
    End Function

    Private Function PullByte() As Byte
        Dim returnValue As Byte = pPacketBuffer.ByteBuffer(pPacketBuffer.head)

        pPacketBuffer.head += 1
        pPacketBuffer.dataLength -= 1

        PullByte = returnValue
    End Function

    Private Function PullInt16() As Int16
        Try

            Dim returnValue As Int16
            ' Convert the bytes using little endian. If you aren't on an intel processor, you will need to 
            ' do the appropriate version (if (BitConverter.isLittleEndian) ...
            returnValue = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 1) << 8 Or pPacketBuffer.ByteBuffer(pPacketBuffer.head)

            ' Unlike the Peek readers, the Pull readers advance head and shrink dataLength.
            pPacketBuffer.head += 2
            pPacketBuffer.dataLength -= 2

            PullInt16 = returnValue
        Catch Exception As Exception

        End Try
    End Function

    Private Function PullInt32() As Int32
        Dim returnValue As Int32
        ' Convert the bytes using little endian. If you aren't on an intel processor, you will need to 
        ' do the appropriate version (if (BitConverter.isLittleEndian) ...
        returnValue = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 3) << 24 Or _
                                             pPacketBuffer.ByteBuffer(pPacketBuffer.head + 2) << 16 Or _
                                             pPacketBuffer.ByteBuffer(pPacketBuffer.head + 1) << 8 Or _
                                             pPacketBuffer.ByteBuffer(pPacketBuffer.head)

        pPacketBuffer.head += 4
        pPacketBuffer.dataLength -= 4

        PullInt32 = returnValue
    End Function

    Private Function PullInt64() As Int64
        Dim returnValue As Int64
        Dim returnValueLower As Int64
        Dim returnValueUpper As Int64

        returnValueLower = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 3) << 24 Or _
                                             pPacketBuffer.ByteBuffer(pPacketBuffer.head + 2) << 16 Or _
                                             pPacketBuffer.ByteBuffer(pPacketBuffer.head + 1) << 8 Or _
                                             pPacketBuffer.ByteBuffer(pPacketBuffer.head)
        returnValueUpper = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 7) << 24 Or _
                                             pPacketBuffer.ByteBuffer(pPacketBuffer.head + 6) << 16 Or _
                                             pPacketBuffer.ByteBuffer(pPacketBuffer.head + 5) << 8 Or _
                                             pPacketBuffer.ByteBuffer(pPacketBuffer.head + 4)

        returnValue = returnValueLower Or returnValueUpper << 32

        PullInt64 = returnValue
    End Function

    Private Function PeekString(ByVal offset As Integer, ByVal length As Integer) As String
        ' BitConverter.ToString gives hyphen-separated hex pairs: 3 × length − 1 characters for
        ' length bytes.
        Dim returnValue As String = BitConverter.ToString(pPacketBuffer.ByteBuffer, offset, length)

        PeekString = returnValue
    End Function

    Private Function PeekByte(ByVal offset As Integer) As Byte
        Dim returnValue As Byte = pPacketBuffer.ByteBuffer(offset)

        PeekByte = returnValue
    End Function

    Private Function PeekInt16(ByVal offset As Integer) As Int16
        Try
            ' The two bytes are swapped into a scratch array, so on a little-endian machine the
            ' byte at offset is the high one. Example: 0x00, 0x6A reads as 106. An index past the
            ' buffer is caught and gives 0.
            Dim tempArray(2) As Byte
            tempArray(0) = pPacketBuffer.ByteBuffer(offset + 1)
            tempArray(1) = pPacketBuffer.ByteBuffer(offset)

            Dim returnValue As Int16 = BitConverter.ToInt16(tempArray, 0)

            PeekInt16 = returnValue
        Catch Exception As Exception

        End Try
    End Function

    Private Function PeekInt32(ByVal offset As Integer) As Int32
        Dim tempArray(4) As Byte
        ' Same reversal over four bytes: 0x00 0x00 0x01 0x00 reads as 256. There is no catch here,
        ' so an index past the buffer throws to the caller.
        tempArray(0) = pPacketBuffer.ByteBuffer(offset + 3)
        tempArray(1) = pPacketBuffer.ByteBuffer(offset + 2)
        tempArray(2) = pPacketBuffer.ByteBuffer(offset + 1)
        tempArray(3) = pPacketBuffer.ByteBuffer(offset)

        Dim returnValue As Int32 = BitConverter.ToInt32(tempArray, 0)

        PeekInt32 = returnValue
    End Function

    Private Function PeekInt64(ByVal offset As Integer) As Int64
        ' Eight-byte form of the same reversal; the scratch array has a spare ninth element that
        ' ToInt64 does not read.
        Dim tempArray(8) As Byte
        tempArray(0) = pPacketBuffer.ByteBuffer(offset + 7)
        tempArray(1) = pPacketBuffer.ByteBuffer(offset + 6)
        tempArray(2) = pPacketBuffer.ByteBuffer(offset + 5)
        tempArray(3) = pPacketBuffer.ByteBuffer(offset + 4)
        tempArray(4) = pPacketBuffer.ByteBuffer(offset + 3)
        tempArray(5) = pPacketBuffer.ByteBuffer(offset + 2)
        tempArray(6) = pPacketBuffer.ByteBuffer(offset + 1)
        tempArray(7) = pPacketBuffer.ByteBuffer(offset)

        Dim returnValue As Int64 = BitConverter.ToInt64(tempArray, 0)

        PeekInt64 = returnValue
    End Function

    Public Function SendCommand(ByVal cmdStr As String) As Integer
        ' Encoding.Default maps each character through the system code page. The return value is
        ' never set, so a send that does not throw returns 0.
        Dim byteCmds() As Byte = System.Text.Encoding.Default.GetBytes(cmdStr)
        pbgSocket.Send(byteCmds)
    End Function


End Class
