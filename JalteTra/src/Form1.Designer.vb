Partial Class Form1
	Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents pbLogo As System.Windows.Forms.PictureBox
    Friend WithEvents btConnect As System.Windows.Forms.Button
    Friend WithEvents pbDVTSID As System.Windows.Forms.PictureBox
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuImage As System.Windows.Forms.MenuItem
    Friend WithEvents MenuColorMode As System.Windows.Forms.MenuItem
    Friend WithEvents MenuColorModeColor As System.Windows.Forms.MenuItem
    Friend WithEvents MenuColorModeGrayscale As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResolution As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResolutionFull As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResolution64 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResolution16 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResolution4 As System.Windows.Forms.MenuItem
    Friend WithEvents txDebug As System.Windows.Forms.TextBox
    Friend WithEvents btBrowse As System.Windows.Forms.Button
    Friend WithEvents cbSystems As System.Windows.Forms.ComboBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        pbLogo = New System.Windows.Forms.PictureBox
        btConnect = New System.Windows.Forms.Button
        pbDVTSID = New System.Windows.Forms.PictureBox
        MainMenu1 = New System.Windows.Forms.MainMenu
        MenuImage = New System.Windows.Forms.MenuItem
        MenuColorMode = New System.Windows.Forms.MenuItem
        MenuColorModeColor = New System.Windows.Forms.MenuItem
        MenuColorModeGrayscale = New System.Windows.Forms.MenuItem
        MenuResolution = New System.Windows.Forms.MenuItem
        MenuResolution64 = New System.Windows.Forms.MenuItem
        MenuResolution16 = New System.Windows.Forms.MenuItem
        MenuResolution4 = New System.Windows.Forms.MenuItem
        MenuResolutionFull = New System.Windows.Forms.MenuItem
        txDebug = New System.Windows.Forms.TextBox
        btBrowse = New System.Windows.Forms.Button
        cbSystems = New System.Windows.Forms.ComboBox
        pbLogo.Location = New System.Drawing.Point(0, 24)
        pbLogo.Size = New System.Drawing.Size(192, 32)
        btConnect.Location = New System.Drawing.Point(352, 40)
        btConnect.Size = New System.Drawing.Size(72, 24)
        btConnect.Text = "Connect"
        pbDVTSID.Location = New System.Drawing.Point(8, 88)
        pbDVTSID.Size = New System.Drawing.Size(192, 104)
        MainMenu1.MenuItems.Add(MenuImage)
        MenuImage.MenuItems.Add(MenuColorMode)
        MenuImage.MenuItems.Add(MenuResolution)
        MenuImage.Text = "Image"
        MenuColorMode.MenuItems.Add(MenuColorModeColor)
        MenuColorMode.MenuItems.Add(MenuColorModeGrayscale)
        MenuColorMode.Text = "ColorMode"
        MenuColorModeColor.Text = "Color"
        MenuColorModeGrayscale.Text = "GrayScale"
        MenuResolution.MenuItems.Add(MenuResolution64)
        MenuResolution.MenuItems.Add(MenuResolution16)
        MenuResolution.MenuItems.Add(MenuResolution4)
        MenuResolution.MenuItems.Add(MenuResolutionFull)
        MenuResolution.Text = "Resolution"
        MenuResolution64.Text = "Sixtyfourth"
        MenuResolution16.Text = "Sixteenth"
        MenuResolution4.Text = "Quarter"
        MenuResolutionFull.Text = "Full"
        txDebug.Location = New System.Drawing.Point(248, 80)
        txDebug.Multiline = True
        txDebug.Size = New System.Drawing.Size(224, 240)
        txDebug.Text = ""
        txDebug.Visible = False
        btBrowse.Location = New System.Drawing.Point(272, 40)
        btBrowse.Size = New System.Drawing.Size(72, 24)
        btBrowse.Text = "Browse"
        cbSystems.Location = New System.Drawing.Point(16, 40)
        cbSystems.Size = New System.Drawing.Size(248, 22)
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(482, 763)
        Me.Controls.Add(cbSystems)
        Me.Controls.Add(btBrowse)
        Me.Controls.Add(txDebug)
        Me.Controls.Add(pbDVTSID)
        Me.Controls.Add(btConnect)
        Me.Controls.Add(pbLogo)
        Menu = MainMenu1
        Text = "OBVODEX WinCE"
    End Sub

End Class
