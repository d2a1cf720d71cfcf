' Listens for UDP broadcasts on port 55555 on a background thread and turns each 120-byte packet
' into a ProXRDeviceInfo that is handed to the OnGetIpAndMac delegate. Start creates and runs that
' thread. Stop aborts it, clears the thread fields and closes the shared listening socket, which
' also ends a blocked receive. StartCommunication is a separate loop over an already connected
' socket: it parses each received text datagram with ProXRDeviceInfo.Parse and reports it through
' the same delegate. The delegate is always called on the receiving thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class WiflyDiscovery
    ''' <summary>
    ''' Called once per decoded packet; when it is Nothing, packets are still received but ignored.
    ''' </summary>
    Public OnGetIpAndMac As UpdateMessageHandler
    Private mThread As Thread = Nothing
    Dim mWiflyThread As Thread = Nothing

    Dim ListenSocket As Socket = Nothing

    ''' <summary>
    ''' True from Start until Stop, since only the listener thread field is checked.
    ''' </summary>
    Public Function IsStart() As Boolean
        Return mWiflyThread IsNot Nothing
    End Function

    Public Function Start() As Boolean

        mWiflyThread = New Thread(AddressOf WiflyFoundThread)
        mWiflyThread.Start()
        Return True
    End Function

    Public Function [Stop]() As Boolean

        Try
            If mThread IsNot Nothing Then
                mThread.Abort()
            End If
            If mWiflyThread IsNot Nothing Then
                mWiflyThread.Abort()
            End If
        Catch ex As Exception
        Finally
            ' The fields are cleared before the socket is closed, so the receive error raised by
            ' the close finds mWiflyThread Nothing and returns without showing a message.
            mThread = Nothing
            mWiflyThread = Nothing
            If ListenSocket IsNot Nothing Then ListenSocket.Close()
        End Try

        Return True
    End Function
    Private Sub WiflyFoundThread()
        Try
            ListenSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Dim myPort As Integer = 55555
            Dim localEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, myPort)

            ListenSocket.Bind(localEndPoint)
            ' Holds 1025 bytes, but only a receive of exactly 120 bytes is decoded.
            Dim rcvData As Byte() = New [Byte](1024) {}


            While True
                Thread.Sleep(100)

                ' ReceiveFrom writes the sender back into localEndPoint, so after this call it
                ' holds the device address used for info.IP.
                Dim count As Integer = ListenSocket.ReceiveFrom(rcvData, localEndPoint)

                If count = 120 Then         '''if this is a WIFLY packet
                    If OnGetIpAndMac IsNot Nothing Then
                        Dim info As New ProXRDeviceInfo
                        info.IP = localEndPoint.Address.ToString()

                        ' Firmware text is bytes 32 to 57 and device text is bytes 60 to 91, both
                        ' decoded as UTF-7; trailing zero bytes are not trimmed.
                        Dim StrFirmware As Byte() = New Byte(25) {}
                        Array.Copy(rcvData, 32, StrFirmware, 0, 26)
                        Dim FirmwareVersion As String = Encoding.UTF7.GetString(StrFirmware)

                        ' The port is big-endian in bytes 8 and 9: bytes 8 and 53 give 8 * 256 +
                        ' 53 = 2101.
                        Dim portMsb As Integer = rcvData(8)
                        info.Port = portMsb * 256 + rcvData(9)        '''Changed for 16 bit port


                        Dim StrDeviceInfo As Byte() = New Byte(31) {}
                        Array.Copy(rcvData, 60, StrDeviceInfo, 0, 32)
                        info.DeviceInfo = Encoding.UTF7.GetString(StrDeviceInfo)
                        ' Bytes 110 to 115 become twelve upper-case hex digits with no separators,
                        ' for example 0A1B2C3D4E5F.
                        info.Mac = String.Format("{0:X2}{1:X2}{2:X2}{3:X2}{4:X2}{5:X2}", rcvData(110), rcvData(111), rcvData(112), rcvData(113), rcvData(114), rcvData(115))
                        info.FirmwareVersion = FirmwareVersion


                        OnGetIpAndMac(info)

                        Debug.WriteLine(info.IP)
                    End If
                End If
            End While
        Catch e As SocketException
            ' A socket error, such as the port already being bound, ends the whole application;
            ' the socket that Stop closes ends only this thread.
            ListenSocket.Close()
            If mWiflyThread Is Nothing Then Return
            MessageBox.Show(e.Message)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Sleeps two seconds, then waits up to fifteen seconds for data. Once data is available, it
    ''' keeps reading datagrams while Poll reports more within 500 microseconds, then starts over.
    ''' Any exception, including one from a closed socket, ends the loop silently.
    ''' </summary>
    Friend Sub StartCommunication(ByRef AcceptSocket As Socket)
        Try

            Dim rcvData As Byte() = New [Byte](1023) {}

            While True
                Thread.Sleep(2000)

                Dim timeout As DateTime = DateTime.Now.AddSeconds(15.0)
                Dim count As Integer = AcceptSocket.Available

                While count = 0 AndAlso DateTime.Now < timeout
                    Try
                        count = AcceptSocket.Available
                    Catch
                    End Try

                    Thread.Sleep(100)
                End While

                If count > 0 Then

                    Dim recv As Integer = 0

                    'Read more while data is available
                    While AcceptSocket.Poll(500, SelectMode.SelectRead)
                        Dim endPoint As EndPoint = New IPEndPoint(IPAddress.Any, 13000)
                        recv = AcceptSocket.ReceiveFrom(rcvData, endPoint)
                        ' Each datagram is copied to an array of exactly recv bytes, so Parse sees
                        ' no leftover bytes from earlier, longer reads.
                        Dim bTmp As Byte() = New [Byte](recv - 1) {}
                        Array.Copy(rcvData, bTmp, recv)

                        If OnGetIpAndMac IsNot Nothing Then
                            Dim info As New ProXRDeviceInfo()
                            ' The info is reported even when Parse returns False, so its fields
                            ' may keep defaults such as port 2101.
                            info.Parse(bTmp)
                            OnGetIpAndMac(info)

                            Debug.WriteLine(info.IP)
                        End If
                    End While

                End If
            End While
        Catch

        End Try
    End Sub
End Class
