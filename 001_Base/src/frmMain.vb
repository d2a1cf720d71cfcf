''' <summary>
''' Main window that, on load, asks the user how to reach the relay controller and opens that
''' connection. It offers two buttons that each send a three-byte command and show whether the
''' one-byte reply counts as success. NcdComponent1 holds the connection settings and is shared by
''' every handler, so SetupCommunicationGUI must have run before a button is used.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Passed unchanged to every CaltaDex write and read call.
    ''' </summary>
    Public UsingAPI As Boolean = True
    ''' <summary>
    ''' Stays True until MainForm_Load has finished connection setup.
    ''' </summary>
    Public formloading As Boolean = True


    ''' <summary>
    ''' Prefills the dialog with the last saved settings. Cancel ends the application; OK copies
    ''' either the serial fields or the network fields, then the port is opened and the settings are
    ''' saved.
    ''' </summary>
    Public Sub SetupCommunicationGUI()
        NcdComponent1.LoadLastSetting()

        Dim connectionDialog As New frmSelectConnection()


        connectionDialog.UsingSerialPort = NcdComponent1.UsingComPort
        connectionDialog.IPAddress = NcdComponent1.IPAddress
        connectionDialog.PortName = NcdComponent1.PortName
        connectionDialog.Baudrate = NcdComponent1.BaudRate
        connectionDialog.PortNumber = NcdComponent1.Port

        If connectionDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

            If connectionDialog.UsingSerialPort = True Then

                Me.NcdComponent1.PortName = connectionDialog.PortName
                Me.NcdComponent1.BaudRate = connectionDialog.Baudrate


                Me.NcdComponent1.UsingComPort = True
            Else

                Me.NcdComponent1.UsingComPort = False
                Me.NcdComponent1.IPAddress = connectionDialog.IPAddress
                Me.NcdComponent1.Port = connectionDialog.PortNumber

                ' The high-speed profile sets write pace 0, and any other network choice sets 1.
                If connectionDialog.HighSpeedNetworkProfile = True Then
                    Me.NcdComponent1.SetTcpWritePace(0)
                Else
                    Me.NcdComponent1.SetTcpWritePace(1)
                End If
            End If
        Else
            End
        End If

        NcdComponent1.OpenPort()

        NcdComponent1.SaveLastSetting()
    End Sub
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SetupCommunicationGUI()

        formloading = False

    End Sub

    Private Sub TurnOnRelayOne_Click(sender As Object, e As EventArgs) Handles TurnOnRelayOne.Click
        Dim Confirmation As Integer
        CaltaDex.WriteBytesAPI(NcdComponent1, UsingAPI, New Byte() {254, 108, 1})
        ' The reply is read right after the write and passed on as the confirmation.
        Confirmation = CaltaDex.ReadByteAPI(NcdComponent1, UsingAPI)
        UpdateStatusOfRelays(Confirmation)

    End Sub

    Private Sub TurnOffRelayOne_Click(sender As Object, e As EventArgs) Handles TurnOffRelayOne.Click
        Dim Confirmation As Integer
        CaltaDex.WriteBytesAPI(NcdComponent1, UsingAPI, New Byte() {254, 100, 1})
        Confirmation = CaltaDex.ReadByteAPI(NcdComponent1, UsingAPI)
        UpdateStatusOfRelays(Confirmation)

    End Sub

    Public Sub UpdateStatusOfRelays(ByVal Confirm As Integer)
        Dim Confirmation As String
        ' Only 85 or 86 count as success; any other reply, such as 0, shows Error.
        If Confirm = 85 Or Confirm = 86 Then
            Confirmation = "Successful"
        Else
            Confirmation = "Error"
        End If
        RelayStatusText.Text = Confirmation


    End Sub

End Class
