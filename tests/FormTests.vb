Imports System.Reflection
Imports AlraVik
Imports JalteTra
Imports Stubs

''' <summary>
''' Form1 as a user drives it, with the sensor stand-in as the network.
''' </summary>
Public Class FormTests

    <Fact>
    Public Sub BrowsePickConnectStreamAndDisconnect()
        Environment.SetEnvironmentVariable("SENSOR_BROADCAST", "127.255.255.255")
        Dim standIn As New SensorStandIn(2)
        standIn.Start()
        Dim form As New Form1
        Try
            form.Show()
            Dim list As ComboBox = form.Controls.OfType(Of ComboBox)().Single()
            Dim browse As Button = form.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Browse")
            Dim connect As Button = form.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Connect")
            ' Connect stays disabled until a sensor is picked from the list.
            Assert.False(connect.Enabled)

            browse.PerformClick()
            Assert.True(PumpUntil(Function() list.Items.Count = 2))
            ' The list is sorted before comparing because replies may arrive in either order.
            Assert.Equal(New String() {"Sensor1 SN1001", "Sensor2 SN1002"}, list.Items.Cast(Of String)().OrderBy(Function(s) s))
            list.SelectedItem = "Sensor2 SN1002"
            Assert.True(connect.Enabled)

            ' Image, Resolution, Sixtyfourth, before Connect: the channel streams what the menu shows.
            form.Menu.MenuItems(0).MenuItems(1).MenuItems(0).PerformClick()
            ' Connecting turns the button into Disconnect and locks Browse until the link is
            ' dropped.
            connect.PerformClick()
            Assert.Equal("Disconnect", connect.Text)
            Assert.False(browse.Enabled)
            ' The channel is reachable only through the non-public instance property DVTSID; if
            ' that property is renamed, GetProperty returns Nothing and this line throws.
            Dim channel As OBVODEXBackChannel = CType(GetType(Form1).GetProperty("DVTSID", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), OBVODEXBackChannel)
            Assert.Equal("127.0.0.3", channel.IPAddress)
            Dim watcher As New ImageWatcher(channel)
            watcher.NextImage()
            Assert.Equal(80, channel.ImageWidth)
            ' Sixtyfourth gives 80 pixels a row, sampling every eighth pixel (skip 7); in
            ' grayscale all three planes hold the same value.
            Assert.Equal(watcher.Scene(0, 0, 7, False), watcher.LastImage)

            ' Image, Resolution, Quarter; then Image, ColorMode, Color.
            form.Menu.MenuItems(0).MenuItems(1).MenuItems(2).PerformClick()
            watcher.NextImage()
            Assert.Equal(320, channel.ImageWidth)
            ' Quarter gives 320 pixels a row, sampling every second pixel (skip 1).
            Assert.Equal(watcher.Scene(0, 0, 1, False), watcher.LastImage)
            form.Menu.MenuItems(0).MenuItems(0).MenuItems(0).PerformClick()
            watcher.NextImage()
            ' In colour each plane differs: blue (plane 0) takes scene plane 3 and red (plane 2)
            ' takes scene plane 1.
            Assert.Equal(watcher.Scene(0, 0, 1, True), watcher.LastImage)

            connect.PerformClick()
            Assert.Equal("Connect", connect.Text)
            Assert.True(browse.Enabled)
            Assert.True(list.Enabled)

            ' Browsing again empties the list and the pick with it, so Connect waits for a new one.
            browse.PerformClick()
            ' Connect disables once the new browse clears the pick, and the refill brings the two
            ' sensors back.
            Assert.True(PumpUntil(Function() Not connect.Enabled))
            Assert.Equal(2, list.Items.Count)
        Finally
            form.Close()
            standIn.Stop()
        End Try
    End Sub

End Class
