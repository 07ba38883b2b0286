' Finds systems on the network, connects an image back-channel to the one the user picks, and
' shows its images in pbDVTSID, on Windows CE. Load creates a Browser and an unconnected
' OBVODEXBackChannel. Browse starts a search, and the BrowseAck event fills cbSystems and listSys
' in the same order. Picking an entry enables Connect, which binds a new channel to that entry's
' IP, applies the menu's image options and starts playback. OnConnect applies the options again
' and hands over the picture box.
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports AlraVik

Public Class Form1

    Friend WithEvents DVTSID As AlraVik.OBVODEXBackChannel

#Region "bitblt"

    ''' <summary>
    ''' Native GDI blit functions from the Windows CE core library. The three StretchBlt overloads
    ''' differ only in whether each device-context handle is typed IntPtr or Int32, so callers can
    ''' pass either form.
    ''' </summary>
    Private Declare Function StretchBlt Lib "coredll.dll" (ByVal hdcDest As IntPtr, ByVal nXOriginDest As Int32, ByVal nYOriginDest As Int32, ByVal nWidthDest As Int32, ByVal nHeightDest As Int32, ByVal hdcSrc As IntPtr, ByVal nXOriginScr As Int32, ByVal nYOriginScr As Int32, ByVal nWidthScr As Int32, ByVal nHeightScr As Int32, ByVal dwRop As Int32) As Boolean
    Private Declare Function StretchBlt Lib "coredll.dll" (ByVal hdcDest As IntPtr, ByVal nXOriginDest As Int32, ByVal nYOriginDest As Int32, ByVal nWidthDest As Int32, ByVal nHeightDest As Int32, ByVal hdcSrc As Int32, ByVal nXOriginScr As Int32, ByVal nYOriginScr As Int32, ByVal nWidthScr As Int32, ByVal nHeightScr As Int32, ByVal dwRop As Int32) As Boolean
    Private Declare Function StretchBlt Lib "coredll.dll" (ByVal hdcDest As Int32, ByVal nXOriginDest As Int32, ByVal nYOriginDest As Int32, ByVal nWidthDest As Int32, ByVal nHeightDest As Int32, ByVal hdcSrc As Int32, ByVal nXOriginScr As Int32, ByVal nYOriginScr As Int32, ByVal nWidthScr As Int32, ByVal nHeightScr As Int32, ByVal dwRop As Int32) As Boolean
    Private Declare Function BitBlt Lib "coredll.DLL" (ByVal hdcDest As IntPtr, ByVal nXDest As Int32, ByVal nYDest As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal hdcSrc As IntPtr, ByVal nXSrc As Int32, ByVal nYSrc As Int32, ByVal dwRop As Int32) As Boolean


    ' Most common raster operations
    Public Const DSTINVERT As Int32 = 5570569
    Public Const BLACKNESS As Int32 = &H42
    Public Const MERGECOPY As Int32 = 12583114
    Public Const MERGEPAINT As Int32 = 12255782
    Public Const NOTSRCCOPY As Int32 = 3342344
    Public Const NOTSRCERASE As Int32 = 1114278
    Public Const PATCOPY As Int32 = 15728673
    Public Const PATINVERT As Int32 = 5898313
    Public Const PATPAINT As Int32 = 16452105
    Public Const SRCAND As Int32 = 8913094
    ''' <summary>
    ''' These values go in the dwRop argument of the blit calls; SRCCOPY copies the source rectangle
    ''' unchanged.
    ''' </summary>
    Public Const SRCCOPY As Int32 = 13369376
    Public Const SRCERASE As Int32 = 4457256
    Public Const SRCINVERT As Int32 = 6684742
    Public Const SRCPAINT As Int32 = 15597702
    Public Const WHITENESS As Int32 = 16711778

#End Region

    Private WithEvents br As Browser
    ''' <summary>
    ''' A blank 320 by 240 bitmap that pbDVTSID shows when streaming starts; the same instance is
    ''' reused on every connect.
    ''' </summary>
    Dim b As New Bitmap(320, 240)
    Private WithEvents tmrDiag As New Timer
    ''' <summary>
    ''' Systems from the last BrowseAck, where position i matches cbSystems item i; it stays Nothing
    ''' until the first browse reply.
    ''' </summary>
    Dim listSys() As SIS

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'The main entry point for the application.

    Shared Sub Main()
        ' Runs the message loop on a new form until that form closes.
        Application.Run(New Form1)
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        btConnect.Enabled = True
        ' A channel with no address exists from load, so the menu handlers that write to DVTSID
        ' have an object before any connection.
        DVTSID = New OBVODEXBackChannel
        MenuColorModeGrayscale.Checked = True 'necessary 
        MenuResolution16.Checked = True 'necessary
        br = New Browser
        br.connect()
        tmrDiag.Enabled = False
        ' Connect stays disabled until BrowseAck fills the list and the user picks an entry.
        btConnect.Enabled = False
    End Sub

    Private Sub btConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btConnect.Click
        If btConnect.Text = "Connect" Then
            ' Combo index i maps to listSys(i) because BrowseAck adds items in array order. Escape or
            ' Return in the list can drop the pick without an event, leaving Connect enabled.
            If cbSystems.SelectedIndex = -1 Then Exit Sub
            ' The current channel, either the placeholder from Load or one left from a disconnect,
            ' is disposed before a new one is bound to the chosen system's IP.
            DVTSID.Dispose()
            DVTSID = New AlraVik.OBVODEXBackChannel(listSys(cbSystems.SelectedIndex).m_strIP)
            DVTSID.Connect()
            ' Takes the first checked resolution in the order Full, Quarter, SixtyFourth, and
            ' falls back to Sixteenth; with only MenuResolution4 checked, the first test fails and
            ' the second yields Quarter.
            DVTSID.ImageResolution = If(MenuResolutionFull.Checked, OBVODEXBackChannel.IResolutionEnum.Full, If(MenuResolution4.Checked, OBVODEXBackChannel.IResolutionEnum.Quarter, If(MenuResolution64.Checked, OBVODEXBackChannel.IResolutionEnum.SixtyFourth, OBVODEXBackChannel.IResolutionEnum.Sixteenth)))
            DVTSID.ImageColorMode = If(MenuColorModeColor.Checked, OBVODEXBackChannel.ColorMode.Color, OBVODEXBackChannel.ColorMode.Grayscale)
            ' Colour mode and resolution, as the menu shows them, are set before streaming starts.
            DVTSID.PlayImages()
            pbDVTSID.Image = b
            btConnect.Text = "Disconnect"
            cbSystems.Enabled = False
            btBrowse.Enabled = False
        Else
            ' Disconnect runs before Dispose. The combo and Browse are enabled again so another
            ' system can be chosen, and Connect stays enabled with the old pick.
            DVTSID.Disconnect()
            btConnect.Text = "Connect"
            cbSystems.Enabled = True
            btBrowse.Enabled = True
            DVTSID.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The two colour items uncheck each other, so one stays checked, and the choice goes straight
    ''' to the current channel.
    ''' </summary>
    Private Sub MenuColorModeColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuColorModeColor.Click
        MenuColorModeColor.Checked = True
        MenuColorModeGrayscale.Checked = False
        DVTSID.ImageColorMode = OBVODEXBackChannel.ColorMode.Color
    End Sub

    Private Sub MenuColorModeGrayscale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuColorModeGrayscale.Click
        MenuColorModeColor.Checked = False
        MenuColorModeGrayscale.Checked = True
        DVTSID.ImageColorMode = OBVODEXBackChannel.ColorMode.Grayscale
    End Sub

    ''' <summary>
    ''' Each of the four resolution handlers checks only its own item and clears the rest, so the If
    ''' chains that read the menu see one choice; each then sets the matching resolution on the
    ''' current channel.
    ''' </summary>
    Private Sub MenuResolution64_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuResolution64.Click
        MenuResolutionFull.Checked = False
        MenuResolution4.Checked = False
        MenuResolution16.Checked = False
        MenuResolution64.Checked = True
        DVTSID.ImageResolution = OBVODEXBackChannel.IResolutionEnum.SixtyFourth
    End Sub

    Private Sub MenuResolution16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuResolution16.Click
        MenuResolutionFull.Checked = False
        MenuResolution4.Checked = False
        MenuResolution16.Checked = True
        MenuResolution64.Checked = False
        DVTSID.ImageResolution = OBVODEXBackChannel.IResolutionEnum.Sixteenth
    End Sub

    Private Sub MenuResolution4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuResolution4.Click
        MenuResolutionFull.Checked = False
        MenuResolution4.Checked = True
        MenuResolution16.Checked = False
        MenuResolution64.Checked = False
        DVTSID.ImageResolution = OBVODEXBackChannel.IResolutionEnum.Quarter
    End Sub

    Private Sub MenuResolutionFull_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuResolutionFull.Click
        MenuResolutionFull.Checked = True
        MenuResolution4.Checked = False
        MenuResolution16.Checked = False
        MenuResolution64.Checked = False
        DVTSID.ImageResolution = OBVODEXBackChannel.IResolutionEnum.Full
    End Sub

    Private Sub br_BrowseAck(ByVal NumSys As Integer, ByVal systems() As SIS) Handles br.BrowseAck
        cbSystems.Items.Clear()
        ' The pick went with the items, and Connect waits for a new one.
        btConnect.Enabled = False
        listSys = systems
        ' NumSys, not systems.Length, bounds the loop, so it must not exceed the array size; zero
        ' leaves the list empty and Connect disabled. Each label joins the name and the serial
        ' number with a space.
        For i As Integer = 0 To NumSys - 1
            cbSystems.Items.Add(listSys(i).m_strName & " " & listSys(i).m_strSerNumber)
        Next
    End Sub

    Private Sub btBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btBrowse.Click
        ' The list is filled in br_BrowseAck, not from this call.
        br.browse()
    End Sub

    Private Sub cbSystems_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbSystems.SelectedValueChanged
        ' Only a picked sensor enables Connect; clearing the list leaves none picked.
        btConnect.Enabled = cbSystems.SelectedIndex <> -1
    End Sub

    Private Sub DVTSID_DebugInfo(ByVal DebugStr As String) Handles DVTSID.DebugInfo

    End Sub

    ''' <summary>
    ''' Runs once the channel reports a connection. It sets the image options the menu shows and
    ''' hands pbDVTSID to the channel.
    ''' </summary>
    Private Sub DVTSID_OnConnect(ByVal Result As Integer) Handles DVTSID.OnConnect
        ' Repeats the colour and resolution settings from btConnect_Click after the connection
        ' report, so the channel keeps matching the menu.
        DVTSID.ImageColorMode = If(MenuColorModeColor.Checked, OBVODEXBackChannel.ColorMode.Color, OBVODEXBackChannel.ColorMode.Grayscale)
        DVTSID.CameraResolution = 0
        DVTSID.ImageResolution = If(MenuResolutionFull.Checked, OBVODEXBackChannel.IResolutionEnum.Full, If(MenuResolution4.Checked, OBVODEXBackChannel.IResolutionEnum.Quarter, If(MenuResolution64.Checked, OBVODEXBackChannel.IResolutionEnum.SixtyFourth, OBVODEXBackChannel.IResolutionEnum.Sixteenth)))
        DVTSID.SIDPictureBox = pbDVTSID
    End Sub
End Class
