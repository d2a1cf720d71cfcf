Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Text
Imports Base

''' <summary>The devices that the connection dialog discovers on the network.</summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class DiscoveryTests
    ''' <summary>
    ''' Each call opens a new UDP socket and sends one datagram to the loopback address on the given
    ''' port.
    ''' </summary>
    Private Shared Sub Send(ByVal port As Integer, ByVal datagram As Byte())
        Using sender As New UdpClient()
            sender.Send(datagram, datagram.Length, "127.0.0.1", port)
        End Using
    End Sub

    Private Shared Function Text(ByVal announcement As String) As Byte()
        Return Encoding.ASCII.GetBytes(announcement)
    End Function

    ''' <summary>A WiFly module's 120-byte packet, or one of another length.</summary>
    Private Shared Function Wifly(ByVal port As Integer, ByVal lastMacByte As Byte, Optional ByVal length As Integer = 120) As Byte()
        ' Fields sit at fixed offsets and the rest stays zero. The port is big-endian in bytes 8
        ' and 9, so 2106 gives 0x08 and 0x3A. The firmware text is at 32 and the device text at
        ' 60. Byte 115 ends the MAC, so lastMacByte 1 reads back as 000000000001.
        Dim packet(length - 1) As Byte
        packet(8) = port >> 8
        packet(9) = port And &HFF
        Text("2.1").CopyTo(packet, 32)
        Text("WiFly module").CopyTo(packet, 60)
        packet(115) = lastMacByte
        Return packet
    End Function

    ''' <summary>
    ''' Sends the datagram until the listener hands on the device with this MAC, for 5 seconds at
    ''' most; the MACs of all devices handed on are added to seen.
    ''' </summary>
    Private Shared Function Found(ByVal port As Integer, ByVal datagram As Byte(), ByVal mac As String, ByVal devices As BlockingCollection(Of ProXRDeviceInfo), Optional ByVal seen As List(Of String) = Nothing) As ProXRDeviceInfo
        Dim info As ProXRDeviceInfo = Nothing
        ' Resending up to 50 times, each wait lasting up to 100 ms, covers a listener not yet
        ' bound and lost datagrams. The inner loop drains every queued device before the next
        ' send; Nothing means the MAC never arrived.
        For attempt As Integer = 1 To 50
            Send(port, datagram)
            While devices.TryTake(info, 100)
                seen?.Add(info.Mac)
                If info.Mac = mac Then Return info
            End While
        Next
        Return Nothing
    End Function

    <Test>
    Public Sub AnnouncementTextsAreParsed()
        Dim info As New ProXRDeviceInfo()
        ' The plain format is IP, MAC, port, name, version. The description drops the port, and
        ' fields past the fifth are ignored.
        info.Parse(Text("10.0.0.5,00AABB,2102,ProXR,3.1"))
        Assert.AreEqual({"10.0.0.5", "00AABB", "ProXR", "3.1"}, info.GetDescription())
        Assert.AreEqual(2102, info.Port)
        info.Parse(Text("10.0.0.5,00AABB,2103,ProXR,3.1,more"))
        Assert.AreEqual(2103, info.Port)
        ' The other format carries the port after a colon in the first field, which the
        ' description keeps whole. With only two fields, Parse returns False.
        Assert.IsTrue(info.Parse(Text("10.0.0.6:2104,00CCDD,WiNet,1.2,---,,")))
        Assert.AreEqual({"10.0.0.6:2104", "00CCDD", "WiNet", "1.2"}, info.GetDescription())
        Assert.AreEqual(2104, info.Port)
        Assert.IsFalse(New ProXRDeviceInfo().Parse(Text("10.0.0.7,00EEFF")))
    End Sub

    <Test>
    Public Sub NetworkModuleAnnouncementIsHandedOn()
        Dim devices As New BlockingCollection(Of ProXRDeviceInfo)
        ' The listener receives on port 13000 and hands each parsed device to OnGetIpAndMac, where
        ' it is queued for Found.
        Dim listener As New UDPNetwork With {.OnGetIpAndMac = AddressOf devices.Add}
        listener.Start()
        Try
            Dim info As ProXRDeviceInfo = Found(13000, Text("127.0.0.1:2105,00AABB,Relay,2.0,---,,"), "00AABB", devices)
            Assert.AreEqual({"127.0.0.1:2105", "00AABB", "Relay", "2.0"}, info.GetDescription())
            Assert.AreEqual(2105, info.Port)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Test>
    Public Sub WiflyPacketIsHandedOnAndOtherLengthsDropped()
        Dim devices As New BlockingCollection(Of ProXRDeviceInfo)
        Dim listener As New WiflyDiscovery With {.OnGetIpAndMac = AddressOf devices.Add}
        ' Stopping a listener that never started still returns True.
        Assert.IsTrue(New WiflyDiscovery().Stop())
        listener.Start()
        Assert.IsTrue(listener.IsStart())
        Try
            Dim seen As New List(Of String)
            ' The packet holds no address, so the IP comes from the sender, 127.0.0.1.
            Dim info As ProXRDeviceInfo = Found(55555, Wifly(2106, 1), "000000000001", devices)
            Assert.AreEqual("127.0.0.1", info.IP)
            Assert.AreEqual(2106, info.Port)
            StringAssert.StartsWith("2.1", info.FirmwareVersion)
            StringAssert.StartsWith("WiFly module", info.DeviceInfo)
            ' A 121-byte packet is sent first and a valid one after it. seen gathers every MAC
            ' handed on until 000000000003 arrives, and the absence of 000000000002 shows the
            ' wrong length was dropped.
            Send(55555, Wifly(2106, 2, 121))
            Assert.IsNotNull(Found(55555, Wifly(2106, 3), "000000000003", devices, seen))
            CollectionAssert.DoesNotContain(seen, "000000000002")
        Finally
            listener.Stop()
        End Try
    End Sub

    <Test>
    Public Sub DeviceIsListedOnceAndChosen()
        ' The open dialog lists announcements sent to 13000. Its rows hold the MAC in subitem 1
        ' and the version in subitem 3.
        Dim dialog As New frmSelectConnection()
        Dim rows As ListView = CType(dialog.Controls.Find("listViewDevices", True).Single(), ListView)
        Dim listed As New List(Of String)
        AnswerWindow(Of frmSelectConnection)(Sub() dialog.ShowDialog(),
            Sub(shown)
                Dim row As Func(Of ListViewItem) = Function() rows.Items.Cast(Of ListViewItem)().FirstOrDefault(Function(item) item.SubItems(1).Text = "00AABB")
                WhenReady(Function()
                              ' Sending inside the condition repeats the announcement on every 50
                              ' ms poll until the row appears.
                              Send(13000, Text("127.0.0.1:2107,00AABB,Relay,2.0,---,,"))
                              Return row() IsNot Nothing
                          End Function,
                          Sub()
                              row().Selected = True
                              ' A second announcement for the same MAC with a new port and version
                              ' must update that row in place.
                              WhenReady(Function()
                                            Send(13000, Text("127.0.0.1:2108,00AABB,Relay,2.1,---,,"))
                                            Return row().SubItems(3).Text = "2.1"
                                        End Function,
                                        Sub()
                                            ' A single entry that is still selected shows the row
                                            ' was neither duplicated nor deselected by the update.
                                            listed.AddRange(rows.Items.Cast(Of ListViewItem)().Where(Function(item) item.SubItems(1).Text = "00AABB").Select(Function(item) item.Text & If(item.Selected, " selected", "")))
                                            Click(rows)
                                            dialog.btnOK.PerformClick()
                                        End Sub)
                          End Sub)
            End Sub)
        Assert.AreEqual({"127.0.0.1:2108 selected"}, listed.ToArray())
        Assert.AreEqual(DialogResult.OK, dialog.DialogResult)
        Assert.IsFalse(dialog.UsingSerialPort)
        Assert.AreEqual("127.0.0.1", dialog.IPAddress)
        Assert.AreEqual(2108, dialog.PortNumber)
    End Sub

    Friend Shared Sub Click(ByVal control As Control)
        ' ListView has no PerformClick, so the protected OnClick is invoked by reflection to raise
        ' Click. BaseProgramTests uses this too.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

    <Test>
    Public Sub OkKeepsTheDialogOpenWithoutADeviceOrForAWebPageDevice()
        Dim dialog As New frmSelectConnection()
        Dim rows As ListView = CType(dialog.Controls.Find("listViewDevices", True).Single(), ListView)
        Dim messages As New List(Of String)
        Dim openAfterOk As New List(Of Boolean)
        AnswerWindow(Of frmSelectConnection)(Sub() dialog.ShowDialog(),
            Sub(shown)
                ' With the ProXR server option and no row chosen, OK shows the message and leaves
                ' the dialog open.
                CType(dialog.Controls.Find("rdProXRServer", True).Single(), RadioButton).Checked = True
                messages.AddRange(MessagesOf(AddressOf dialog.btnOK.PerformClick))
                openAfterOk.Add(dialog.Visible)
                WhenReady(Function()
                              ' This device uses the plain announcement format. Choosing it and
                              ' pressing OK also leaves the dialog open, but with no further
                              ' message, as the single message asserted shows.
                              Send(13000, Text("127.0.0.1,00CCDD,2101,WiNet,1.0"))
                              Return rows.Items.Cast(Of ListViewItem)().Any(Function(row) row.SubItems(1).Text = "00CCDD")
                          End Function,
                          Sub()
                              rows.Items.Cast(Of ListViewItem)().First(Function(row) row.SubItems(1).Text = "00CCDD").Selected = True
                              Click(rows)
                              messages.AddRange(MessagesOf(AddressOf dialog.btnOK.PerformClick))
                              openAfterOk.Add(dialog.Visible)
                              ' Neither OK closed the dialog, so the test closes it to end
                              ' ShowDialog.
                              dialog.Close()
                          End Sub)
            End Sub)
        Assert.AreEqual({"Please select ProXR Server device from list"}, messages.ToArray())
        Assert.AreEqual({True, True}, openAfterOk.ToArray())
    End Sub
End Class
