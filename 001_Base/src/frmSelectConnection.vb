' Lets the user choose a connection: a serial port with a baud rate, a typed network address and
' port, or a device found by discovery on the local network. On load it fills the port list and
' starts two discovery listeners that share one callback. That callback moves each report onto the
' UI thread and merges it into a device list kept index-aligned with the list view. OK turns a
' selected discovered device into an address and port, or opens its web page, before setting
' DialogResult. Closing the form stops both listeners.
Imports NCD

Public Class frmSelectConnection
    ''' <summary>
    ''' Shared, so these values outlive any one instance of the dialog.
    ''' </summary>
    Public Shared SparkCoreChecked As Boolean = False
    Public Shared WirelessSensorsChecked As Boolean = True

    Public Property PortName() As String
        Get
            Return cmbPortName.Text
        End Get
        Set(ByVal value As String)
            cmbPortName.Text = value
        End Set
    End Property


    Public Property Baudrate() As Integer
        Get
            ' Convert.ToInt32 throws if the combo text is empty or not numeric.
            Return Convert.ToInt32(cmbBaudrate.Text)
        End Get
        Set(ByVal value As Integer)
            cmbBaudrate.Text = value.ToString()
        End Set
    End Property

    Public Property HighSpeedNetworkProfile() As Boolean
        Get
            Return chkHighSpeedNetworkProfile.Checked
        End Get
        Set(ByVal value As Boolean)
            chkHighSpeedNetworkProfile.Checked = value
        End Set
    End Property

    Public Property IPAddress() As String
        Get
            Return txtIP.Text
        End Get
        Set(ByVal value As String)
            txtIP.Text = value
        End Set
    End Property

    Public Property PortNumber() As Integer
        Get
            ' Throws on empty or non-numeric text, just like Baudrate.
            Return Convert.ToInt32(txtNetworkPort.Text)
        End Get
        Set(ByVal value As Integer)
            txtNetworkPort.Text = value.ToString()
        End Set
    End Property

    Public Property UsingSerialPort() As Boolean
        Get
            Return rdComPort.Checked
        End Get
        Set(ByVal value As Boolean)
            rdComPort.Checked = value
            rdNetwork.Checked = Not value
            rdProXRServer.Checked = False
        End Set
    End Property


    Dim udpObj As UDPNetwork = Nothing
    Dim wiflyObj As WiflyDiscovery = Nothing
    ''' <summary>
    ''' Holds one entry per list-view row in the same order, so row i describes mDeviceList(i).
    ''' </summary>
    Dim mDeviceList As New ArrayList()
    ''' <summary>
    ''' Kept in the same order as the cmbPortName items; DrawItem looks entries up by item index.
    ''' </summary>
    Dim mSerialPortInfos As NCD.SerialDeviceInfo()

    Private Sub OnGetIpAndMac(ByVal info As ProXRDeviceInfo)

        ' Reports that arrive before the window exists, or after it is gone, are dropped instead
        ' of touching controls.
        If Me.Created = False Then
            Return
        End If

        If Me.InvokeRequired Then
            ' BeginInvoke queues this same method on the UI thread without blocking the discovery
            ' thread, so the Else branch always runs on the UI thread.
            Dim updateDeleg As New UpdateMessageHandler(AddressOf OnGetIpAndMac)
            Me.BeginInvoke(updateDeleg, New Object() {info})
        Else

            Dim Exist As Boolean = False
            For i As Integer = 0 To mDeviceList.Count - 1

                Dim ProXR As ProXRDeviceInfo = DirectCast(mDeviceList(i), ProXRDeviceInfo)
                ' A device reported again, by either listener, replaces its own entry and row
                ' rather than adding a duplicate.
                If ProXR.IsSameDevice(info) Then

                    mDeviceList(i) = info
                    UpdateListView(i, info)

                    Exist = True
                    Exit For
                End If

            Next
            If Exist = False Then
                mDeviceList.Add(info)
                AppendToListView(info)
            End If
        End If

    End Sub

    Private Sub AppendToListView(ByVal info As ProXRDeviceInfo)

        Dim item As New ListViewItem(info.GetDescription())
        listViewDevices.Items.Add(item)
        ' The device-server option and the list stay usable from the first discovered device on.
        rdProXRServer.Enabled = True
        listViewDevices.Enabled = True

    End Sub

    Private Sub UpdateListView(ByVal id As Integer, ByVal info As ProXRDeviceInfo)
        ' A freshly built item is unselected, so the old selection is saved and put back to avoid
        ' losing the user's choice.
        Dim selected As Boolean = listViewDevices.Items(id).Selected
        listViewDevices.Items(id) = New ListViewItem(info.GetDescription())
        listViewDevices.Items(id).Selected = selected
    End Sub

    Private Sub listViewDevices_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles listViewDevices.DoubleClick
        OpenWebPage()
    End Sub

    Private Sub OpenWebPage()

        If listViewDevices.SelectedItems.Count = 1 Then

            Dim url As String
            If listViewDevices.SelectedItems(0).Text.Contains(":") Then
                url = "http://" & (listViewDevices.SelectedItems(0).Text.Split(":"c))(0)
            Else
                url = "http://" & listViewDevices.SelectedItems(0).Text
            End If

            Try
                System.Diagnostics.Process.Start(url)
            Catch
            End Try
        End If

    End Sub


    Private Sub FillComPortList()
        mSerialPortInfos = ListPorts.EnumPorts()
        cmbPortName.Items.Clear()
        If mSerialPortInfos IsNot Nothing Then
            For i As Integer = 0 To mSerialPortInfos.Length - 1
                cmbPortName.Items.Add(mSerialPortInfos(i).PortName)

            Next


            ' The first port is picked only when no port name was preset; otherwise the preset
            ' name is written back after the list is rebuilt, even if that port was not found.
            If cmbPortName.Items.Count > 0 And PortName = String.Empty Then
                cmbPortName.SelectedIndex = 0
            Else
                cmbPortName.Text = PortName
            End If


        End If

    End Sub

    Private Sub frmSelectConnection_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Ports are listed before discovery starts; both listeners report into the same handler.
        FillComPortList()

        udpObj = New UDPNetwork()
        udpObj.OnGetIpAndMac = New UpdateMessageHandler(AddressOf OnGetIpAndMac)
        udpObj.Start()

        wiflyObj = New WiflyDiscovery()
        wiflyObj.OnGetIpAndMac = New UpdateMessageHandler(AddressOf OnGetIpAndMac)
        wiflyObj.Start()

        ' The first field to get focus selects its connection mode, so it is the chosen mode's.
        If rdNetwork.Checked Then ActiveControl = txtIP
    End Sub

    Private Sub frmSelectConnection_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing


        udpObj.[Stop]()
        wiflyObj.[Stop]()

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        If rdProXRServer.Checked And listViewDevices.SelectedIndices.Count = 0 Then
            MsgBox("Please select ProXR Server device from list")
            ' Returning before DialogResult is set keeps the dialog open.
            Return
        End If

        If rdProXRServer.Checked And listViewDevices.SelectedIndices.Count = 1 Then

            If listViewDevices.SelectedItems(0).Text.Contains(":") Then
                Dim parts As String() = listViewDevices.SelectedItems(0).Text.Split(":"c)
                IPAddress = parts(0)
                ' Integer.Parse throws if the text after the colon is not a number.
                PortNumber = Integer.Parse(parts(1))
            Else

                If listViewDevices.SelectedItems(0).SubItems(2).Text.Trim() = "WiNet" Then
                    'use web page interface
                    OpenWebPage()
                    ' Network mode is set, but returning here leaves DialogResult unset, so the
                    ' dialog stays open.
                    UsingSerialPort = False
                    Return
                Else

                    IPAddress = listViewDevices.SelectedItems(0).Text
                    ' Rows without a port in their text fall back to port 2101.
                    PortNumber = 2101
                End If
            End If

            UsingSerialPort = False
        End If

        ' Set here, not on the button: Mono closes a modal form as soon as DialogResult is set.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub cmbPortName_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles cmbPortName.DrawItem

        e.DrawBackground()
        ' Shows each port's friendly name, while the combo's Text, and so PortName, stays the bare
        ' port name.
        e.Graphics.DrawString(mSerialPortInfos(e.Index).FriendName, e.Font, Brushes.Black, e.Bounds)
        e.DrawFocusRectangle()
    End Sub

    Private Sub listViewDevices_Click(ByVal sender As Object, ByVal e As EventArgs) Handles listViewDevices.Click
        ' Clicking a discovered device selects the device-server mode.
        rdProXRServer.Checked = True
    End Sub

    Private Sub txtIP_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtIP.Enter, txtNetworkPort.Enter
        ' Focusing a network field selects network mode; the serial fields do the same for serial
        ' mode just below.
        rdNetwork.Checked = True
    End Sub

    Private Sub cmbPortName_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPortName.Enter, cmbBaudrate.Enter
        rdComPort.Checked = True
    End Sub

    Public Sub LinkTo(ByVal Address As String)

        ' Opens the address through the shell; any failure is ignored.
        Try
            Process.Start(Address)

        Catch ex As Exception
        End Try

    End Sub

End Class
